/*
 * Drives the started site over HTTP as a browser would: login, registration, navigation menus,
 * logout, impersonation, user settings, the licence upload and the dictionary page. Each test sets
 * the registration row and makes its own user through Site, then asserts on a redirect or on
 * fragments of the returned text. Some checks read session state back in this process through
 * Account.getUserInfo, using the session key from the cookie, so they see what the site stored in
 * the shared database.
 */
using System;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml;
using MIVERIX.Operational.Authorisation;
using Xunit;

/// <summary>The login, registration, navigation, settings and dictionary pages of the started site.</summary>
public class SiteTests
{
    /// <summary>
    /// The computer is registered first, since unregistered logins are redirected to registration;
    /// a fresh user of the type then logs in with the password NewUser gives it.
    /// </summary>
    static string Login(Account.enUserTypes type, out string user)
    {
        Site.Register(true);
        user = Site.NewUser((int)type);
        return Site.Login(user, "pw");
    }

    [Fact]
    public void LoginWhileUnregisteredGoesToRegistration()
    {
        // With the registration row gone, even an admin login is redirected to registration; only
        // the redirect is checked.
        Site.Register(false);
        using (HttpWebResponse r = Site.Get("Authorisation/Login/LoginEntry.aspx", null, "POST", "username=admin&passw=admin"))
        {
            Assert.Equal(HttpStatusCode.Found, r.StatusCode);
            Assert.EndsWith("/Enterprise/Registration/RegisterSystem.aspx", r.Headers["Location"]);
        }
    }

    [Fact]
    public void WrongPasswordFailsAndTheRightOneOpensNavigationWithTheMenuOfTheUsersType()
    {
        Site.Register(true);
        string user = Site.NewUser((int)Account.enUserTypes.Worker);
        string page = Site.Text(Site.Get("Authorisation/Login/LoginEntry.aspx", null, "POST", "username=" + user + "&passw=wrong"));
        Assert.Contains("Login failed", page);

        string sid = Site.Login(user, "pw");
        string nav = Site.Text(Site.Get("Main/Navigation/Navigation.aspx", sid));
        // The Worker's menu carries UserType 4 and lacks the IA="1" mark that the administrator's
        // menu, UserType 0, has below.
        Assert.Contains("<Menu UserType=\"4\">", nav);
        Assert.DoesNotContain("IA=\"1\"", nav);
        Assert.Contains("LoadingData=\"Loading...\"", nav);

        nav = Site.Text(Site.Get("Main/Navigation/Navigation.aspx", Login(Account.enUserTypes.Administrator, out user)));
        Assert.Contains("<Menu UserType=\"0\">", nav);
        Assert.Contains("IA=\"1\"", nav);
    }

    [Theory]
    [InlineData(Account.enUserTypes.LocationManager)]
    [InlineData(Account.enUserTypes.Worker)]
    public void EveryItemOfTheMenuOpensItsPageForTheUsersType(Account.enUserTypes type)
    {
        string user;
        string sid = Login(type, out user);
        string nav = Site.Text(Site.Get("Main/Navigation/Navigation.aspx", sid));
        // Items are searched only after the Menu opening tag; group 1 is the Id and group 2 the
        // URL without its leading ../../, which makes it relative to the site root as Get expects.
        // Both types must have five items.
        MatchCollection items = Regex.Matches(nav.Substring(nav.IndexOf("<Menu ")), "<Item Id=\"(\\w+)\" Name=\"[^\"]*\" URL=\"\\.\\./\\.\\./([^\"]+)\"");
        Assert.Equal(5, items.Count);
        // Logout is skipped because opening it would end the session the remaining items are
        // fetched with.
        foreach (Match item in items)
            if (item.Groups[1].Value != "Logout")
            {
                // The URL comes from XML attribute text, so its escaped ampersands are turned back
                // into & first.
                HttpWebResponse r = Site.Get(item.Groups[2].Value.Replace("&amp;", "&"), sid);
                Assert.Equal(HttpStatusCode.OK, r.StatusCode);
                Assert.DoesNotContain("<title>Error</title>", Site.Text(r));
            }
    }

    [Fact]
    public void LogoutEndsTheSession()
    {
        string user;
        string sid = Login(Account.enUserTypes.Worker, out user);
        Site.Text(Site.Get("Authorisation/Login/Logout_HTTP.aspx", sid));
        string page = Site.Text(Site.Get("Main/Navigation/Navigation.aspx", sid));
        Assert.Contains("HandleSessionEnd();", page);
        Assert.DoesNotContain("<Menu", page);
    }

    [Fact]
    public void RequestWithoutSessionGetsTheSessionEndPage()
    {
        // Without a cookie a posted cache request gets the session-end page and no Key; the
        // external interface answers alike, while the login page still shows its form.
        string page = Site.Text(Site.Get("TemplatesServer/ScreenEntity/Cache_HTTP.aspx?Action=Board", null, "POST", "<P/>", "text/xml"));
        Assert.Contains("HandleSessionEnd();", page);
        Assert.DoesNotContain("Key=", page);
        Assert.Contains("HandleSessionEnd();", Site.Text(Site.Get("HTTP_ExternalInterfaces.aspx?Action=GetNavigationData")));
        Assert.Contains("<form method=\"post\" action=\"LoginEntry.aspx\">", Site.Text(Site.Get("Authorisation/Login/LoginEntry.aspx")));
    }

    [Fact]
    public void ImpersonationSwitchesTheUserUntilItIsStopped()
    {
        // The worker exists before the administrator logs in; its database id goes in IUI, with
        // IUT 4 as its type.
        string admin, worker = Site.NewUser((int)Account.enUserTypes.Worker);
        string sid = Login(Account.enUserTypes.Administrator, out admin);
        int workerId = Convert.ToInt32(Site.Sql("select id from users where username = @p0", worker));

        using (HttpWebResponse r = Site.Get("Authorisation/Login/Impersonate.aspx?Action=I&IUT=4&IUC=x&IUI=" + workerId, sid))
            Assert.EndsWith("/Main/Navigation/Navigation.aspx", r.Headers["Location"]);
        // getUserInfo reads the shared database here, so it shows which user the site now ties to
        // the session key.
        Assert.Equal(worker, Account.getUserInfo(new Guid(sid)).UserName);

        // Action=SI stops impersonating; the response is closed unread.
        Site.Get("Authorisation/Login/Impersonate.aspx?Action=SI", sid).Close();
        Assert.Equal(admin, Account.getUserInfo(new Guid(sid)).UserName);
    }

    [Fact]
    public void UserSettingsAreSavedForTheSessionsUser()
    {
        string user;
        string sid = Login(Account.enUserTypes.LocationManager, out user);
        Site.Text(Site.Get("Enterprise/UserSettings/UserSettings_HTTP.aspx?UITheme=green&UIDirection=rtl", sid));
        UserInfo info = Account.getUserInfo(new Guid(sid));
        Assert.Equal("green", info.UITheme);
        Assert.Equal("rtl", info.UIDirection);
        // Only theme and direction were sent, so the language stays eng.
        Assert.Equal("eng", info.Language);
    }

    /// <summary>
    /// The form page is fetched without a session and each hidden input is copied into its own
    /// part, so the post carries the page's form state; btnSave makes it a press of the save
    /// button.
    /// </summary>
    static string PostLicence(string file)
    {
        string form = Site.Text(Site.Get("Enterprise/Registration/RegisterSystem.aspx"));
        string boundary = "----b" + Guid.NewGuid().ToString("N");
        string body = "";
        foreach (Match m in Regex.Matches(form, "<input type=\"hidden\" name=\"([^\"]+)\" id=\"[^\"]+\" value=\"([^\"]*)\""))
            body += "--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + m.Groups[1].Value + "\"\r\n\r\n" + m.Groups[2].Value + "\r\n";
        body += "--" + boundary + "\r\nContent-Disposition: form-data; name=\"btnSave\"\r\n\r\nSave\r\n";
        // With file null the filename is empty and, as concatenating null adds nothing, so is the
        // content.
        body += "--" + boundary + "\r\nContent-Disposition: form-data; name=\"txtFile\"; filename=\"" + (file == null ? "" : "licence.xml")
            + "\"\r\nContent-Type: text/xml\r\n\r\n" + file + "\r\n--" + boundary + "--\r\n";
        return Site.Text(Site.Get("Enterprise/Registration/RegisterSystem.aspx", null, "POST", body, "multipart/form-data; boundary=" + boundary));
    }

    [Fact]
    public void LicenceFileIsRefusedAndAMissingFileSaysSo()
    {
        Site.Register(false);
        // The rejected file and the missing one each give their own message, and neither registers
        // the computer.
        Assert.Contains("Invalid license file!", PostLicence("<Licence><KEY>0000-1111-2222</KEY></Licence>"));
        Assert.Contains("Missing license file!", PostLicence(null));
        Assert.False(Account.IsSystemRegistered());
    }

    [Fact]
    public void DictionaryPageListsTheLanguagesWithTheLocalizedLegend()
    {
        string user;
        string page = Site.Text(Site.Get("Enterprise/Dictionary/Dictionary.aspx", Login(Account.enUserTypes.Administrator, out user)));
        Assert.Contains("data-admin=\"true\"", page);
        Assert.Contains("<Languages><Language Id=\"eng\"", page);
        Assert.Contains("<Fixed><Language ", page);
    }
}
