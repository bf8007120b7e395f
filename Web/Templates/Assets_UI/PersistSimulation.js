// What the maintenance screens of ScreenEntityPage.aspx (WC_ScreenEntity) share: the page's XML island as an XML
// document (xmlData), record status, the requests to ScreenEntityHTTP.aspx and the record list of the Multi and Find
// templates.
var STATUSUPDATED = 2, STATUSNEW = 4;

// The browser's HTML parser mangles the island (names lower-cased, empty elements left open) and shows its text: it is
// hidden and read whole from the page's own text.
document.getElementById("xmlData").hidden = true;
var xmlData = (function () {
    var r = new XMLHttpRequest();
    r.open("GET", location.href, false);
    r.send();
    var island = /<xml id='xmlData'>([\s\S]*?)<\/xml>/.exec(r.responseText)[1];
    return island ? new DOMParser().parseFromString(island, "text/xml") : document.implementation.createDocument(null, null);
})();
xmlData.selectSingleNode = function (path) {
    return this.evaluate(path, this, null, XPathResult.FIRST_ORDERED_NODE_TYPE, null).singleNodeValue;
};

function add(parent, tag, text) {
    var e = parent.appendChild(document.createElement(tag));
    if (text != null) e.textContent = text;
    return e;
}

// A caption of the user's language (Fixed/Language), else its English name.
function caption(name) {
    var a = xmlData.selectSingleNode("//Language/@" + name);
    return a ? a.value : name;
}

function setNodeStatus(node, status) {
    node.setAttribute("Status", status);
}

// The server decides what the user may do with the record (its answer tells).
function setEntityAccess(node) {
    return true;
}

function getEntityHttpURL(action, entityType, templateType, uid, siteId) {
    return "ScreenEntityHTTP.aspx?Action=" + action + "&ET=" + entityType + "&TT=" + templateType
        + (uid ? "&UID=" + uid : "") + (siteId != null ? "&SI=" + siteId : "");
}

// Posts body (XML text) to url; the answer's root element, or null when the answer is an error (told to the user).
function doEntityHTTPRequest(url, body) {
    var r = new XMLHttpRequest();
    r.open("POST", url, false);
    r.send(body);
    var answer = r.responseXML && r.responseXML.documentElement;
    if (!answer || answer.nodeName == "Error") {
        alert(answer ? answer.getAttribute("Description") : r.status + " " + r.statusText);
        return null;
    }
    return answer;
}

function doClose() {
    if (opener) close();
    else history.back();
}

function endInit() {
    var dir = xmlData.selectSingleNode("//Language/@Dir");
    if (dir) document.dir = dir.value;
}

// The visible attributes of the legend's template, in their order.
function legendColumns() {
    var found = xmlData.evaluate("*/Legend/Sections/Section/Templates/Template[1]/Attribute[not(@Hidden='1')]", xmlData,
        null, XPathResult.ORDERED_NODE_SNAPSHOT_TYPE, null), cols = [];
    for (var i = 0; i < found.snapshotLength; i++) cols.push(found.snapshotItem(i));
    return cols.sort(function (a, b) { return a.getAttribute("Seq") - b.getAttribute("Seq"); });
}

// The records of the Page action in a table of the legend's columns: previous and next page, a filter on one column,
// sorting by a column (a click on its header, again for the other direction); a row's click calls pick(record).
function showList(pick) {
    var cols = legendColumns(), sortField = "", sortDir = "asc", page;
    var bar = add(document.body, "p"), prev = add(bar, "button", "<"), info = add(bar, "span"), next = add(bar, "button", ">");
    var field = add(bar, "select"), value = add(bar, "input"), table = add(document.body, "table");
    add(bar, "button", caption("Filter")).onclick = function () { load(0, 0); };
    prev.onclick = function () { load(-1, page.getAttribute("firstRecord")); };
    next.onclick = function () { load(1, page.getAttribute("lastRecord")); };
    table.border = 1;
    var head = add(table, "tr");
    cols.forEach(function (c) {
        var id = c.getAttribute("Id"), th = add(head, "th", c.getAttribute("Caption"));
        add(field, "option", c.getAttribute("Caption")).value = id;
        th.style.width = c.getAttribute("DW") + "px";
        th.onclick = function () {
            sortDir = sortField == id && sortDir == "asc" ? "desc" : "asc";
            sortField = id;
            load(0, 0);
        };
    });

    function load(direction, lastRecord) {
        var action = xmlData.createElement("Action");
        action.setAttribute("pageDirection", direction);
        action.setAttribute("lastRecord", lastRecord);
        action.setAttribute("SortField", sortField);
        action.setAttribute("SortDir", sortDir);
        if (value.value) {
            var a = action.appendChild(xmlData.createElement("Filter")).appendChild(xmlData.createElement("Attribute"));
            a.setAttribute("FieldName", field.value);
            a.setAttribute("Value", value.value);
            a.setAttribute("DataType", "1");
            a.setAttribute("ValueOp", "3");
        }
        var answer = doEntityHTTPRequest(getEntityHttpURL("Page", EntityType, TemplateType), new XMLSerializer().serializeToString(action));
        if (!answer) return;
        page = answer;
        while (table.rows.length > 1) table.deleteRow(1);
        Array.prototype.forEach.call(page.children, function (record) {
            var tr = add(table, "tr");
            cols.forEach(function (c) { add(tr, "td", record.getAttribute(c.getAttribute("Id"))); });
            tr.style.cursor = "pointer";
            tr.onclick = function () { pick(record); };
        });
        info.textContent = " " + page.getAttribute("firstRecord") + "-" + page.getAttribute("lastRecord") + " / " + page.getAttribute("totalRecords") + " ";
        prev.disabled = +page.getAttribute("firstRecord") <= 1;
        next.disabled = +page.getAttribute("lastRecord") >= +page.getAttribute("totalRecords");
    }
    load(0, 0);
}
