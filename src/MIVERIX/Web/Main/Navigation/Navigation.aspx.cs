/*
 * Sets up the navigation page. On load it checks page access, validates the user session and asks
 * an OlapWebServer for the navigation XML, which it keeps in DocMetadata. The public members then
 * expose that XML: GetData writes it to the response, and UITheme and UIDir read attributes from
 * its root element.
 */
using MIVERIX.Operational.Security;
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using MIVERIX.Web;
using MIVERIX.Web.MIVERIXAnalysis;
using System.Xml;

namespace MIVERIX.Web.Main.Navigation
{
    public partial class Navigation : System.Web.UI.Page
    {
        private MIVERIXSession _MySession;
        /// <summary>
        /// Stays null until Page_Load succeeds, so GetData, UITheme and UIDir throw if loading
        /// failed.
        /// </summary>
        XmlDocument DocMetadata = null;


        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                Misc.CheckPageAccess(Response);

                // Its session key and user info feed the OlapWebServer constructor below.
                _MySession = MIVERIXSession.ValidateUser(Response, Request);

                OlapWebServer olap = new OlapWebServer(_MySession.SessionKey, Request, MIVERIXSession.GetUserInfo(_MySession), false);
                DocMetadata = olap.GetNavigationData(false);

            }
            catch (Exception ex)
            {
                // _MySession is still null here if ValidateUser itself threw.
                Misc.ShowHTMLError(Response, ex, _MySession);
            }

        }


        public void GetData()
        {
            // Writes the full XML markup of the document straight into the response.
            Response.Write(DocMetadata.InnerXml);
        }
        public string UITheme
        {
            get
            {
                // GetAttribute returns an empty string when the root has no "UIT" attribute.
                return DocMetadata.DocumentElement.GetAttribute("UIT");
            }
        }

        public string UIDir
        {
            get
            {
                return DocMetadata.DocumentElement.GetAttribute("UIDir");

            }
        }

        public string ApplicationName
        {
            get
            {
                return Misc.GetStringValueFromWebconfig("ApplicationName", "Intellisys");

            }
        }

        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {

        }
    }
}
