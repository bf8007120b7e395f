/*
 * ASP.NET page code-behind that, on load, checks page access, validates the user session and loads
 * an XML metadata document for the report key passed in the CKEY query string. The page markup
 * then reads that document through GetData and the read-only properties, which pull attributes
 * from its root element or nested nodes to emit the title, script tags, report mode, theme and
 * loading text. Every property depends on DocMetadata having been set in Page_Load.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;

using MIVERIX.Web;
public partial class MIVERIXAnalysis_Presentation_Presentation : System.Web.UI.Page
{

    #region Variables
    private MIVERIXSession _MySession;
    private XmlDocument DocMetadata;
    #endregion

    #region Métodos
    
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            Misc.CheckPageAccess(Response);

            _MySession = MIVERIXSession.ValidateUser(Response, Request);
            //inicializar el xml que almacena todas las configuraciones
            DocMetadata = PresentationviewerMetaData.GetMetaData(new ReportParams(Request, _MySession, Request.QueryString["CKEY"]));
        }
        catch (Exception ex)
        {
            // The error is written to the response; _MySession may still be null here if
            // ValidateUser threw.
            Misc.ShowHTMLError(Response, ex, _MySession);
        }
    }

    public void GetData()
    {
        // Emits the whole metadata document as raw XML into the page output.
        Response.Write(DocMetadata.InnerXml);
    }
    #endregion

    #region Metodos que se ejecutan en las vistas
    public string STitle
    {
        get { return DocMetadata.DocumentElement.GetAttribute("Title"); }
    }

    public string ScriptBehind
    {
        get
        {
            // Takes the first Params element under any child of Data under the root; if none
            // exists, path stays empty and no tag is emitted.
            XmlElement ModeParams = (XmlElement)DocMetadata.SelectSingleNode("/*/Data/*/Params");
            string path="";
            if (ModeParams != null)
            {
                path = ModeParams.GetAttribute("ScriptBehind");
            }

            // GetAttribute returns an empty string for a missing attribute, so only a real value
            // produces a tag, e.g. "a.js" gives <script language=javascript src=a.js></script>.
            if (path != null && path != string.Empty)
            {
                return string.Format("<script language=javascript src={0}></script>",path);
            }
            return "";
        }
    }
    public string AdminScriptBehind
    {
        get
        {
            // The admin script is added only when the root attribute IA is exactly "1".
            if (DocMetadata.DocumentElement.GetAttribute("IA") == "1")
            {
                return "<script src=\"Assets/olapViewerAdmin.js\"></script>";
            }
            return "";
        }
    }
    public string UserType
    {
        get { return DocMetadata.DocumentElement.GetAttribute("UT"); }
    }
    public string ReportId
    {
        get { return DocMetadata.DocumentElement.GetAttribute("RID"); }
    }
    public string ReportMode
    {
        get { return DocMetadata.DocumentElement.GetAttribute("RMD"); }
    }
    public string UITheme
    {
        get { return DocMetadata.DocumentElement.GetAttribute("UIT"); }
    }
    public string UIDir
    {
        get { return DocMetadata.DocumentElement.GetAttribute("UIDir"); }
    }
    public string MSGLoading
    {
        // Value is read directly, so the Fixed/Language node with a LoadingData attribute must
        // exist under the root.
        get { return DocMetadata.DocumentElement.SelectSingleNode("Fixed/Language/@LoadingData").Value; }//Cargando... .
    }
    
    #endregion
    
}
