/*
 * Shows the session-ended page. Loading it does nothing, and ApplicationName reads the
 * ApplicationName setting through Misc, passing Intellisys as the second argument.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MIVERIX.Operational.Authorisation;
using MIVERIX.Web;
using MIVERIX.Web.WebCtrl;

public partial class Authorisation_Login_SessionEnd : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
{
    protected void Page_Load(object sender, EventArgs e)
    {
         
    }
    public string ApplicationName
    {
        get
        {
            return Misc.GetStringValueFromWebconfig("ApplicationName", "Intellisys");
        }
    }
}
