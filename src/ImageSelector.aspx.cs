/*
 * Writes a folder's file list as XML straight into the response: a Root element holding one File
 * element per file. Page_Load does nothing, so this output appears only where getTransformDom is
 * called.
 */
using System;
using System.IO;
using System.Xml;


public partial class TemplatesServer_Assets_ImageSelector : System.Web.UI.Page
{
  
  protected void Page_Load(object sender, System.EventArgs e)
  {
    
  }
  public void getTransformDom()
  {
    string sFolderURL = "..\\..\\Assets\\UtilImages\\";
    string FileRoot = Server.MapPath(sFolderURL);
    // There is no existence check here, so a missing folder makes GetFiles throw
    // DirectoryNotFoundException.
    string[] arrFiles = System.IO.Directory.GetFiles(FileRoot);
    StringWriter output = null;
    XmlTextWriter xw = null;
    
    

    try
    {
      output = new StringWriter();
      xw = new XmlTextWriter(output);
      xw.WriteStartElement("Root");
      string sPath;
      foreach (string item in arrFiles)
      {
        xw.WriteStartElement("File");

        sPath = System.IO.Path.GetFileName(item);
        // URL keeps the backslash form of the folder path, for example
        // ..\..\Assets\UtilImages\x.gif, while FN is just x.gif.
        xw.WriteAttributeString("URL", sFolderURL + sPath);
        xw.WriteAttributeString("FN", sPath);

        xw.WriteEndElement();
      }

      xw.WriteEndElement();
      Response.Write(output.ToString());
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
