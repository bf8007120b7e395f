/*
 * Serves a license registration page. On load it fetches the current registration key, which is
 * shown through LicenseFrom and a support mailto link. On save it reads an uploaded XML license
 * file, takes the text of its first KEY element and passes it to Account.SaveRegistrationKey. An
 * accepted key replaces the response with a script that alerts and reloads the top window at the
 * site root. Any failure ends as a message in lblErrorMessage.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using System.Web.Security;
using System.Web.Profile;
using System.Xml;
using MIVERIX.Operational.Authorisation;

public class Enterprise_Registration_RegisterSystem : System.Web.UI.Page, IRequiresSessionState
{
	protected Label lblErrorMessage;
	protected HtmlInputFile txtFile;
	protected HtmlInputButton btnSave;
	protected HtmlForm Form1;

	protected ASP.global_asax ApplicationInstance
	{
		get
		{
			return (ASP.global_asax)this.Context.ApplicationInstance;
		}
	}


	protected DefaultProfile Profile
	{
		get
		{
			return (DefaultProfile)this.Context.Profile;
		}
	}

	private string regKey;
  
	protected void Page_Load(object sender, System.EventArgs e)
	{
			try
			{
				// If this throws, regKey stays null, so LicenseFrom returns null and the mailto
				// body shows only the dashes.
				regKey = Account.GetRegistrationKey();
				
			}
			catch
			{}
	}
    
	public String LicenseFrom
	{
		get
		{
			return regKey;
		}
	}

	public String SendMailParam
	{
		get
		{
			// %0A is a URL-encoded line break, so the key sits on its own line in the mail body.
			return string.Format("mailto:support@vendor.example?subject=Cyrefen Registration&body=Registration Key:%0A%0a---{0}---", regKey);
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

	public void btnSave_Click(Object Source, EventArgs evArgs)
	{
		try
		{
			if (txtFile.PostedFile.FileName != String.Empty)
			{
				XmlDocument XDoc = new XmlDocument();
				// With no resolver, loading fetches no external DTDs or entities named in the
				// upload.
				XDoc.XmlResolver = null;
				try
				{
					XDoc.Load(txtFile.PostedFile.InputStream);
					// A file without a KEY element makes SelectSingleNode return null, which
					// throws here and reaches the inner catch.
					String Key = XDoc.SelectSingleNode(".//KEY").InnerText;
					//verify license
					bool valid = MIVERIX.Operational.Authorisation.Account.SaveRegistrationKey(Key);
					if (valid)
					{
						//restart application
						Response.Clear();
			      // Response.Clear first discards buffered output, so the browser receives this
			      // script page.
			      Response.Write("<html><head><script language=\"javascript\">alert(\"Application activated successfully!The system will now restart...\");top.location.replace('../../Default.aspx');</script></head><body></body></html>");
						@lblErrorMessage.Text = "Saved Successfully!";
					}
					else
					{throw new Exception("");}
				}
				catch
				{
					// Load errors, a missing KEY and a rejected key all end up as this one
					// message.
					throw new Exception("Invalid license file!");
				}
			}
			else
			{
				throw new Exception("Missing license file!");
			}
		}
		catch (Exception e)
		{
			lblErrorMessage.Text = e.Message;
		}
	}
}
