/*
 * Loads report metadata as an XML document when the page loads, then exposes its root attributes
 * and selected nodes as strings and script tags. Page_Load must succeed first: every other member
 * reads DocMetadata, which stays null if loading failed. Access check, user validation and
 * metadata fetch run in that order, and any exception is rendered as an HTML error.
 */
using System;
using System.Xml;

using MIVERIX.Web;
using static MIVERIX.Web.Misc;
using System.Web.UI;
using System.Web.SessionState;
using System.Web.Profile;
using ASP;

public class MIVERIXAnalysis_Olap_Olap : Page, IRequiresSessionState
{
    MIVERIXSession _MySession;
    /// <summary>
    /// Stays null until GetMetaData returns.
    /// </summary>
    XmlDocument DocMetadata;

    protected DefaultProfile Profile
    {
        get { return (DefaultProfile)Context.Profile; }
    }

    protected global_asax ApplicationInstance
    {
        get { return (global_asax)Context.ApplicationInstance; }
    }

    protected void Page_Load(Object sender, EventArgs e)
    {

        try {
            Misc.CheckPageAccess(Response);

		    // If this throws, _MySession is still null when it is passed to the error handler
		    // below.
		    _MySession = MIVERIXSession.ValidateUser(Response, Request);

            // The CKEY query-string value goes into the report parameters; a missing key passes
            // null.
            DocMetadata = OlapviewerMetaData.GetMetaData(new ReportParams(Request, _MySession, Request.QueryString["CKEY"]));

        } catch (System.Exception Ex) {
            Misc.ShowHTMLError(Response, Ex, _MySession);

        }
    }

    public void GetData()
    {
        // Writes the whole metadata XML, unescaped, into the response.
        Response.Write(DocMetadata.InnerXml);
    }

    public string STitle
    {
        get
        {
            return DocMetadata.DocumentElement.GetAttribute("Title");
        }
    }

    public string ScriptBehind
    {
        get 
        {
            // Matches a Params element two levels under a Data child of the root, whatever the
            // root and middle element are named.
            XmlElement ParamNode = (XmlElement)DocMetadata.SelectSingleNode("/*/Data/*/Params");
            string ScriptBehind = "";
            if (ParamNode != null)
            {
                ScriptBehind = ParamNode.GetAttribute("ScriptBehind");
            }

            // An absent node or an attribute GetAttribute returns as empty both give an empty
            // string instead of a script tag.
            if ((ScriptBehind != null) && ScriptBehind != string.Empty)
            {
                return string.Format("<script language=javascript src={0}></script>", ScriptBehind);
            }
            else
            {
                return "";
            }
        }
    }
    public string AdminScriptBehind
    {
        get
        {
            // Only the exact value "1" adds the admin script.
            if (DocMetadata.DocumentElement.GetAttribute("IA") == "1")
            {
                return "<script src=\"Assets/olapViewerAdmin.js\"></script>";
            }
            else
            {
                return "";
            }
        }
    }
    public string UserType
    {
        get
        {
            return DocMetadata.DocumentElement.GetAttribute("UT");
        }
    }

    public string ReportId
    {
        get
        {
            return DocMetadata.DocumentElement.GetAttribute("RID");
        }
    }
    public string ReportMode
    {
        get
        {
            return DocMetadata.DocumentElement.GetAttribute("RMD");
        }
    }
    public string UITheme
    {
        get
        {
            return DocMetadata.DocumentElement.GetAttribute("UIT");
        }
    }
    public string UIDir
    {
        get
        {
            return DocMetadata.DocumentElement.GetAttribute("UIDir");
        }
    }

    public string MSGLoading
    {
        get
        {
            // Throws if the LoadingData attribute is missing, because SelectSingleNode then yields
            // null.
            return DocMetadata.DocumentElement.SelectSingleNode("Fixed/Language/@LoadingData").Value;
        }
    }


}
