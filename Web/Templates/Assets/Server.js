// The page the server answers with when the session has ended (MIVERIXSession.doLoginFail) sets URLRedirect, relative
// to itself, and calls this: the top window goes there.
function HandleSessionEnd() {
    window.top.location.href = new URL(URLRedirect, location.href).href;
}
