using System;
using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Text;
using Xunit;

// The tests share one database and one registration row: they run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The started site (scripts/start-site.sh; SITE_URL) and the main database behind it, reached through the
/// SQL Server stand-in as the site reaches it. Each test sets up its own data here.
/// No test makes System.Web objects in this process: under Mono they put the web configuration in place of
/// the test's App.config, and the data layer would then find no ConnectionString.
/// </summary>
static class Site
{
    public static readonly string Url = Environment.GetEnvironmentVariable("SITE_URL") ?? "http://127.0.0.1:8080/";
    const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=Cyrefen;User ID=sa;Password=sa";

    public static object Sql(string sql, params object[] values)
    {
        using (SqlConnection conn = new SqlConnection(ConnectionString))
        {
            SqlCommand cmd = new SqlCommand(sql, conn);
            for (int i = 0; i < values.Length; i++)
                cmd.Parameters.AddWithValue("@p" + i, values[i]);
            conn.Open();
            return cmd.ExecuteScalar();
        }
    }

    /// <summary>Past the licence check: the registration row of this computer, as a tester inserts it.</summary>
    public static void Register(bool registered)
    {
        string computer = MIVERIX.Operational.Authorisation.Account.GetComputerName();
        Sql("delete from registration where computername = @p0", computer);
        if (registered)
            Sql("insert into registration (computername, regkey) values (@p0, 'test')", computer);
    }

    /// <summary>A new user of the given type, whose name is returned; its password is "pw".</summary>
    public static string NewUser(int userType)
    {
        string name = "t" + Guid.NewGuid().ToString("N").Substring(0, 10);
        Sql("insert into users (username, password, usertype, usercaption) values (@p0, crypt('pw', gen_salt('bf')), @p1, @p0)", name, userType);
        return name;
    }

    /// <summary>
    /// One request as a browser sends it. A 502 is asked once more: under load, mono-fastcgi-server4 now and then fails a
    /// request that ends with Response.End ("Unable to reset abort"), which nginx answers with Bad Gateway.
    /// </summary>
    public static HttpWebResponse Get(string path, string sid = null, string method = "GET", string body = null, string contentType = "application/x-www-form-urlencoded")
    {
        HttpWebResponse response = Send(path, sid, method, body, contentType);
        if (response.StatusCode != HttpStatusCode.BadGateway)
            return response;
        response.Close();
        return Send(path, sid, method, body, contentType);
    }

    static HttpWebResponse Send(string path, string sid, string method, string body, string contentType)
    {
        HttpWebRequest request = (HttpWebRequest)WebRequest.Create(Url + path);
        request.Method = method;
        request.AllowAutoRedirect = false;
        request.CookieContainer = new CookieContainer();
        if (sid != null)
            request.CookieContainer.Add(new Uri(Url), new Cookie("MIVERIX", "sid=" + sid));
        if (body != null)
        {
            request.ContentType = contentType;
            byte[] bytes = Encoding.UTF8.GetBytes(body);
            using (Stream s = request.GetRequestStream())
                s.Write(bytes, 0, bytes.Length);
        }
        try { return (HttpWebResponse)request.GetResponse(); }
        catch (WebException e) when (e.Response != null) { return (HttpWebResponse)e.Response; }
    }

    public static string Text(HttpWebResponse response)
    {
        using (response)
        using (StreamReader reader = new StreamReader(response.GetResponseStream()))
            return reader.ReadToEnd();
    }

    /// <summary>Logs in through the login page as a browser does; the session key of the MIVERIX cookie.</summary>
    public static string Login(string user, string password)
    {
        using (HttpWebResponse r = Get("Authorisation/Login/LoginEntry.aspx", null, "POST", "username=" + user + "&passw=" + password))
        {
            Assert.Equal(HttpStatusCode.Found, r.StatusCode);
            Assert.EndsWith("/Main/Navigation/Navigation.aspx", r.Headers["Location"]);
            string cookie = r.Headers["Set-Cookie"];
            int at = cookie.IndexOf("sid=") + 4;
            return cookie.Substring(at, 36);
        }
    }
}
