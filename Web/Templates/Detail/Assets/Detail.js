// The single-record screen (TT=Single) of ScreenEntityPage.aspx: the legend's fields with the record's values (a record,
// a new one with WM=1, a copy with WM=2), Save, Delete, Copy and Close; the answers are shown to the user.
var record;

function handleDisplay() {
    record = xmlData.selectSingleNode("*/Data/*");
    add(document.body, "h3", document.title);
    var id = record.getAttribute("Id"), form = add(document.body, "form"), table = add(form, "table");
    legendColumns().forEach(function (c) {
        var tr = add(table, "tr"), name = c.getAttribute("Id");
        add(tr, "th", c.getAttribute("Caption"));
        var input = add(add(tr, "td"), "input");
        input.name = name;
        input.type = /Password$/.test(name) ? "password" : "text";
        input.value = record.getAttribute(name) || "";
        input.required = c.getAttribute("Required") == "1";
        input.style.width = c.getAttribute("DW") + "px";
    });
    add(form, "button", caption("Save"));
    form.onsubmit = function () { save(form); return false; };
    if (id) {
        button(form, "Delete", function () {
            if (confirm(caption("Delete") + " " + (record.getAttribute("Name") || id) + "?"))
                done(doEntityHTTPRequest(getEntityHttpURL("Delete", EntityType, "Single", id), ""), true);
        });
        button(form, "Copy", function () { location.href = "ScreenEntityPage.aspx?ET=" + EntityType + "&TT=Single&WM=2&UID=" + id; });
    }
    button(form, "Close", doClose);
}

function button(form, name, onclick) {
    var b = add(form, "button", caption(name));
    b.type = "button";
    b.onclick = onclick;
}

function save(form) {
    var action = xmlData.createElement("Action"), saved = action.appendChild(record.cloneNode(true));
    Array.prototype.forEach.call(form.elements, function (e) { if (e.name) saved.setAttribute(e.name, e.value); });
    // the status on the record, and on the request for the entities that read it there (Users.save)
    [action, saved].forEach(function (node) { setNodeStatus(node, workMode == 1 ? STATUSNEW : STATUSUPDATED); });
    done(doEntityHTTPRequest(getEntityHttpURL("Save", EntityType, "Single"), new XMLSerializer().serializeToString(action)), workMode == 1);
}

// Tells the answer, shows the change in the list that opened this screen and closes a new or deleted record's screen.
function done(answer, closing) {
    if (!answer) return;
    alert(answer.getAttribute("Description"));
    if (opener) opener.location.reload();
    if (closing) doClose();
}
