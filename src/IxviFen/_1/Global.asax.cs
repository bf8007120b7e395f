using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using MIVERIX.Web;
using MIVERIX.Operational.Data;
using MIVERIX.Operational.Authorisation;

namespace IxviFen._1
{
	public class Global : System.Web.HttpApplication
	{
		private System.ComponentModel.IContainer components = null;

		public Global()
		{
			InitializeComponent();
		}	
		
		protected void Application_Start(Object sender, EventArgs e)
		{
		}
 
		protected void Session_Start(Object sender, EventArgs e)
		{
            try
            {
                // The Windows user logs in to the account linked to its Windows name, with that account's password.
                string username = null;
                string password = null;
                string winAuth = System.Configuration.ConfigurationSettings.AppSettings["WindowsAuthentication"];
                if (winAuth == null || !Convert.ToBoolean(winAuth) || !Account.integratedWindowsLogin(ref username, ref password))
                    return;
                Account user = new Account();
                Guid sessionID;
                MIVERIX.Operational.Authorisation.UserInfo userInfo;
                Account.enLoginStatus loginStatus = user.login(username, password, out sessionID, out userInfo);

                if (loginStatus == Account.enLoginStatus.loginSuccessfuly)
                {
                    // If the login is successfull create the session cookie                  
                    MIVERIX.Web.MIVERIXSession.setSessionCookie(Response, sessionID.ToString());
                }
            }
            catch (Exception)
            {
            }
		}

		protected void Application_BeginRequest(Object sender, EventArgs e)
		{
		}

		protected void Application_EndRequest(Object sender, EventArgs e)
		{
		}

		protected void Application_AuthenticateRequest(Object sender, EventArgs e)
		{
		}

		protected void Application_Error(Object sender, EventArgs e)
		{
		}

		protected void Session_End(Object sender, EventArgs e)
		{
		}

		protected void Application_End(Object sender, EventArgs e)
		{
		}
			
		#region Web Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			components = new System.ComponentModel.Container();
		}
		#endregion
	}
}
