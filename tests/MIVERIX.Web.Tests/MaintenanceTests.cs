/*
 * Calls the maintenance pages over HTTP as a logged-in user, mostly ScreenEntityHTTP.aspx with an
 * Action, an entity type (ET) and a Single or Multi template type (TT). It checks the XML or HTML
 * answers against rows written or read with direct SQL. The tests that touch data make their own
 * user and uniquely named rows, so they do not depend on each other's data. Two tests build the
 * server objects directly to check rule parsing and record loading without HTTP.
 */
using System;
using System.IO;
using System.Xml;
using Xunit;

/// <summary>The maintenance screens of the started site (TemplatesServer/ScreenEntity), as the browser calls them.</summary>
public class MaintenanceTests
{
    const string Folder = "TemplatesServer/ScreenEntity/";

    /// <summary>
    /// Logs in a new user created with type 0; the returned session id goes with every page call.
    /// </summary>
    static string Admin()
    {
        Site.Register(true);
        return Site.Login(Site.NewUser(0), "pw");
    }

    /// <summary>
    /// A null body sends a GET; any other body, even "", sends a POST, which is how Delete below is
    /// posted with an empty body.
    /// </summary>
    static string Http(string query, string sid, string body = null)
    {
        return Site.Text(Site.Get(Folder + "ScreenEntityHTTP.aspx?" + query, sid, body == null ? "GET" : "POST", body));
    }

    static XmlDocument Xml(string text)
    {
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(text);
        return doc;
    }

    static int NewProfile(string name)
    {
        // Inserts straight into the table and reads the new id back from the returning clause; Sql
        // gives an object, hence the conversion.
        return Convert.ToInt32(Site.Sql("insert into profiles (name) values (@p0) returning id", name));
    }

    static string NewName()
    {
        // "m" plus ten hex digits of a new Guid: a name unique enough that filters on it match
        // only this test's rows.
        return "m" + Guid.NewGuid().ToString("N").Substring(0, 10);
    }

    [Fact]
    public void PageListsTheFilteredUsersInTheSortOrder()
    {
        string sid = Admin(), prefix = NewName();
        foreach (string s in new[] { "b", "a", "c" })
            Site.Sql("insert into users (username, password) values (@p0, crypt('x', gen_salt('bf')))", prefix + s);
        // The filter on the unique prefix (DataType 1, ValueOp 4) must keep exactly the three rows
        // inserted above. The descending sort on Name must give c, b, a whatever the insert order
        // b, a, c.
        XmlDocument page = Xml(Http("Action=Page&ET=User&TT=Multi", sid,
            "<Action SortField=\"Name\" SortDir=\"desc\"><Filter><Attribute FieldName=\"Name\" Value=\"" + prefix + "\" DataType=\"1\" ValueOp=\"4\"/></Filter></Action>"));
        Assert.Equal("3", page.DocumentElement.GetAttribute("totalRecords"));
        XmlNodeList users = page.SelectNodes("Users/User/@Name");
        Assert.Equal(new[] { prefix + "c", prefix + "b", prefix + "a" }, new[] { users[0].Value, users[1].Value, users[2].Value });
    }

    [Fact]
    public void GetExtendedOpensOneUser()
    {
        string sid = Admin(), name = Site.NewUser(2);
        object id = Site.Sql("select id from users where username = @p0", name);
        // UID is the user's database id; GetExtended answers with the record itself as the root
        // element.
        XmlElement user = Xml(Http("Action=GetExtended&ET=User&TT=Single&UID=" + id, sid)).DocumentElement;
        Assert.Equal("User", user.Name);
        Assert.Equal(name, user.GetAttribute("Name"));
        Assert.Equal("2", user.GetAttribute("UserType"));
    }

    [Fact]
    public void SaveAddsAndUpdatesAProfileAndDeleteRemovesIt()
    {
        string sid = Admin(), name = NewName();
        // A Profile with no Id is added, and the answer's root carries the new Id, checked against
        // the table.
        XmlElement saved = Xml(Http("Action=Save&ET=Profile&TT=Single", sid, "<Action><Profile Name=\"" + name + "\" Description=\"new\" Status=\"4\"/></Action>")).DocumentElement;
        string id = saved.GetAttribute("Id");
        Assert.Equal(name, Site.Sql("select name from profiles where id = @p0", int.Parse(id)));

        // The same Save with an Id updates that row; Name is left out and only Description and
        // Status are sent.
        Http("Action=Save&ET=Profile&TT=Single", sid, "<Action><Profile Id=\"" + id + "\" Description=\"changed\" Status=\"2\"/></Action>");
        Assert.Equal("changed", Site.Sql("select description from profiles where id = @p0", int.Parse(id)));

        // The empty body makes Http post the delete.
        Assert.Contains("Deleted Successfully", Http("Action=Delete&ET=Profile&TT=Single&UID=" + id, sid, ""));
        // PostgreSQL's count gives a bigint, which comes back as a long, hence 0L.
        Assert.Equal(0L, Site.Sql("select count(*) from profiles where id = @p0", int.Parse(id)));
    }

    [Fact]
    public void ValidateFindsTheProfileThatHasTheName()
    {
        string sid = Admin(), name = NewName();
        int id = NewProfile(name);
        // VT names the field and VV the value to look for; the match comes back as a Profile
        // element under the root.
        XmlDocument found = Xml(Http("Action=Validate&ET=Profile&TT=Single&VT=Name&VV=" + name, sid));
        Assert.Equal(id.ToString(), ((XmlElement)found.SelectSingleNode("*/Profile")).GetAttribute("Id"));
        // The same name with an extra "x" matches no profile, so no Profile element comes back.
        Assert.Null(Xml(Http("Action=Validate&ET=Profile&TT=Single&VT=Name&VV=" + name + "x", sid)).SelectSingleNode("*/Profile"));
    }

    [Fact]
    public void CacheLayoutIsAppliedToTheNextLegend()
    {
        string sid = Admin();
        // Name gets width 333, position 3 and hidden. UserCaption gets width 20, position 1 and
        // Hidden="0", which the legend below shows as no Hidden attribute at all.
        Assert.Contains("Persisted", Http("Action=CacheLayout&ET=User&TT=Multi", sid,
            "<Layout><Template Id=\"Grid\"><Attribute Id=\"Name\" DW=\"333\" Seq=\"3\" Hidden=\"1\"/><Attribute Id=\"UserCaption\" DW=\"20\" Seq=\"1\" Hidden=\"0\"/></Template></Layout>"));
        XmlDocument legend = Xml(Http("Action=getLegendMulti&ET=User&TT=Multi", sid));
        XmlElement name = (XmlElement)legend.SelectSingleNode("//Template[@Id='Grid']/Attribute[@Id='Name']");
        XmlElement caption = (XmlElement)legend.SelectSingleNode("//Template[@Id='Grid']/Attribute[@Id='UserCaption']");
        Assert.Equal(new[] { "333", "3", "1" }, new[] { name.GetAttribute("DW"), name.GetAttribute("Seq"), name.GetAttribute("Hidden") });
        Assert.Equal(new[] { "20", "1" }, new[] { caption.GetAttribute("DW"), caption.GetAttribute("Seq") });
        Assert.False(caption.HasAttribute("Hidden"));
    }

    [Fact]
    public void HtmlPrintListsTheRecords()
    {
        string sid = Admin(), first = NewName(), second = NewName();
        NewProfile(first);
        NewProfile(second);
        // Both new profiles appear as cells of the printed table, whose title is the entity type.
        string page = Site.Text(Site.Get(Folder + "Print_HTML_Master.aspx?ET=Profile&TT=Multi", sid));
        Assert.Contains("<title>Profile</title>", page);
        Assert.Contains("<td>" + first + "</td>", page);
        Assert.Contains("<td>" + second + "</td>", page);
    }

    [Fact]
    public void CacheHttpAnswersTheKeyOfThePostedXml()
    {
        string sid = Admin();
        // The answer's Key is the Action joined to the session id, "Grid_" plus sid; a body that
        // is not XML gets an Error element instead.
        string answer = Site.Text(Site.Get(Folder + "Cache_HTTP.aspx?Action=Grid&Time=5", sid, "POST", "<Rows><Row A=\"1\"/></Rows>"));
        Assert.Equal("Grid_" + sid, Xml(answer).DocumentElement.GetAttribute("Key"));
        Assert.Contains("<Error ", Site.Text(Site.Get(Folder + "Cache_HTTP.aspx?Action=Grid", sid, "POST", "not xml")));
    }

    [Fact]
    public void RuleAppliesOnlyWhenAllItsConditionsHold()
    {
        // The first rule's one condition holds on the User data, so Legend/A goes. The second rule
        // also needs a Profile node, which is absent, so Legend/B stays. The XML comment among the
        // rules has to be passed over.
        XmlDocument screen = Xml("<Screen><Legend><A/><B/></Legend><Data><User Name=\"x\"/></Data><Rules><!-- two rules -->"
            + "<Rule><if Xpath=\"User\" Field=\"Name\" Value=\"x\"/><Then Xpath=\"Legend/A\" Action=\"RemoveNode\"/></Rule>"
            + "<Rule><if Xpath=\"User\" Field=\"Name\" Value=\"x\"/><if Xpath=\"Profile\" Field=\"Name\" Value=\"x\"/><Then Xpath=\"Legend/B\" Action=\"RemoveNode\"/></Rule></Rules></Screen>");
        // The parser gets null as its first argument and rewrites the document in place.
        new MIVERIX.Web.TemplatesServer.AccessabilityParser(null, screen).Parse();
        Assert.Equal("<Legend><B /></Legend>", screen.SelectSingleNode("Screen/Legend").OuterXml);
    }

    [Fact]
    public void RecordLoadedForEditKeepsItsIdAndName()
    {
        string sid = Admin(), profile = NewName();
        int profileId = NewProfile(profile);
        // The session id is the login's Guid, from which the session and its user info are built
        // directly rather than through a request.
        Guid key = Guid.Parse(sid);
        MIVERIX.Web.MIVERIXSession session = new MIVERIX.Web.MIVERIXSession(key, 0, MIVERIX.Operational.Authorisation.Account.getUserInfo(key));
        // The last argument is the site's Web folder, reached from the test binaries.
        MIVERIX.Web.TemplatesServer.ScreenEntity entity = new MIVERIX.Web.TemplatesServer.ScreenEntity("Profile", "Single", session,
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../Web/"));
        // The loaded record sits under the Data element of the answer's root.
        XmlElement record = (XmlElement)entity.getLegendSingleExtended(profileId, false).SelectSingleNode("*/Data/Profile");
        Assert.Equal(profileId.ToString(), record.GetAttribute("Id"));
        Assert.Equal(profile, record.GetAttribute("Name"));
    }

    [Fact]
    public void ScreenEntityPageRendersForEditAndForAddMode()
    {
        string sid = Admin(), user = Site.NewUser(4), profile = NewName();
        object userId = Site.Sql("select id from users where username = @p0", user);
        int profileId = NewProfile(profile);

        // Edit mode embeds the user's record with its Id and Name, sets workMode 0, and gives
        // LoginPassword no Required flag.
        string edit = Site.Text(Site.Get(Folder + "ScreenEntityPage.aspx?ET=User&TT=Single&UID=" + userId, sid));
        Assert.Contains("<Data><User Id=\"" + userId + "\" Name=\"" + user + "\"", edit);
        Assert.Contains("workMode=0;", edit);
        Assert.Contains("<Attribute Id=\"LoginPassword\" Caption=\"Password\" DW=\"150\" Seq=\"2\" />", edit);

        // WM=1 is add mode: workMode 1, the new-code placeholder, and LoginPassword marked
        // Required.
        string add = Site.Text(Site.Get(Folder + "ScreenEntityPage.aspx?ET=User&TT=Single&WM=1", sid));
        Assert.Contains("workMode=1;", add);
        Assert.Contains("NewCode='new code';", add);
        Assert.Contains("<Attribute Id=\"LoginPassword\" Caption=\"Password\" DW=\"150\" Seq=\"2\" Required=\"1\" />", add);

        // WM=2 copies a record: the page is still in workMode 1, and the Profile's first attribute
        // is Name prefixed "Copy of ", with no Id before it.
        string copy = Site.Text(Site.Get(Folder + "ScreenEntityPage.aspx?ET=Profile&TT=Single&WM=2&UID=" + profileId, sid));
        Assert.Contains("workMode=1;", copy);
        Assert.Contains("<Data><Profile Name=\"Copy of " + profile + "\"", copy);

        // Logged in as the type-4 user itself, the same add page comes with an empty data island
        // and requests the legend over HTTP instead.
        string worker = Site.Text(Site.Get(Folder + "ScreenEntityPage.aspx?ET=User&TT=Single&WM=1", Site.Login(user, "pw")));
        Assert.Contains("<xml id='xmlData'></xml>", worker);
        Assert.Contains("doEntityHTTPRequest(getEntityHttpURL('GetLegendSingle','User','Single'", worker);
    }
}
