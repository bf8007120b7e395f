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
                XmlDocument X = new XmlDocument();
                XmlElement E = X.CreateElement("Save");

                String Temp = Request.QueryString["UITheme"];
                if (Temp != null && Temp != String.Empty) {
                    E.SetAttribute("UITheme", Temp);
                }

                Temp = Request.QueryString["Language"];
                if (Temp != null && Temp != String.Empty) {
                    E.SetAttribute("Language", Temp);
                }

                Temp = Request.QueryString["UIDirection"];
                if (Temp != null && Temp != String.Empty) {
                    E.SetAttribute("UIDirection", Temp);
                }

                // Absent or empty query values add no attribute, so E carries only the settings
                // this request supplies, and with none it goes out with no attributes. E is never
                // appended to X.
                Account.saveUserInfo(_MySession.SessionKey, E);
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
