using System;
using System.Xml;
using System.Web;
using System.Web.UI;
using System.Web.SessionState;
using System.Web.Profile;
using MIVERIX.Operational.Authorisation;

namespace MIVERIX.Web.UserSettings {
	/// <summary>
	/// IRequiresSessionState gives this page read-write session state.
	/// </summary>
	public class UserSettings_HTTP : Page, IRequiresSessionState{
        private MIVERIXSession _MySession;

        protected DefaultProfile Profile {
            get {
                return (DefaultProfile)this.Context.Profile;
            }
        }
        protected ASP.global_asax ApplicationInstance {
            get {
                return (ASP.global_asax)this.Context.ApplicationInstance;
            }
        }

        protected void Page_Load(object sender, EventArgs e){
            try{
                // Validation runs first; if it throws, _MySession is still null when the catch
                // hands it to ShowErrorAsXml.
                _MySession = MIVERIXSession.ValidateUser(Response, Request);
                XmlDocument settingsDoc = new XmlDocument();
                XmlElement saveElem = settingsDoc.CreateElement("Save");

                String value = Request.QueryString["UITheme"];
                if (value != null && value != String.Empty) {
                    saveElem.SetAttribute("UITheme", value);
                }

                value = Request.QueryString["Language"];
                if (value != null && value != String.Empty) {
                    saveElem.SetAttribute("Language", value);
                }

                value = Request.QueryString["UIDirection"];
                if (value != null && value != String.Empty) {
                    saveElem.SetAttribute("UIDirection", value);
                }

                // Absent or empty query values add no attribute, so saveElem carries only the settings
                // this request supplies, and with none it goes out with no attributes. saveElem is never
                // appended to settingsDoc.
                Account.saveUserInfo(_MySession.SessionKey, saveElem);
            }catch(Exception ex){Misc.ShowErrorAsXml(Response, ex, _MySession);}
        }

        override protected void OnInit(EventArgs e) {
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            InitializeComponent();
            base.OnInit(e);
        }
		
        private void InitializeComponent() {    
        }
	}
}
