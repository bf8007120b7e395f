/*
 * Runs the login form. After the page access check, r=1 in the query shows a session-ended message
 * and stops. Otherwise any session the request already has is logged out, and a post with both
 * username and passw filled in goes to handleLogin. handleLogin calls Account.login and acts on
 * the status it returns: it sends the user to system registration, sets the session cookie and
 * redirects to navigation, or shows an error in lblErrorMessage. ApplicationName and ReportId are
 * read-only values for the page.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MIVERIX.Operational.Authorisation;
using MIVERIX.Web.WebCtrl;

namespace MIVERIX.Web.Authorisation
{
    public partial class LoginEntry : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
    {
        
        protected System.Web.UI.WebControls.Label lblErrorMessage;
        public string username, password;
        protected void Page_Load(object sender, EventArgs e)
        {
            Misc.CheckPageAccess(Response);  
            
            // Concatenating with an empty string turns a missing value into "", so the comparisons
            // below need no null check.
            string Reason = string.Concat(Request.QueryString["r"], "");
            if (Reason == "1")
            {
                lblErrorMessage.Text = "Your session has ended. Please relogin to the system.";
                // Returning here skips both the logout of the existing session and any login
                // attempt.
                return;
            }
            MIVERIX.Web.MIVERIXSession oSess;
            oSess = MIVERIX.Web.MIVERIXSession.ValidateUser(null, Request, true, false);
            if (oSess != null)
            {                
                // Any session still valid for this request is ended before a new login, so loading
                // this page signs the user out.
                MIVERIX.Web.MIVERIXSession.LogOut(oSess, Response);
            }
            Response.Buffer = true;
            username = string.Concat(Request.Form["username"], "");
            password = string.Concat(Request.Form["passw"], "");
            // If either field is empty, no login is attempted and the form is simply shown.
            if (username != string.Empty && password != string.Empty)
            {
                handleLogin();
            }
        }

        private void handleLogin()
        {            
            System.Guid sid = System.Guid.Empty;
            string RID = "";
            Response.Clear();
            Account.enLoginStatus eStatus; 
            Account acc = new Account();
            try
            {
                UserInfo UI;
                eStatus = acc.login(username, password, out sid, out UI);
                if (eStatus == Account.enLoginStatus.systenNotRegistered)
                {                    
                    Response.Redirect("../../Enterprise/Registration/RegisterSystem.aspx");
                }
                else if (eStatus == Account.enLoginStatus.loginSuccessfuly)
                {
                    MIVERIX.Web.MIVERIXSession.setSessionCookie(Response, sid.ToString());
                    string RedirectPage = "../../Main/Navigation/Navigation.aspx";
                    RID = string.Concat(Request.Form["txt_RID"], "");
                    if (RID != null && RID != string.Empty)
                    {
                        // For example, txt_RID 42 gives
                        // ../../Main/Navigation/Navigation.aspx?RID=42.
                        RedirectPage += "?RID=" + RID;
                    }
                    Response.Redirect(RedirectPage);
                }
                else if (eStatus == Account.enLoginStatus.loginFailed)
                {                    
                    lblErrorMessage.Text = "Login failed";
                }
                else
                {
                    // Any status other than the three checked above is reported as the
                    // concurrent-user limit.
                    lblErrorMessage.Text = "Your system exceeds the licensed number of cuncurrent users!";
                }
            }
            catch (System.Data.SqlClient.SqlException ex)
            {
                string strError = string.Empty;
                for (int i = 0; i < ex.Errors.Count; i++)
                {
                    // Each SQL error adds one line-number and message pair ending in <br>, so two
                    // errors give two lines in the label.
                    strError += string.Format("{0} - {1}<br>",ex.Errors[i].LineNumber,ex.Errors[i].Message);
                }
                lblErrorMessage.Text = strError;
            }
            catch (Exception ex)
            {
                lblErrorMessage.Text = ex.Message;

            }
        }

        public  string ApplicationName
        {
            get
            {
                return Misc.GetStringValueFromWebconfig("ApplicationName", "Intellisys");
            }
        }
        public string ReportId
        {
            get
            {
                // RID is taken from the query string, and a missing value is returned as an empty
                // string.
                string rid = string.Concat(Request.QueryString["RID"], "");
                if (rid != null && rid != string.Empty)
                {
                    return rid;
                }
                return "";
            }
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
