/*
 * Drives the asset pages over HTTP the way a browser would. Upload fetches the upload form to echo
 * its view state, then posts a multipart body built by hand. The first test stores one file under
 * a random entity type and checks that a page file and a post without a file are refused. It then
 * reads the browser's XML list as a logged-in worker, fetches the listed file, and deletes its
 * Resources folder in every case. The second test compares each image list with the files of its
 * folder on disk.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using MIVERIX.Operational.Authorisation;
using Xunit;

/// <summary>The asset pages (TemplatesServer/Assets): files of an entity record uploaded and browsed, the utility image lists.</summary>
public class AssetTests
{
    // the site folder Web/ of this checkout (tests/MIVERIX.Web.Tests/bin/Debug/net48/ -> ../../../../../Web)
    static readonly string SiteFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../Web"));

    /// <summary>Posts the upload form as a browser does (its view state, the hidden fields, the file if given); the answer page.</summary>
    static string Upload(string entityType, int entityId, string fileName, string content)
    {
        // The form is read before posting because its __VIEWSTATE value has to be sent back with
        // the post.
        string form = Site.Text(Site.Get("TemplatesServer/Assets/Asset_Upload.aspx"));
        // A fresh boundary of 32 hex digits per call keeps the delimiter from appearing in the
        // field values or the file content.
        string boundary = Guid.NewGuid().ToString("N");
        StringBuilder body = new StringBuilder();
        // Each call appends one form part, opened by "--" plus the boundary, with a blank line
        // between the part's header and its value.
        Action<string, string> field = (name, value) =>
            body.Append("--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + name + "\"\r\n\r\n" + value + "\r\n");
        field("__VIEWSTATE", Regex.Match(form, "id=\"__VIEWSTATE\" value=\"([^\"]*)\"").Groups[1].Value);
        field("txtEntityType", entityType);
        field("txtEntityId", entityId.ToString());
        // A null fileName leaves the file part out, which is how the last step of the first test
        // posts a save with no file.
        if (fileName != null)
            body.Append("--" + boundary + "\r\nContent-Disposition: form-data; name=\"txtFile\"; filename=\"" + fileName + "\"\r\nContent-Type: text/plain\r\n\r\n" + content + "\r\n");
        field("btnSave", "Save");
        body.Append("--" + boundary + "--\r\n");
        return Site.Text(Site.Get("TemplatesServer/Assets/Asset_Upload.aspx", null, "POST", body.ToString(), "multipart/form-data; boundary=" + boundary));
    }

    [Fact]
    public void UploadedFileIsListedByTheAssetBrowserAndAMissingFileOrAPageIsRefused()
    {
        // A random entity type gives this run its own Resources folder, so the list below sees
        // only these uploads and the finally block deletes exactly that folder.
        string entityType = "t" + Guid.NewGuid().ToString("N").Substring(0, 8);
        try
        {
            string page = Upload(entityType, 7, "note.txt", "hello");
            Assert.Contains("uploaded successfully", page);
            // The hidden txtSaved field carries 1 after a stored file, and 2 after each refused
            // post below.
            Assert.Contains("id=\"txtSaved\" type=\"hidden\" value=\"1\"", page);
            // a page is not stored where the server would run it
            page = Upload(entityType, 7, "note.aspx", "<%= 6 * 7 %>");
            Assert.Contains("<div id=\"txtOutput\">Error saving <br>", page);
            Assert.Contains("id=\"txtSaved\" type=\"hidden\" value=\"2\"", page);

            // The asset browser is called with a session, so a worker user is created and logged
            // in first.
            Site.Register(true);
            string sid = Site.Login(Site.NewUser((int)Account.enUserTypes.Worker), "pw");
            XmlDocument list = new XmlDocument();
            list.LoadXml(Site.Text(Site.Get("TemplatesServer/Assets/Asset_Browser_HTTP.aspx?ET=" + entityType + "&UID=7", sid)));
            XmlElement file = (XmlElement)list.SelectSingleNode("/Root/File[@FN='note.txt']");
            // Exactly one entry: the refused note.aspx was not stored beside note.txt.
            Assert.Equal(1, list.SelectNodes("/Root/File").Count);
            // its URL, relative to the page, fetches the file
            Uri url = new Uri(new Uri(Site.Url + "TemplatesServer/Assets/"), file.GetAttribute("URL").Replace('\\', '/'));
            // The leading '/' is trimmed because Site.Get takes paths relative to Site.Url, as
            // every other call here passes them.
            Assert.Equal("hello", Site.Text(Site.Get(url.AbsolutePath.TrimStart('/'))));

            // Entity 8 with no file part gets the same error output and a txtSaved of 2.
            page = Upload(entityType, 8, null, null);
            Assert.Contains("<div id=\"txtOutput\">Error saving <br>", page);
            Assert.Contains("id=\"txtSaved\" type=\"hidden\" value=\"2\"", page);
        }
        finally
        {
            // Runs even when an assertion fails; the recursive delete removes the folder with
            // every uploaded file.
            string folder = Path.Combine(SiteFolder, "Resources", entityType);
            if (Directory.Exists(folder))
                Directory.Delete(folder, true);
        }
    }

    [Fact]
    public void ImageListsListTheFilesOfTheirFolders()
    {
        XmlDocument utils = new XmlDocument();
        utils.LoadXml(Site.Text(Site.Get("TemplatesServer/Assets/Asset_Images_Http.aspx")));
        XmlDocument selector = new XmlDocument();
        selector.LoadXml(Site.Text(Site.Get("TemplatesServer/Assets/ImageSelector.aspx")));

        // Both sides are sorted, so the comparison ignores the order of the list and of the
        // directory.
        string[] held = Directory.GetFiles(Path.Combine(SiteFolder, "Assets/UI/ImagesUtils")).Select(Path.GetFileName).OrderBy(n => n).ToArray();
        Assert.NotEmpty(held);
        Assert.Equal(held, utils.SelectNodes("/ImagesUtil/Image/@Text").Cast<XmlNode>().Select(a => a.Value).OrderBy(n => n));
        // Each Value is the file's path from the page's folder TemplatesServer/Assets, hence the
        // ../../ up to the site root.
        Assert.Equal("../../Assets/UI/ImagesUtils/" + held[0], utils.SelectSingleNode("/ImagesUtil/Image[@Text='" + held[0] + "']/@Value").Value);

        held = Directory.GetFiles(Path.Combine(SiteFolder, "Assets/UtilImages")).Select(Path.GetFileName).OrderBy(n => n).ToArray();
        Assert.NotEmpty(held);
        // ImageSelector lists a different folder, Assets/UtilImages, and names its files in FN
        // attributes.
        Assert.Equal(held, selector.SelectNodes("/Root/File/@FN").Cast<XmlNode>().Select(a => a.Value).OrderBy(n => n));
    }
}
