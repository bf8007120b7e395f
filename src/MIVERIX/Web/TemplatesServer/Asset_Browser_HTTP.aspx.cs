using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;


using Miverix.Misc;
using Miverix.OD;
using MIVERIX.Operational.ScreenEntity;
using MIVERIX.Operational.ODT;
namespace MIVERIX.Web.TemplatesServer
{
  /// <summary>
  /// Summary description for Asset_Browser_HTTP.
  /// </summary>
  public partial class Asset_Browser_HTTP : System.Web.UI.Page
  {
    MIVERIXSession _MySession;
    /*********************************************************
    * Functions
    **********************************************************/
    protected void Page_Load(object sender, System.EventArgs e)
    {
      _MySession = MIVERIXSession.ValidateUser(Response, Request);
      try
      {
        string sEntityType;
        int UID;

        sEntityType = Request.QueryString["ET"];
        UID = Misc.GetIntValueFromRequestQueryString(Request, "UID", 0);

        string path = MIVERIX.Operational.ScreenEntity.AssetBrowser.getResourcesPath(sEntityType, UID);
        string sRelativePath = "..\\..\\" + path;
        string sAbsolutePath = Server.MapPath(sRelativePath);

        Response.ContentType = "text/xml";
        Response.AddHeader("Content-Type", "text/xml");
        Response.Write(MIVERIX.Operational.ScreenEntity.AssetBrowser.getFolderFiles(sAbsolutePath, sRelativePath));
      }
      catch (System.Exception exp)
      {
        Misc.ShowErrorAsXml(Response, exp, _MySession);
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
