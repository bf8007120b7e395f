/*
 * Serves a dashboard page. Page_Load checks page access, validates the session user and loads the
 * dashboard metadata XML for the CKEY query value. The markup then reads that document through
 * GetData and the string properties, so Page_Load must run before any of them. If loading throws,
 * the exception is written out as an HTML error.
 */
using System;
using MIVERIX.Operational.Authorisation;
using System.Xml;

public partial class MIVERIXAnalysis_Dashboard_Dashboard : System.Web.UI.Page
{

	protected void Page_Load(object sender, System.EventArgs e)
	{
		try
		{
			MIVERIX.Web.Misc.CheckPageAccess(Response);

			_MySession = MIVERIX.Web.MIVERIXSession.ValidateUser(Response,Request);	
			userInfo=MIVERIX.Web.MIVERIXSession.GetUserInfo(_MySession);
            DocMetadata = MIVERIX.Web.DashboardMetaData.GetMetaData(new MIVERIX.Web.ReportParams(Request, _MySession,Request.QueryString["CKEY"]));
		}
		catch(Exception ex)
		{
			MIVERIX.Web.Misc.ShowHTMLError(Response,ex,_MySession);
		}
	}
    MIVERIX.Web.MIVERIXSession _MySession;
    UserInfo userInfo;
    XmlDocument DocMetadata;
		
	
    public void GetData()
    {
        Response.Write(DocMetadata.InnerXml);
	}
    public string STitle { get { return DocMetadata.DocumentElement.GetAttribute("Title"); } }
    public string ScriptBehind { get { 
        // Finds the Params element of the first child under Data, below whatever the root element
        // is.
        XmlElement paramsElement =(XmlElement)DocMetadata.SelectSingleNode("/*/Data/*/Params");
        string scriptBehind="";
        if(paramsElement!=null) 
            scriptBehind=paramsElement.GetAttribute("ScriptBehind");
            // This check runs whether or not Params was found. With no Params element,
            // scriptBehind stays "" and the result is "".
            if (scriptBehind==null || scriptBehind == string.Empty)
                return "";
            else
            {
                return string.Format("<script language=javascript src={0}></script>", scriptBehind);
            }
        } }
    /// <summary>
    /// The admin viewer script is added only when the root's IA attribute is exactly "1".
    /// </summary>
    public string AdminScriptBehind { get { return DocMetadata.DocumentElement.GetAttribute("IA")=="1"?"<script src=\"Assets/DashboardViewerAdmin.js\"></script>":""; } }
    
    public string UITheme { get { return DocMetadata.DocumentElement.GetAttribute("UIT"); } }
    public string UIDir { get { return DocMetadata.DocumentElement.GetAttribute("UIDir"); } }
    public string UserType { get { return DocMetadata.DocumentElement.GetAttribute("UT"); } }
    public string ReportId { get { return DocMetadata.DocumentElement.GetAttribute("RID"); } }
    public string ReportMode { get { return DocMetadata.DocumentElement.GetAttribute("RMD"); } }
    /// <summary>
    /// Any user type numerically below LocationManager counts as admin.
    /// </summary>
    public string IsAdmin { get { return  userInfo.UserType < (int)Account.enUserTypes.LocationManager?"true":"false"; } }
    public string DisplayMethod { get { return DocMetadata.DocumentElement.GetAttribute("DM"); } }
}
