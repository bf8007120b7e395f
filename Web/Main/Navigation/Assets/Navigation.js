// The navigation page from its NavigationData: the user's caption, the menu of the user's type, impersonation and the
// public and private report lists; what they open shows in the frame beside them.
var nav = ReadData("NavigationData"), T = nav.querySelector("Fixed > Language"), L = nav.querySelector("Legend");
var viewers = { Criteria: "../../MIVERIXAnalysis/Olap/Default.aspx", Dashboard: "../../MIVERIXAnalysis/Dashboard/Dashboard.aspx",
                Presentation: "../../MIVERIXAnalysis/Presentation/Presentation.aspx" };
var impersonate = "../../Authorisation/Login/Impersonate.aspx?Action=", reportURLs = {};
document.body.style.cssText = "margin:0;display:flex;height:100vh";
var side = Add(document.body, "div"), frame = document.createElement("iframe");
side.style.cssText = "flex:none;width:17em;padding:0 1em;overflow:auto";
frame.name = "content"; // before it is added: a frame's name is taken when it is made
frame.style.cssText = "flex:1;border:0;border-left:1px solid #ccc";
document.body.appendChild(frame);

function Link(list, text, url) {
    var a = Add(Add(list, "li"), "a", text);
    a.href = url;
    a.target = "content";
    return a;
}

Add(side, "h3", nav.getAttribute("UserCaption"));
var menu = Add(side, "ul");
if (nav.getAttribute("HomeURL")) Link(menu, T.getAttribute("Home"), nav.getAttribute("HomeURL"));
nav.querySelectorAll("Menu > Item").forEach(function (item) {
    var a = Link(menu, item.getAttribute("Name"), item.getAttribute("URL"));
    if (item.getAttribute("Id") == "Logout") {
        a.target = "_top";
        a.onclick = function () {
            fetch("../../Authorisation/Login/Logout_HTTP.aspx").then(function () { top.location.href = a.href; });
            return false;
        };
    }
});

// Impersonate.aspx marks an impersonation in the MIVERIX cookie (ii=1); an administrator (IA) may start one.
if (/(^|; )MIVERIX=([^;]*&)?ii=1(&|;|$)/.test(document.cookie))
    Link(menu, T.getAttribute("StopImpersonate"), impersonate + "SI").target = "_top";
if (nav.getAttribute("IA") == "1") {
    var p = Add(side, "p"), users = Add(p, "select"), start = Add(p, "button", T.getAttribute("Impersonate"));
    fetch("../../TemplatesServer/ScreenEntity/ScreenEntityHTTP.aspx?Action=Page&ET=User&TT=Multi", { method: "POST", body: "<Users/>" })
        .then(function (r) { return r.text(); })
        .then(function (x) {
            new DOMParser().parseFromString(x, "text/xml").querySelectorAll("User").forEach(function (u) {
                Add(users, "option", u.getAttribute("UserCaption") || u.getAttribute("Name")).user = u;
            });
        });
    start.onclick = function () {
        var o = users.selectedOptions[0];
        location.href = impersonate + "I&IUT=" + o.user.getAttribute("UserType") + "&IUI=" + o.user.getAttribute("Id")
            + "&IUC=" + encodeURIComponent(o.text);
    };
}

// Each report opens in its viewer (by the root of its definition, Type), grouped under its group.
[["PublicReports", "public"], ["PrivateReports", "private"]].forEach(function (kind) {
    Add(side, "h4", L.getAttribute(kind[0]));
    var list = Add(side, "ul"), groups = {};
    nav.querySelectorAll(kind[0] + " > *").forEach(function (r) {
        var g = r.getAttribute("GroupId"), ul = list, viewer = viewers[r.getAttribute("Type")];
        if (g) ul = groups[g] || (groups[g] = Add(Add(list, "li", r.getAttribute("GroupName")), "ul"));
        if (!viewer) return Add(ul, "li", r.getAttribute("Name"));
        Link(ul, r.getAttribute("Name"), reportURLs[r.getAttribute("Id")] = viewer + "?UID=" + r.getAttribute("Id") + "&mode=" + kind[1]);
    });
});

// The report asked for in the query string (DRID), else the user's default report (HomeURL), opens first.
var first = reportURLs[nav.getAttribute("DRID")] || nav.getAttribute("HomeURL");
if (first) frame.src = first;
