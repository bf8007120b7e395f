/*
 * Handles an upload form whose hidden fields name an entity type and id. btnSave_Click turns them
 * into a resources folder, maps that folder to disk, creates it when absent and saves the posted
 * file there under its own name. The hidden txtSaved field reports the result to the page: "1" on
 * success, "2" on any error, and unchanged when no file was chosen. Extensions the server would
 * run or serve as its own are refused before anything is written.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.IO;
using MIVERIX.Operational.ScreenEntity;


namespace MIVERIX.Web.TemplatesServer.Assets
{
  /// <summary>
  /// Summary description for Asset_Upload.
  /// </summary>
  public partial class Asset_Upload : System.Web.UI.Page
  {
    protected System.Web.UI.HtmlControls.HtmlInputHidden txtSaved;
    protected System.Web.UI.HtmlControls.HtmlInputHidden txtEntityType;
    protected System.Web.UI.HtmlControls.HtmlInputHidden txtEntityId;
    protected System.Web.UI.HtmlControls.HtmlInputFile txtFile;
    protected System.Web.UI.HtmlControls.HtmlInputButton btnSave;
    protected System.Web.UI.HtmlControls.HtmlForm Form1;
    protected System.Web.UI.HtmlControls.HtmlGenericControl txtOutput;

    // Files the server would run or read as its own (pages, handlers, services, configuration) are not stored under the web root.
    private static readonly string[] serverExtensions = { ".aspx", ".asmx", ".ashx", ".asax", ".ascx", ".axd", ".master", ".rem", ".soap", ".svc", ".xamlx", ".xoml", ".config", ".asp", ".asa", ".cer", ".cdx", ".shtml", ".shtm", ".stm", ".cshtml", ".vbhtml" };



    /*********************************************************
    * Functions
    **********************************************************/
    protected void Page_Load(object sender, System.EventArgs e)
    {
      
    }
    public void btnSave_Click(object Source, EventArgs evArgs)
    {
      try
      {
        if (txtFile.PostedFile.FileName != string.Empty)
        {
          string path, fileName;
          string entityType = txtEntityType.Value;
          // An empty or non-numeric id throws FormatException here, which the catch below turns
          // into an error message with txtSaved set to "2".
          int entityId = int.Parse(txtEntityId.Value);


          string resourcesPath;
          
          resourcesPath = MIVERIX.Operational.ScreenEntity.AssetBrowser.getResourcesPath(entityType, entityId);

          path = Server.MapPath("..\\..\\" + resourcesPath);


          // GetFileName drops any client-side directory part and keeps only the last segment of
          // the posted name.
          fileName = System.IO.Path.GetFileName(txtFile.PostedFile.FileName);
          // Trailing dots and spaces are trimmed before the extension is read and lower-cased. For
          // example, "Page.ASPX. " gives ".aspx" and is refused, while "photo.PNG" gives ".png"
          // and passes.
          if (Array.IndexOf(serverExtensions, System.IO.Path.GetExtension(fileName.TrimEnd('.', ' ')).ToLowerInvariant()) >= 0)
            throw new ArgumentException("This type of file cannot be uploaded");
          bool exists = System.IO.Directory.Exists(path);

          if (!exists)
          {
            System.IO.Directory.CreateDirectory(path);
          }
          txtFile.PostedFile.SaveAs(path + fileName);
          txtSaved.Value = "1";
          txtOutput.InnerHtml = "File <b>" + path + fileName + "</b> uploaded successfully";
            


        }
      }
      catch (Exception e)
      {
        txtOutput.InnerHtml = "Error saving <br>" + e.Message;
        txtSaved.Value = "2";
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
