/*
 * Sends every visitor on to a configured login or logout page, carrying the whole incoming query
 * string along to it.
 */
using System;
using MIVERIX.Web;

namespace BRAVITEC.Web
{
	public partial class _Default : System.Web.UI.Page
	{
		protected void Page_Load(object sender, System.EventArgs e)
		{
            string sDefaultLoginURL = "Authorisation/Login/LoginEntry.aspx";
			string sLoginURL;
            string sCall = Request.QueryString["T"];
            switch( sCall ) {
                 // Only the exact value Logout picks the logout setting. A missing T (null) or any
                 // other value picks the login setting. Both settings fall back to the built-in
                 // login page.
                 case "Logout" :
                     sLoginURL = Misc.GetStringValueFromWebconfig("CustomLogoutURL", sDefaultLoginURL);
                     break;
                 default:
                     sLoginURL = Misc.GetStringValueFromWebconfig("CustomLoginURL", sDefaultLoginURL);
                     break;
            }
            // ToString on QueryString gives the URL-encoded query, so ?T=Logout&x=1 redirects to
            // the logout URL followed by ?T=Logout&x=1.
            string sParams = Request.QueryString.ToString();
            if (sParams != null && sParams != string.Empty)
            {
                sLoginURL = sLoginURL + "?" + sParams;
            }
            Response.Redirect( sLoginURL );
            



		}

		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e)
		{
			this.Load += new System.EventHandler(this.Page_Load);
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
