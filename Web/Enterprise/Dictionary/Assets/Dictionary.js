// The dictionary page from its DictionaryData: one row a text, one column a language; a language's texts are its
// attributes and the Id/Name entries of its sections (Presentations, PresentationsData, Data).
var dict = ReadData("DictionaryData"), T = dict.querySelector("Fixed > Language");
var langs = dict.querySelectorAll("Languages > Language"), rows = {};
Add(document.body, "h3", dict.querySelector("Legend").getAttribute("Title"));
var table = Add(document.body, "table"), head = Add(table, "tr");
table.border = 1;
table.style.borderCollapse = "collapse";
Add(head, "th", T.getAttribute("Id"));
langs.forEach(function (lang, i) {
    Add(head, "th", lang.getAttribute("Name"));
    function put(key, text) { (rows[key] = rows[key] || [])[i] = text; }
    for (var a of lang.attributes) put(a.name, a.value);
    for (var section of lang.children)
        for (var entry of section.children) put(section.nodeName + " " + entry.getAttribute("Id"), entry.getAttribute("Name"));
});
for (var key in rows) {
    var tr = Add(table, "tr");
    Add(tr, "td", key);
    langs.forEach(function (lang, i) { Add(tr, "td", rows[key][i]); });
}
