// The pick list (TT=Find) of ScreenEntityPage.aspx: the record picked goes, as XML text, in a message to the page that
// opened the list (or holds it in a frame).
function handleDisplay() {
    showList(function (record) {
        (opener || parent).postMessage(new XMLSerializer().serializeToString(record), location.origin);
        if (opener) close();
    });
}
