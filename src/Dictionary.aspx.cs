/*
 * Builds the language dictionary XML for the page. Page_Load validates the session and loads the
 * user's info, which GetData and the properties read, so it must run first. GetData localizes a
 * legend XML, appends the root of each language file under Data/Languages, and writes the result
 * to the response, or writes any error as XML.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using MIVERIX.Operational.Authorisation;

public partial class Enterprise_Dictionary_Dictionary : System.Web.UI.Page
{
    private MIVERIX.Web.MIVERIXSession _MySession;
    private UserInfo userInfo;

    protected void Page_Load(object sender, EventArgs e)
    {
        _MySession = MIVERIX.Web.MIVERIXSession.ValidateUser(Response, Request);
        userInfo = MIVERIX.Web.MIVERIXSession.GetUserInfo(_MySession);
    }

    public void GetData()
    {

        try
        {
            string languageFolder = Server.MapPath(".");

            XmlDocument doc = new XmlDocument();
            doc.Load(Server.MapPath("XML/Legend_Dictionary.xml"));


            XmlElement legendElem = (XmlElement)doc.SelectSingleNode("*/Legend");
            XmlElement elem = (XmlElement)doc.SelectSingleNode("*/Data/Languages");

            XmlDocument localXML = new XmlDocument();


            MIVERIX.Web.Misc.LocalizeLegend(doc, userInfo.Language, _MySession.SessionKey);
            
            // Read list of XML files from directory
            languageFolder = Request.MapPath("../../Localization/Language");

            // Every file in the folder is parsed as XML, whatever its extension; a file that fails
            // to parse sends the error XML instead of the document.
            string[] fileList = System.IO.Directory.GetFiles(languageFolder);
            foreach (string file in fileList)
            {
                string fileName = System.IO.Path.GetFileName(file);

                // localXML is reused, but ImportNode makes a deep copy into doc, so later loads
                // leave appended nodes unchanged.
                localXML.Load(languageFolder + "\\" + fileName);
                elem.AppendChild(doc.ImportNode(localXML.DocumentElement, true));
            }
            Response.Write(doc.InnerXml);
        }
        catch (Exception ex)
        {
            MIVERIX.Web.Misc.ShowErrorAsXml(Response, ex, _MySession);
        }
    }

    public string IsAdmin
    {
        get { if (userInfo.UserType == (int)Account.enUserTypes.Administrator) return "true"; else return "false"; }
    }
    public string UITheme
    {
        // For example, theme "blue" with direction "rtl" gives "blue_rtl"; any other direction
        // keeps "blue".
        get { if (UIDir == "rtl") return userInfo.UITheme + "_rtl"; else return userInfo.UITheme; }
    }
    public string UIDir
    {
        get { return userInfo.UIDirection; }
    }
}
