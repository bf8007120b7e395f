// The list screen (TT=Multi) of ScreenEntityPage.aspx: New, the print masters and the records; a record opens in the
// single-record screen.
function openSingle(query) {
    open("ScreenEntityPage.aspx?ET=" + EntityType + "&TT=Single" + query);
}

function handleDisplay() {
    add(document.body, "h3", document.title);
    var bar = add(document.body, "p");
    add(bar, "button", caption("New")).onclick = function () { openSingle("&WM=1"); };
    [["Print", "Print_HTML_Master.aspx"], ["Excel", "Print_Excel_Master.aspx"]].forEach(function (p) {
        var a = add(bar, "a", " " + caption(p[0]));
        a.href = p[1] + "?ET=" + EntityType + "&TT=Multi";
        a.target = "_blank";
    });
    showList(function (record) { openSingle("&UID=" + record.getAttribute("Id")); });
}
