// Stand-in for SQL Server Analysis Services: an XMLA-over-HTTP server (in place of msmdpump.dll) that
// serves the catalog files of a folder (see ../CATALOG.md) to ADOMD.NET: Discover rowsets, sessions,
// and Execute of the MDX that the product sends. Start: Xmla [catalogFolder] [port]
// (or XMLA_CATALOGS / XMLA_PORT); listens on http://127.0.0.1:8081/ by default.
using System.Net;
using System.Text;
using System.Xml;

namespace Xmla;

static class Program
{
    public const string NsXmla = "urn:schemas-microsoft-com:xml-analysis";
    const string NsSoap = "http://schemas.xmlsoap.org/soap/envelope/";
    public static string Folder;
    static readonly Dictionary<string, string> sessions = new();  // session id -> catalog

    static void Main(string[] args)
    {
        Folder = args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("XMLA_CATALOGS") ?? ".";
        string port = args.Length > 1 ? args[1] : Environment.GetEnvironmentVariable("XMLA_PORT") ?? "8081";
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        listener.Start();
        Console.WriteLine("XMLA server on http://127.0.0.1:" + port + "/olap/msmdpump.dll serving " + Path.GetFullPath(Folder));
        while (true)
        {
            HttpListenerContext c = listener.GetContext();
            Task.Run(() => Serve(c));
        }
    }

    static void Serve(HttpListenerContext c)
    {
        string reply;
        try
        {
            string body = new StreamReader(c.Request.InputStream, Encoding.UTF8).ReadToEnd();
            if (Environment.GetEnvironmentVariable("XMLA_LOG") == "1") Console.WriteLine(">> " + body);
            reply = Handle(body);
        }
        catch (Exception e)
        {
            reply = Fault(e is MdxException || e is XmlaException ? e.Message : e.ToString());
        }
        if (Environment.GetEnvironmentVariable("XMLA_LOG") == "1") Console.WriteLine("<< " + reply);
        byte[] b = Encoding.UTF8.GetBytes(reply);
        c.Response.ContentType = "text/xml; charset=utf-8";
        c.Response.ContentLength64 = b.Length;
        c.Response.OutputStream.Write(b);
        c.Response.Close();
    }

    static string Handle(string body)
    {
        var doc = new XmlDocument();
        doc.LoadXml(body);
        var ns = new XmlNamespaceManager(doc.NameTable);
        ns.AddNamespace("s", NsSoap);
        ns.AddNamespace("x", NsXmla);
        XmlElement header = (XmlElement)doc.SelectSingleNode("/s:Envelope/s:Header", ns);
        XmlElement method = (XmlElement)doc.SelectSingleNode("/s:Envelope/s:Body/*", ns);
        var props = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (XmlElement p in method.SelectNodes("x:Properties/x:PropertyList/*", ns)) props[p.LocalName] = p.InnerText;

        string session = null;
        XmlElement h;
        if (header != null && (h = (XmlElement)header.SelectSingleNode("x:BeginSession", ns)) != null)
        {
            session = Guid.NewGuid().ToString().ToUpperInvariant();
            lock (sessions) sessions[session] = null;
        }
        else if (header != null && (h = (XmlElement)header.SelectSingleNode("x:Session", ns)) != null)
            session = h.GetAttribute("SessionId");
        else if (header != null && (h = (XmlElement)header.SelectSingleNode("x:EndSession", ns)) != null)
            lock (sessions) sessions.Remove(h.GetAttribute("SessionId"));
        string catalog = null;
        lock (sessions)
        {
            // A SessionId this server never issued, or one whose session has already ended, is
            // simply accepted here and given an entry below, in this stub, unlike Analysis
            // Services, which answers a request naming an unknown or ended session with an error.
            if (session != null) sessions.TryGetValue(session, out catalog);
            if (props.TryGetValue("Catalog", out string cat) && cat != "") catalog = cat;
            if (session != null) sessions[session] = catalog;
        }

        var sb = new StringBuilder();
        sb.Append("<soap:Envelope xmlns:soap=\"" + NsSoap + "\"><soap:Header>");
        if (session != null) sb.Append("<Session xmlns=\"" + NsXmla + "\" SessionId=\"" + session + "\"/>");
        sb.Append("</soap:Header><soap:Body>");
        if (method.LocalName == "Discover")
        {
            string type = method.SelectSingleNode("x:RequestType", ns).InnerText;
            var restr = new List<KeyValuePair<string, string>>();
            foreach (XmlElement r in method.SelectNodes("x:Restrictions/x:RestrictionList/*", ns))
            {
                if (r.SelectNodes("x:Value", ns).Count > 0)
                    foreach (XmlElement v in r.SelectNodes("x:Value", ns)) restr.Add(new(r.LocalName, v.InnerText));
                else restr.Add(new(r.LocalName, r.InnerText));
            }
            sb.Append("<DiscoverResponse xmlns=\"" + NsXmla + "\"><return>");
            sb.Append(Rowsets.Discover(type, restr, props, catalog).ToXml());
            sb.Append("</return></DiscoverResponse>");
        }
        else if (method.LocalName == "Execute")
        {
            string statement = method.SelectSingleNode("x:Command/x:Statement", ns)?.InnerText ?? "";
            sb.Append("<ExecuteResponse xmlns=\"" + NsXmla + "\"><return>");
            if (statement.Trim() == "") sb.Append("<root xmlns=\"urn:schemas-microsoft-com:xml-analysis:empty\"/>");
            else
            {
                Database db = Database.Find(Folder, catalog) ?? throw new XmlaException("The database '" + catalog + "' does not exist");
                Query q = Query.Parse(statement, db);
                q.Run();
                string format = props.GetValueOrDefault("Format", "Multidimensional");
                if (q.Drillthrough || format.Equals("Tabular", StringComparison.OrdinalIgnoreCase)) sb.Append(Results.Drillthrough(q).ToXml());
                else sb.Append(Results.CellSet(q));
            }
            sb.Append("</return></ExecuteResponse>");
        }
        else throw new XmlaException("The method " + method.LocalName + " is not supported by this server");
        sb.Append("</soap:Body></soap:Envelope>");
        return sb.ToString();
    }

    static string Fault(string message)
    {
        string m = System.Security.SecurityElement.Escape(message);
        // Every fault carries the same fixed faultcode and ErrorCode whatever the cause, with only
        // the message text varying, unlike Analysis Services, which reports an error code specific
        // to each kind of error.
        return "<soap:Envelope xmlns:soap=\"" + NsSoap + "\"><soap:Body><soap:Fault><faultcode>XMLAnalysisError.0xc10a0004</faultcode>"
            + "<faultstring>" + m + "</faultstring><detail><Error ErrorCode=\"3238658052\" Description=\"" + m
            + "\" Source=\"XMLA stand-in\" HelpFile=\"\"/></detail></soap:Fault></soap:Body></soap:Envelope>";
    }
}

class XmlaException : Exception { public XmlaException(string m) : base(m) { } }
