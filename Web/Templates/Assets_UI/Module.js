// Helpers of the site's pages: a page's data, kept whole as XML in <script type="text/xml" id="…">, and its elements.
function ReadData(id) {
    return new DOMParser().parseFromString(document.getElementById(id).textContent, "text/xml").documentElement;
}

function Add(parent, tag, text) {
    var e = parent.appendChild(document.createElement(tag));
    if (text != null) e.textContent = text;
    return e;
}
