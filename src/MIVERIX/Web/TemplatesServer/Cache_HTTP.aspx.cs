/*
 * Validates the caller's session, reads an XML document from the request body and stores it in the
 * ASP.NET cache for a number of minutes given by the Time query value. The cache key joins the
 * Action query value with the session key. The page replies with a small Key element naming that
 * key, and reports any failure as XML instead.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml;
using MIVERIX.Web;
using MIVERIX.Web.BusinessLogic;

namespace MIVERIX.Web.TemplatesServer
{
    public class Cache_HTTP : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
    {
        private MIVERIXSession _MySession = null;

        protected System.Web.Profile.DefaultProfile Profile
        {
            get
            {
                return (System.Web.Profile.DefaultProfile)Context.Profile;
            }
        }
        protected ASP.global_asax ApplicationInstance
        {
            get
            {
                return (ASP.global_asax)Context.ApplicationInstance;
            }
        }

        protected void Page_Load(object sender, System.EventArgs e)
        {
            try
            {
                // Runs first so that _MySession is set for building the key; if it throws, the
                // catch block receives a null session.
                _MySession = MIVERIXSession.ValidateUser(Response, Request);

                Response.ContentType = "text/xml";

                string action = Request.QueryString["Action"];
                int minutes = Misc.GetIntValueFromRequestQueryString(Request, "Time", 10);

                string key = string.Format("{0}_{1}", action, _MySession.SessionKey);

                // The expiry is absolute: for example, Time=30 makes the entry expire 30 minutes
                // from now, however often it is read.
                DateTime dt = DateTime.Now;
                dt = dt.AddMinutes(minutes);

                XmlDocument doc = new XmlDocument();
                // With no resolver, references to external DTDs or entities in the posted XML are
                // not fetched while loading.
                doc.XmlResolver = null;
                doc.Load(Request.InputStream);
                // For example, Action=Report with session key ABC gives "Report_ABC"; Cache.Add
                // keeps an existing entry with that key rather than replacing it.
                Cache.Add(key, doc, null, dt, System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, null);
                // The element is created from doc but never appended, so the cached document is
                // unchanged and only this element's markup is returned.
                XmlElement retElem = doc.CreateElement("Key");
                retElem.SetAttribute("Key", key);

                Response.Write(retElem.OuterXml);
            }
            catch (Exception err)
            {
                Misc.ShowErrorAsXml(Response, err, _MySession);
            }
        }

        #region Web Form Designer generated code
        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
		}
		#endregion
    }
}
