/*
 * Returns the file list of one image folder as XML. Page_Load sets the text/xml content type and
 * writes whatever getImageUtilXML builds. The builder maps a URL relative to this page onto disk,
 * then emits an ImagesUtil root holding one Image element per file, with no XML declaration.
 */
using System;
using System.Drawing;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.IO;
using System.Xml;
using MIVERIX.Web.WebControls;


public partial class TemplatesServer_Assets_Asset_Images_Http : System.Web.UI.Page
{
  
  protected void Page_Load(object sender, System.EventArgs e)
  {
    Response.ContentType = "text/xml";
    Response.Write(getImageUtilXML());
  }
  private string getImageUtilXML()
  {
    string sFolderURL = "../../Assets/UI/ImagesUtils/";
    string FileRoot = Server.MapPath(sFolderURL);
    bool exists = System.IO.Directory.Exists(FileRoot);
    if (!exists)
    {
      // A missing folder yields an empty body rather than an empty ImagesUtil element.
      return string.Empty;
    }
    string[] arrFiles = System.IO.Directory.GetFiles(FileRoot);
    
    StringWriter output = null;
    XmlTextWriter xw = null;
    try
    {
      output = new StringWriter();
      xw = new XmlTextWriter(output);
      xw.WriteStartElement("ImagesUtil");

      foreach (string item in arrFiles)
      {
        xw.WriteStartElement("Image");

        string name = System.IO.Path.GetFileName(item);
        // Value is the folder URL plus the name, for example "../../Assets/UI/ImagesUtils/a.png",
        // while Text is just "a.png".
        xw.WriteAttributeString("Value", sFolderURL + name); 
        xw.WriteAttributeString("Text", name);

        xw.WriteEndElement();
      }

      xw.WriteEndElement();
      return output.ToString();
    }
    catch (Exception e)
    {
      throw e;
    }
    finally 
    {
      if (xw != null)
        xw.Close();
      if (output != null)
        output.Close();
    }
  }


}
