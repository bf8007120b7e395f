using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MIVERIX.Operational.Authorisation;
using MIVERIX.Web.WebCtrl;
namespace MIVERIX.Web.Authorisation
{
    public partial class Impersonate : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
    {
        MIVERIX.Web.MIVERIXSession _MySession;
        protected void Page_Load(object sender, System.EventArgs e)
        {

            _MySession = MIVERIX.Web.MIVERIXSession.ValidateUser(Response, Request);

            Response.Buffer = true;
            // Clearing the buffered output before the redirect keeps anything already written from
            // reaching the browser.
            Response.Clear();

            string sAction;
            sAction = Request.QueryString["Action"];
            if (sAction != null)
            {

                string sidCookie = Request.Cookies["MIVERIX"]["sid"];
                string utCookie = Request.Cookies["MIVERIX"]["ut"];
                string ucCookie = Request.Cookies["MIVERIX"]["uc"];
                // After clearing, only the cookies set below go out with this response.
                Response.Cookies.Clear();
                MIVERIX.Web.MIVERIXSession.setSessionCookie(Response, sidCookie);
                MIVERIX.Web.MIVERIXSession.setCooky(Response, "ut", utCookie);
                MIVERIX.Web.MIVERIXSession.setCooky(Response, "uc", ucCookie);
                if (sAction == "I")
                {                    
                    MIVERIX.Web.MIVERIXSession.setCooky(Response, "ii", "1");
                    MIVERIX.Web.MIVERIXSession.setCooky(Response, "iut", Request.QueryString["IUT"]);
                    MIVERIX.Web.MIVERIXSession.setCooky(Response, "iui", Request.QueryString["IUI"]);
                    MIVERIX.Web.MIVERIXSession.setCooky(Response, "iuc", Request.QueryString["IUC"]);
                    // Convert.ToInt32 gives 0 for a missing IUI and throws FormatException for
                    // non-numeric text.
                    _MySession.impersonate(Convert.ToInt32(Request.QueryString["IUI"]));
                    
                }
                else if (sAction == "SI")
                {
                    _MySession.unImpersonate();
                    
                }


            }
            Response.Redirect("../../Main/Navigation/Navigation.aspx");
        }

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        private void InitializeComponent()
        {
        }
 
    }
}
