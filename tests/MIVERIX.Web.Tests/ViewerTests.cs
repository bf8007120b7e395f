/*
 * Exercises the report viewer pages and the actions of HTTP_Interfaces, HTTP_ExternalInterfaces
 * and HTTP_Proxy on the started site. Tests build their data directly in the database: a fresh
 * two-row table, a data source row reaching it through provider 101 or 104, and report rows whose
 * definitions are literal XML. They then call actions over HTTP with a session key and assert on
 * fragments of the XML or HTML returned. Two tests build analysis classes in this process and call
 * them directly instead. Restricted users are shown to get query keys in place of SQL, and the
 * proxy test swaps the admin password and restores it.
 */
using System;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml;
using MIVERIX.Operational.Authorisation;
using Xunit;

/// <summary>The report viewers and the non-OLAP actions of HTTP_Interfaces, HTTP_ExternalInterfaces and HTTP_Proxy.</summary>
public class ViewerTests
{
    /// <summary>
    /// Registers the computer, then logs a fresh user of the type in with the password NewUser
    /// gives it; only the session key is returned.
    /// </summary>
    static string Login(Account.enUserTypes type)
    {
        Site.Register(true);
        return Site.Login(Site.NewUser((int)type), "pw");
    }

    /// <summary>
    /// The action string may carry further query parameters joined with &amp;. A body makes the
    /// call a text/xml POST, otherwise it is a GET; the answer is read to text and closed.
    /// </summary>
    static string Call(string action, string sid, string body = null)
    {
        return Site.Text(Site.Get("HTTP_Interfaces.aspx?Action=" + action, sid, body == null ? "GET" : "POST", body, "text/xml"));
    }

    /// <summary>
    /// The data travels as the form field txtHiddenData, escaped for a form-urlencoded body; the
    /// response stays open so its headers can be checked.
    /// </summary>
    static HttpWebResponse Export(string action, string sid, string data)
    {
        return Site.Get("HTTP_Interfaces.aspx?Action=" + action, sid, "POST", "txtHiddenData=" + Uri.EscapeDataString(data));
    }

    /// <summary>A new table (region, amount: North 10.5, South 20) and a data source of the given provider reaching it:
    /// 101 through the SQL Server stand-in, 104 through ODBC (the PostgreSQL driver); the table name is returned.</summary>
    static string Table(int provider, out int dataSource)
    {
        // A random ten-character suffix keeps each call's table apart from earlier runs; the
        // schema is created only if absent, so repeated calls pass.
        string table = "viewer_tests.t" + Guid.NewGuid().ToString("N").Substring(0, 10);
        Site.Sql("create schema if not exists viewer_tests");
        Site.Sql("create table " + table + " (region text, amount numeric)");
        Site.Sql("insert into " + table + " values ('North', 10.5), ('South', 20)");
        // Provider 101 reuses the site's own database connection string; any other provider gets
        // the ODBC string, with the password from PGPASSWORD or postgres when unset.
        string cs = provider == 101 ? "Data Source=127.0.0.1,1433;Initial Catalog=Cyrefen;User ID=sa;Password=sa"
            : "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=cyrefen;Uid=postgres;Pwd=" + (Environment.GetEnvironmentVariable("PGPASSWORD") ?? "postgres");
        // The data source is named after its table, which the dashboard page shows later;
        // returning id gives its new key.
        dataSource = Convert.ToInt32(Site.Sql("insert into datasources (name, provider, connectionstring) values (@p0, @p1, @p2) returning id", table, provider, cs));
        return table;
    }

    static int Report(string name, string definition)
    {
        // Inserts a report with an empty kind, the definition stored as given, and returns its id.
        return Convert.ToInt32(Site.Sql("insert into reports (name, definition, kind) values (@p0, @p1, '') returning id", name, definition));
    }

    [Fact]
    public void ViewersOfNewReportsShowTheBlankReportWithTheDataSourcesAndTheUsersSettings()
    {
        string sid = Login(Account.enUserTypes.Administrator);
        int ds;
        string table = Table(101, out ds);

        string page = Site.Text(Site.Get("MIVERIXAnalysis/Dashboard/Dashboard.aspx", sid));
        Assert.Contains("<title>Dashboard</title>", page);
        Assert.Contains("data-admin=\"true\"", page);
        Assert.Contains("<Data><Dashboard Version=\"1\">", page);
        Assert.Contains("<DataSource Id=\"" + ds + "\" Name=\"" + table + "\" Provider=\"101\"", page);
        Assert.Contains("<ChartTemplates>", page);
        Assert.Contains("<QueryServerParams><Param Id=\"Cyrefen_user_Id\"", page);

        page = Site.Text(Site.Get("MIVERIXAnalysis/Olap/Default.aspx", sid));
        Assert.Contains("<title>Olap Editor</title>", page);
        Assert.Contains("<div id=\"Loading\">Loading...</div>", page);
        Assert.Contains("<Data><Criteria Version=\"1\">", page);
        Assert.Contains("<ColorThemes>", page);

        // UIT on the query string becomes the class of the body.
        page = Site.Text(Site.Get("MIVERIXAnalysis/Presentation/Presentation.aspx?UIT=green", sid));
        Assert.Contains("<body class=\"green\"", page);
        Assert.Contains("<Data><Presentation Version=\"1\"><Structure", page);

        // only an administrator makes a new dashboard
        Assert.Contains("Missing Report Id", Site.Text(Site.Get("MIVERIXAnalysis/Dashboard/Dashboard.aspx", Login(Account.enUserTypes.Worker))));
    }

    [Fact]
    public void ViewersOfSavedReportsShowTheReportAServerDashboardWithItsData()
    {
        string sid = Login(Account.enUserTypes.Administrator);
        int ds;
        string table = Table(101, out ds);
        // With IDLM="Server" the metadata comes back with the query emptied and the rows already
        // in a DataCache entry under source Id 7; through provider 101 the numeric 20 reads 20.0.
        int dash = Report("Sales board", "<Dashboard Version=\"1\"><Params IDLM=\"Server\"/><DashboardDataSources><DashboardDataSource Id=\"7\" DataSourceId=\"" + ds
            + "\" DataSourceType=\"SQL\"><Query Q=\"select region, amount from " + table + " order by region\"/></DashboardDataSource></DashboardDataSources></Dashboard>");
        // ScriptBehind names the script that the OLAP page includes for this report.
        int olap = Report("Sales cube", "<Criteria Version=\"1\" ReportType=\"0\"><Params ScriptBehind=\"Sales.js\"/></Criteria>");
        // This presentation has no Version and lists its parts as Presentation elements: one
        // points at the OLAP report by Id, one is a Link.
        int pres = Report("Sales show", "<Presentation><Presentation Id=\"" + olap + "\" Name=\"Cube\" Type=\"Olap\"/><Presentation Name=\"Site\" Type=\"Link\" URL=\"http://x/\"/></Presentation>");

        string xml = Call("GetDashboardMetaData&mode=public&UID=" + dash, sid);
        Assert.Contains("Title=\"Sales board\"", xml);
        Assert.Contains("<Query /></DashboardDataSource>", xml);
        Assert.Contains("<DataCache><DashData Id=\"7\" SG=\"1\"><Table>", xml);
        Assert.Contains("<Row region=\"North\" amount=\"10.5\" /><Row region=\"South\" amount=\"20.0\" />", xml);

        string page = Site.Text(Site.Get("MIVERIXAnalysis/Olap/Default.aspx?mode=public&UID=" + olap, sid));
        Assert.Contains("<title>Sales cube</title>", page);
        Assert.Contains("<script language=javascript src=Sales.js></script>", page);
        Assert.Contains("data-reportmode=\"public\"", page);

        // a presentation of before version 1 gets its Structure of modules
        xml = Call("GetPresentationMetaData&mode=public&UID=" + pres, sid);
        // Modules are numbered 1 and 2 in order; the OLAP part's Id becomes ReportId and the link
        // keeps its URL.
        Assert.Contains("<Structure Tabs=\"Tabs\"><Module Id=\"1\" Name=\"Cube\" Type=\"Olap\" ReportId=\"" + olap + "\" /><Module Id=\"2\" Name=\"Site\" Type=\"Link\" URL=\"http://x/\" /></Structure>", xml);
    }

    [Fact]
    public void SavedReportIsReadBackAndListedInTheNavigation()
    {
        string sid = Login(Account.enUserTypes.Administrator);
        string name = "r" + Guid.NewGuid().ToString("N").Substring(0, 8);
        int id = Report(name, "<Criteria Version=\"1\"/>");

        // GetReport returns the posted criteria with RMD and ReportName added and the serializer's
        // space before />; GetPrivateReport holds the saved text escaped inside a PublicReport
        // element.
        Call("SaveReport&mode=public&UID=" + id, sid, "<Criteria Version=\"1\" CubeName=\"Sales\"><xAxis/></Criteria>");
        Assert.Equal("<Criteria Version=\"1\" CubeName=\"Sales\" RMD=\"public\" ReportName=\"" + name + "\"><xAxis /></Criteria>", Call("GetReport&mode=public&UID=" + id, sid));
        Assert.Contains("&lt;Criteria Version=\"1\" CubeName=\"Sales\"&gt;&lt;xAxis /&gt;&lt;/Criteria&gt;</PublicReport>", Call("GetPrivateReport&UID=" + id, sid));
        Assert.Contains("<PublicReport Id=\"" + id + "\" Name=\"" + name + "\"", Call("GetNavigationData", sid));
    }

    [Fact]
    public void CachedParametersBecomeTheViewersFiltersOnce()
    {
        string sid = Login(Account.enUserTypes.Administrator);
        // Each D element names a data source, cube, dimension and selected members; below, DS 4
        // becomes DataSourceId and the cube's DataSource, DID the dimension's UniqueName and DName
        // its Name.
        string cached = "<P><DParameters><D DS=\"4\" Cube=\"Sales\" DID=\"[Region]\" DName=\"Region\"><Selection><Member UniqueName=\"[Region].[North]\"/></Selection></D></DParameters></P>";
        string filter = "<Filters><Filter Id=\"1\" FilterType=\"Analisys\" DataSourceId=\"4\"><Cubes DataSource=\"4\"><Cube Name=\"Sales\" Id=\"Sales\"><Dimension UniqueName=\"[Region]\" Name=\"Region\"><Selection><Member UniqueName=\"[Region].[North]\" />";

        // ChacheData stores the posted parameters and answers with a Key attribute, which the
        // viewers take as CKEY.
        string key = Regex.Match(Call("ChacheData", sid, cached), "Key=\"([^\"]+)\"").Groups[1].Value;
        Assert.Contains(filter, Call("GetDashboardMetaData&CKEY=" + key, sid));
        // Asking with the same key again gives no filters: each cached entry is used once.
        Assert.DoesNotContain("<Filters>", Call("GetDashboardMetaData&CKEY=" + key, sid));

        // Cache_HTTP with Action=Board gives a key the same way, and the dashboard page turns it
        // into the same filter.
        key = Regex.Match(Site.Text(Site.Get("TemplatesServer/ScreenEntity/Cache_HTTP.aspx?Action=Board", sid, "POST", cached, "text/xml")), "Key=\"([^\"]+)\"").Groups[1].Value;
        Assert.Contains(filter, Site.Text(Site.Get("MIVERIXAnalysis/Dashboard/Dashboard.aspx?CKEY=" + key, sid)));
    }

    [Fact]
    public void ExecSqlReturnsTheRowsOfATableThroughTheSqlServerAndOdbcProviders()
    {
        Site.Register(true);
        // A DistrictManager may run raw SQL, which the Worker of the later tests is refused.
        string user = Site.NewUser((int)Account.enUserTypes.DistrictManager);
        string sid = Site.Login(user, "pw");
        foreach (int provider in new[] { 101, 104 })
        {
            int ds;
            string table = Table(provider, out ds);
            // The tag is escaped inside the attribute, so the site reads <~=Cyrefen_user_Name~>
            // and puts the session user's name there, returned as column u.
            string xml = Call("ExecSQL", sid, "<Q DataSource=\"" + ds + "\" Source=\"select region, amount, '&lt;~=Cyrefen_user_Name~&gt;' as u from " + table + " order by region\"/>");
            Assert.Contains("<Column Id=\"region\" Name=\"region\"", xml);
            // Depending on the provider 20 comes back as 20 or 20.0, hence (.0)?; the user name is
            // t plus hex digits, with no regex meaning.
            Assert.Matches("<Rows><Row region=\"North\" amount=\"10.5\" u=\"" + user + "\" /><Row region=\"South\" amount=\"20(.0)?\" u=\"" + user + "\" /></Rows>", xml);
        }
    }

    [Fact]
    public void RestrictedUserRunsOnlyTheDashboardsCachedQueryWithItsCleanedParameter()
    {
        string sid = Login(Account.enUserTypes.Worker);
        int ds;
        string table = Table(101, out ds);
        int id = Report("Board", "<Dashboard Version=\"1\"><Filters><Filter Id=\"1\" FilterType=\"Parameters\"><Parameters><Parameter Id=\"1\" UniqueId=\"Reg\" DataType=\"String\"/></Parameters></Filter></Filters>"
            + "<DashboardDataSources><DashboardDataSource Id=\"7\" DataSourceId=\"" + ds + "\" DataSourceType=\"SQL\"><Query>select amount from " + table + " where region = '&lt;%=Reg%&gt;'</Query></DashboardDataSource></DashboardDataSources></Dashboard>");

        // For a Worker each query comes back as a KEY, the report id R and the source id D, with
        // only the parameter tag left as text.
        string xml = Call("GetDashboardMetaData&mode=public&UID=" + id, sid);
        Assert.DoesNotContain("select amount", xml);
        string key = Regex.Match(xml, "<Query KEY=\"(\\d+)\" R=\"" + id + "\" D=\"7\">&lt;%=Reg%&gt;</Query>").Groups[1].Value;
        Assert.NotEqual("", key);

        // Raw SQL in Source is refused for this user by both ExecSQL and execSQLRetScalar.
        Assert.Contains("Direct SQL access violation!", Call("ExecSQL", sid, "<Q DataSource=\"" + ds + "\" Source=\"select 1\"/>"));
        Assert.Contains("Direct SQL access violation!", Call("execSQLRetScalar", sid, "<Q DataSource=\"" + ds + "\" Source=\"select 1\"/>"));
        // The query is picked by KEY, R and D and run with Reg's value; the only row is North's
        // 10.5, so No'r th matched North once its quote and space were dropped.
        xml = Call("ExecSQL", sid, "<Q DataSource=\"" + ds + "\" KEY=\"" + key + "\" R=\"" + id + "\" D=\"7\"><Parameters><P U=\"Reg\" V=\"No'r th\"/></Parameters></Q>");
        Assert.Contains("<Rows><Row amount=\"10.5\" /></Rows>", xml);
    }

    [Fact]
    public void RestrictedUsersParameterValueIsTakenAsAValueWhereverItsTagStands()
    {
        string sid = Login(Account.enUserTypes.Worker);
        int ds;
        string table = Table(101, out ds);
        // A region holding a quote checks that a value with ' does not end the SQL string.
        Site.Sql("insert into " + table + " values ('O''Brien', 3)");
        // Reg stands both inside quotes and bare, Min bare in a numeric comparison, and the query
        // ends in a line comment holding an apostrophe; only Reg carries SV_RE="1".
        int id = Report("Board", "<Dashboard Version=\"1\"><Filters><Filter Id=\"1\" FilterType=\"Parameters\"><Parameters><Parameter Id=\"1\" UniqueId=\"Reg\" DataType=\"String\" SV_RE=\"1\"/>"
            + "<Parameter Id=\"2\" UniqueId=\"Min\" DataType=\"String\"/></Parameters></Filter></Filters><DashboardDataSources><DashboardDataSource Id=\"7\" DataSourceId=\"" + ds + "\" DataSourceType=\"SQL\">"
            + "<Query>select amount from " + table + " where (region = '&lt;%=Reg%&gt;' or region = &lt;%=Reg%&gt;) and amount &gt; &lt;%=Min%&gt; -- the region's rows</Query></DashboardDataSource></DashboardDataSources></Dashboard>");
        string key = Regex.Match(Call("GetDashboardMetaData&mode=public&UID=" + id, sid), "<Query KEY=\"(\\d+)\"").Groups[1].Value;

        // Runs the cached query with the two values placed in the V attributes of the P elements.
        Func<string, string, string> rows = (region, min) => Call("ExecSQL", sid, "<Q DataSource=\"" + ds + "\" KEY=\"" + key + "\" R=\"" + id + "\" D=\"7\"><Parameters><P U=\"Reg\" V=\"" + region + "\"/><P U=\"Min\" V=\"" + min + "\"/></Parameters></Q>");
        // O'Brien matches the row inserted above and 3 > 2.5 keeps it; North with 1 gives 10.5,
        // and with 11 nothing, since 10.5 is not above 11.
        Assert.Contains("<Rows><Row amount=\"3\" /></Rows>", rows("O'Brien", "2.5"));
        Assert.Contains("<Rows><Row amount=\"10.5\" /></Rows>", rows("North", "1"));
        Assert.Contains("<Rows />", rows("North", "11"));
    }

    [Fact]
    public void RestrictedUserRunsAndSavesTheDashboardsQueriesThatAreNoLongerCached()
    {
        // a dashboard that no one opened since the site started: its queries are not in the site's cache
        string sid = Login(Account.enUserTypes.Worker);
        // The session's user becomes each board's owner, so the reports belong to the Worker
        // running them.
        object owner = Site.Sql("select userid from sessions where sessionkey = @p0", Guid.Parse(sid));
        int ds;
        string table = Table(101, out ds);
        // Each call inserts a fresh copy, so every id is unopened and none of its queries is
        // cached; parameter 1 lists the regions through its own QuerySQL.
        Func<int> board = () => Convert.ToInt32(Site.Sql("insert into reports (name, definition, kind, userid) values ('Board', @p0, '', @p1) returning id",
            "<Dashboard Version=\"1\"><Filters><Filter Id=\"1\" FilterType=\"Parameters\"><Parameters><Parameter Id=\"1\" UniqueId=\"Reg\" DataType=\"QuerySQL\"><Query>select region from " + table + " order by region</Query></Parameter></Parameters></Filter></Filters>"
            + "<DashboardDataSources><DashboardDataSource Id=\"7\" DataSourceId=\"" + ds + "\" DataSourceType=\"SQL\"><Query>select amount from " + table + " where region = '&lt;%=Reg%&gt;'</Query></DashboardDataSource></DashboardDataSources></Dashboard>", owner));

        int id = board();
        // KEY 1 with D 7 is sent without fetching metadata first; the site reads the dashboard
        // from the database and runs its source query with Reg as North.
        Assert.Contains("<Rows><Row amount=\"10.5\" /></Rows>", Call("ExecSQL", sid, "<Q DataSource=\"" + ds + "\" KEY=\"1\" R=\"" + id + "\" D=\"7\"><Parameters><P U=\"Reg\" V=\"North\"/></Parameters></Q>"));
        id = board();
        // PI="1" in place of D picks parameter 1's list query, which returns both regions.
        Assert.Contains("<Rows><Row region=\"North\" /><Row region=\"South\" /></Rows>", Call("ExecSQL", sid, "<Q DataSource=\"" + ds + "\" KEY=\"1\" R=\"" + id + "\" PI=\"1\"/>"));

        // the viewer posts the dashboard with the tags of its queries in place of their SQL
        id = board();
        Call("SaveReport&mode=public&UID=" + id, sid, "<Dashboard Version=\"1\" Title=\"Saved\"><DashboardDataSources><DashboardDataSource Id=\"7\" DataSourceId=\"" + ds
            + "\" DataSourceType=\"SQL\"><Query KEY=\"1\" R=\"" + id + "\" D=\"7\">&lt;%=Reg%&gt;</Query></DashboardDataSource></DashboardDataSources></Dashboard>");
        // The stored definition has the posted Title and the full SQL back in a plain Query
        // element, not the tag and keys that were posted.
        string saved = (string)Site.Sql("select definition from reports where id = @p0", id);
        Assert.Contains("Title=\"Saved\"", saved);
        Assert.Contains("<Query>select amount from " + table + " where region = '&lt;%=Reg%&gt;'</Query>", saved);
    }

    [Fact]
    public void ServerDashboardsSqlValueTakesTheParametersValueAsAValue()
    {
        // A real login gives the session key that the Dashboard object built here in-process uses.
        Guid session = Guid.Parse(Login(Account.enUserTypes.Administrator));
        int ds;
        string table = Table(101, out ds);
        Site.Sql("insert into " + table + " values ('O''Brien', 3)");
        XmlDocument filters = new XmlDocument();
        filters.LoadXml("<Filters><Filter FilterType=\"Parameters\"><Parameters><Parameter UniqueId=\"Reg\" Value=\"O'Brien\"/></Parameters></Filter></Filters>");
        XmlElement value = filters.CreateElement("Value");
        value.SetAttribute("DataSource", ds.ToString());
        // Set through SetAttribute, the tag is held unescaped, as the server reads it; Reg's value
        // O'Brien holds a quote that must not break the SQL string.
        value.SetAttribute("Value", "select amount from " + table + " where region = '<%=Reg%>'");
        new MIVERIX.SYVELIN.Analysis.Dashboard(session, 0, filters.DocumentElement).GenerateDashboardValue(value);
        Assert.Equal("", value.GetAttribute("ErrorDescription"));
        // Matching O'Brien's row gives 3, with no error description.
        Assert.Equal("3", value.GetAttribute("ParsedValue"));
    }

    [Fact]
    public void DataOfADashboardsSourcesHasAnEntryForEachSource()
    {
        // Built in-process with an empty session key and a default UserInfo; only the parsing of
        // the sources is used.
        MIVERIX.Web.MIVERIXAnalysis.OlapWebServer server = new MIVERIX.Web.MIVERIXAnalysis.OlapWebServer(Guid.Empty, null, new UserInfo(), false);
        XmlDocument data = server.getDashboardDataSourcesData(new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(
            "<?xml version=\"1.0\"?><DashboardDataSources><DashboardDataSource Id=\"1\" DataSourceType=\"SQL\"/><DashboardDataSource Id=\"2\" DataSourceType=\"MDX\"/></DashboardDataSources>")));
        // Neither source has a query, so each gets an empty DashData entry with its Id, SQL and
        // MDX alike.
        Assert.Equal("<DataCache><DashData Id=\"1\" /><DashData Id=\"2\" /></DataCache>", data.OuterXml);
    }

    [Fact]
    public void ScalarSqlCombinesItsQueriesWithTheDollarOperators()
    {
        string sid = Login(Account.enUserTypes.Administrator);
        int ds;
        string table = Table(101, out ds);
        string sum = "select sum(amount) from " + table, count = "select count(*) from " + table;
        Func<string, string> scalar = source => Call("execSQLRetScalar", sid, "<Q DataSource=\"" + ds + "\" Source=\"" + source + "\"/>");
        // The table's sum is 30.5 and its count 2: 30.5 / 2 + 1 = 16.25.
        Assert.Equal("<Value Value=\"16.25\" />", scalar(sum + "$/$" + count + "$+$select 1"));
        // 30.5 * 2 - 30.5 = 30.5.
        Assert.Equal("<Value Value=\"30.5\" />", scalar(sum + "$*$" + count + "$-$" + sum));
        // Dividing by a query returning 0 gives 0 rather than an error.
        Assert.Equal("<Value Value=\"0\" />", scalar(sum + "$/$select 0"));
    }

    [Fact]
    public void ExportsWriteThePostedDataAsExcelTablesOrCsv()
    {
        string sid = Login(Account.enUserTypes.Administrator);
        int ds;
        string table = Table(104, out ds);
        string query = "<Query DataSource=\"" + ds + "\" Source=\"select region, amount from " + table + " order by region\"/>";
        // The amount column filters with > 15, so North's 10.5 is dropped and only South's 20 is
        // written; each Column's Name becomes its header.
        using (HttpWebResponse r = Export("ExportDatasetExcel", sid, "<Set>" + query
            + "<Columns><Column FieldName=\"region\" Name=\"Region\"/><Column FieldName=\"amount\" Name=\"Amount\" IsFilter=\"1\" FilterValue=\"15\" FilterOP=\"&gt;\" DataType=\"number\"/></Columns></Set>"))
        {
            Assert.Equal("application/vnd.ms-excel", r.ContentType);
            Assert.Equal("attachment; filename=\"New Excel.xls\"", r.Headers["Content-Disposition"]);
            // All whitespace is removed before comparing, which is why attributes below read as
            // thalign.
            string html = Regex.Replace(Site.Text(r), "\\s+", "");
            Assert.Contains("<tr><th>Region</th><th>Amount</th></tr><tr><td>South</td><td>20</td></tr></table>", html);
        }
        using (HttpWebResponse r = Export("ExportDatasetExcel", sid, "<Set ExportFormat=\"CSV\">" + query + "<Columns><Column FieldName=\"region\" Name=\"Re&quot;gion\"/></Columns></Set>"))
        {
            Assert.Equal("attachment; filename=\"New Excel.csv\"", r.Headers["Content-Disposition"]);
            // The quote in the header is doubled inside a quoted field, each row ends with CRLF,
            // and a leading byte order mark is trimmed before comparing.
            Assert.Equal("\"Re\"\"gion\"\r\n\"North\"\r\n\"South\"\r\n", Site.Text(r).TrimStart('\uFEFF'));
        }
        string grouped = Regex.Replace(Site.Text(Export("ExportGroupbySetExcel", sid,
            "<Set><Columns><Column FieldName=\"r\" Name=\"Region\"/><Column FieldName=\"a\" Name=\"Amount\"/></Columns><Rows><Row r=\"North\" a=\"30\"><Row r=\"N1\" a=\"10\"/><Row r=\"N2\" a=\"20\"/></Row></Rows></Set>")), "\\s+", "");
        // A Row holding Rows becomes a left-aligned header row followed by its children as data
        // rows.
        Assert.Contains("<tr><thalign=\"left\">North</th><thalign=\"left\">30</th></tr><tr><td>N1</td><td>10</td></tr><tr><td>N2</td><td>20</td></tr>", grouped);
        string olap = Regex.Replace(Site.Text(Export("ExportOlapExcel", sid,
            "<Criteria><Cellset><xAxis><Set><Member Name=\"2000\"><Set><Member Name=\"Amount\"/></Set></Member><Member Name=\"2001\"/></Set></xAxis>"
            + "<yAxis><Set><Member Name=\"North\"><Cell FV=\"10.50\"/><Cell FV=\"7\"/></Member></Set></yAxis></Cellset></Criteria>")), "\\s+", "");
        // Nested x-axis members join with / into one header, each y-axis member heads its row, and
        // FV values are written as given, so 10.50 keeps its zero.
        Assert.Contains("<tr><td></td><th>2000/Amount</th><th>2001</th></tr><tr><th>North</th><td>10.50</td><td>7</td></tr>", olap);
    }

    [Fact]
    public void ExternalLoginGivesASessionKeyForTheCallsUntilLogout()
    {
        Site.Register(true);
        string user = Site.NewUser((int)Account.enUserTypes.LocationManager);
        Assert.Contains("Description=\"Login Error\"", Site.Text(Site.Get("HTTP_ExternalInterfaces.aspx?Action=Login&U=" + user + "&P=wrong")));

        string login = Site.Text(Site.Get("HTTP_ExternalInterfaces.aspx?Action=Login&U=" + user + "&P=pw"));
        // The whole answer must be this single element: a 36-character session key in SID and the
        // type's name in UserType.
        string sid = Regex.Match(login, "^<Login SID=\"([0-9a-f-]{36})\" UserType=\"LocationManager\"/>$").Groups[1].Value;
        string nav = Site.Text(Site.Get("HTTP_ExternalInterfaces.aspx?Action=GetNavigationData&SID=" + sid));
        // NewUser sets the caption to the user name; the LocationManager's menu carries UserType
        // 2.
        Assert.Contains("UserCaption=\"" + user + "\" IE=\"1\"", nav);
        Assert.Contains("<Menu UserType=\"2\"", nav);

        Site.Get("HTTP_ExternalInterfaces.aspx?Action=Logout&SID=" + sid).Close();
        // After Logout the same SID gets the session-end page.
        Assert.Contains("HandleSessionEnd();", Site.Text(Site.Get("HTTP_ExternalInterfaces.aspx?Action=GetNavigationData&SID=" + sid)));
    }

    [Fact]
    public void ProxyLogsInWithItsAccountAndForwardsTheCall()
    {
        // The proxy logs in to BaseURL (this site's HTTP_ExternalInterfaces) as admin with the password its code names.
        Site.Register(true);
        int ds;
        string table = Table(101, out ds);
        // The admin hash is kept so the finally block can put it back whatever the assertions do.
        object hash = Site.Sql("select password from users where username = 'admin'");
        // crypt with gen_salt('bf') stores a bcrypt hash, the form NewUser also uses.
        Site.Sql("update users set password = crypt('<password>', gen_salt('bf')) where username = 'admin'");
        try
        {
            // No session is sent: the proxy logs in by itself and forwards the action.
            string nav = Site.Text(Site.Get("HTTP_Proxy.aspx?Action=GetNavigationData"));
            Assert.Contains("<Navigation UserCaption=\"" + Site.Sql("select usercaption from users where username = 'admin'") + "\" IE=\"1\"", nav);
            // a separator in a value stays in the value: the site gets no action of that name, and no second parameter
            Assert.Equal("", Site.Text(Site.Get("HTTP_Proxy.aspx?Action=" + Uri.EscapeDataString("GetNavigationData&UID=1"))));
            // A posted body is forwarded too, and the proxy's admin account may run raw SQL.
            string rows = Site.Text(Site.Get("HTTP_Proxy.aspx?Action=ExecSQL", null, "POST", "<Q DataSource=\"" + ds + "\" Source=\"select region from " + table + " order by region\"/>", "text/xml"));
            Assert.Contains("<Rows><Row region=\"North\" /><Row region=\"South\" /></Rows>", rows);
        }
        finally
        {
            Site.Sql("update users set password = @p0 where username = 'admin'", hash);
        }
    }
}
