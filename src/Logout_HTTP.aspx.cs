/*
 * Logs out the current session: the request's session key, when one is present, is passed to
 * Account.logout.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MIVERIX.Web.WebCtrl;
using MIVERIX.Operational.Authorisation;
 
public partial class Authorisation_Login_Logout_HTTP : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
{
    protected void Page_Load(object sender, EventArgs e)
    {
        MIVERIX.Web.MIVERIXSession oSess = new MIVERIX.Web.MIVERIXSession(Request, false);
        // An empty Guid means the request carried no session, so logout is skipped.
        if (oSess.SessionKey != System.Guid.Empty)
        {
            Account acc = new Account();
            acc.logout(oSess.SessionKey);
             
        }
    }
}
