using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using MIVERIX.Operational.ScreenEntity;


namespace MIVERIX.Web.TemplatesServer
{
  /// <summary>
  /// Summary description for Asset_Browser.
  /// </summary>
  public partial class Asset_Browser : System.Web.UI.Page
  {
    protected MIVERIX.Web.WebControls.WC_XML WC_XML1;
    private string path;
    private string sEntityType;
    private int UID = 0;


    /*********************************************************
    * Functions
    **********************************************************/
    protected void Page_Load(object sender, System.EventArgs e)
    {
      
      sEntityType = Request.QueryString["ET"];
      UID = Misc.GetIntValueFromRequestQueryString(Request, "UID", 0);
      WC_XML1.OutputFromDom = false;
      
      path = MIVERIX.Operational.ScreenEntity.AssetBrowser.getResourcesPath(sEntityType, UID);
      string sRelativePath = "..\\..\\" + path;
      string sAbsolutePath = Server.MapPath(sRelativePath);

      WC_XML1.Text = MIVERIX.Operational.ScreenEntity.AssetBrowser.getFolderFiles(sAbsolutePath, sRelativePath);

    }
    private void getXMLData()
    {

    }
    public string EntityType
    {
      get
      {
        return sEntityType;
      }
    }
    public string EntityId
    {
      get
      {
        return UID.ToString();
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
