/*
 * Serves the XML-over-HTTP operations for the application's own signed-in users, and the Action
 * query parameter selects the operation. Every request first goes through ValidateUser. The
 * resulting session, user info and an OlapWebServer are kept in fields that both the dispatch and
 * HandleGGAction use. Results go into a text/xml response and failures are reported as XML by the
 * outer catch. The three export cases instead read their XML from a posted form field, send a
 * named download and report their own errors as HTML. ExecCriteria adds the user's OLAP security
 * filter when one is set.
 */
using System;
using System.Web;
using System.Xml;
using MIVERIX.Web.MIVERIXAnalysis;
using MIVERIX.Operational.Authorisation;
using MIVERIX.Web;
using MIVERIX.Web.TemplatesServer;
    
public partial class HTTP_Interfaces : System.Web.UI.Page
{
	/// <summary>
	/// Per-request state set at the top of Page_Load; HandleGGAction uses _MySession and OWS, so it
	/// depends on that setup having run.
	/// </summary>
	private MIVERIX.Web.MIVERIXSession _MySession;
	private MIVERIX.Operational.Authorisation.UserInfo userInfo;
    private OlapWebServer OWS;

	protected void Page_Load(object sender, EventArgs e)
	{
        try
        {
            // Runs before the Action is read, so no operation is dispatched until this call
            // returns; if it throws, _MySession stays null for the error report.
            _MySession = MIVERIXSession.ValidateUser(Response, Request);
            userInfo = MIVERIXSession.GetUserInfo(_MySession);
            bool bEnhancedSecurity = Misc.GetBoolValueFromWebconfig("EnhancedSecurity", "true");
            OWS = new OlapWebServer(_MySession.SessionKey, Request, userInfo, bEnhancedSecurity);

            // Matching below is case-sensitive; a missing Action is null and falls through every
            // case, leaving an empty XML response.
            string sAction = Request.QueryString["Action"];
            string sUID = Request.QueryString["UID"];
            string sMode = Request.QueryString["mode"];
            // Default for all answers; the export cases overwrite it after writing their output.
            Response.ContentType = "text/xml";

            switch (sAction)
            {
                case "GetNavigationData":
                    // Passes false, where the external interface page passes true.
                    Response.Write(OWS.GetNavigationData(false).InnerXml);
                    break;
                case "GetDashboardMetaData":
                    // The metadata calls each receive a ReportParams made from the request, the
                    // session and the CKEY query value.
                    Response.Write(MIVERIX.Web.DashboardMetaData.GetMetaData(new ReportParams(Request, _MySession, Request.QueryString["CKEY"])).InnerXml);
                    break;
                case "GetOlapMetaData":
                    Response.Write(MIVERIX.Web.OlapviewerMetaData.GetMetaData(new ReportParams(Request, _MySession, Request.QueryString["CKEY"])).InnerXml);
                    break;
                case "GetPresentationMetaData":
                    Response.Write(MIVERIX.Web.PresentationviewerMetaData.GetMetaData(new ReportParams(Request, _MySession, Request.QueryString["CKEY"])).InnerXml);
                    break;
                case "GGAction":
                    HandleGGAction();
                    break;
                case "ChacheData":
                    // With no Time parameter the posted XML lives in the application cache for 120
                    // seconds, two minutes, under a new GUID key; the expiry is absolute, so
                    // reading the entry does not extend it.
                    int iTime = Misc.GetIntValueFromRequestQueryString(Request, "Time", 120);
                    string sKey = System.Guid.NewGuid().ToString();
                    DateTime dNow = System.DateTime.Now;
                    dNow = dNow.AddSeconds(iTime);
                    XmlDocument xDocInsertCache = new XmlDocument();
                    // A null resolver keeps posted XML from fetching external DTDs or entities
                    // during Load.
                    xDocInsertCache.XmlResolver = null;
                    xDocInsertCache.Load(Request.InputStream);
                    Cache.Add(sKey, xDocInsertCache, null, dNow, System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, null);
                    // Created through the cached document but never attached to it, so the cached
                    // XML is unchanged; the reply is <Key Key="guid"/>.
                    XmlElement xKeyElement = xDocInsertCache.CreateElement("Key");
                    xKeyElement.SetAttribute("Key", sKey);
                    Response.Write(xKeyElement.OuterXml);
                    break;
                case "ExportOlapExcel":
                    try
                {
                    // Export input comes from the txtHiddenData form field rather than the raw
                    // body; a missing field gives null, LoadXml throws, and the inner catch
                    // answers with HTML.
                    string sOlapXMLString = Request.Form["txtHiddenData"];
                    XmlDocument xDoc0 = new XmlDocument();
                    xDoc0.XmlResolver = null;
                    xDoc0.LoadXml(sOlapXMLString);

                    string sNameEx0 = xDoc0.DocumentElement.GetAttribute("Name");
                    if (sNameEx0 == null || sNameEx0 == String.Empty) { sNameEx0 = "New Excel"; }
                    sNameEx0 = "New Excel";

                    OlapExport.ExportOlapExcel(xDoc0, Response.OutputStream, _MySession);
                    Response.ContentType = "application/vnd.ms-excel";
                    // An attachment disposition makes the browser save the reply; with sNameEx0
                    // set just above, the file is named New Excel.xls.
                    Response.AddHeader("Content-Disposition", "attachment; filename=\"" + sNameEx0 + ".xls\"");
                }
                    catch (Exception eOlapExport)
                {
                    Misc.ShowHTMLError(Response, eOlapExport, _MySession);
                }
                    break;


                case "ExportDatasetExcel":
                    try
                {
                    string sStringFromPOST = Request.Form["txtHiddenData"];
                    XmlDocument xDoc = new XmlDocument();
                    xDoc.XmlResolver = null;
                    xDoc.LoadXml(sStringFromPOST);

                    string sNameEx = xDoc.DocumentElement.GetAttribute("Name");
                    if (sNameEx == null || sNameEx == String.Empty) { sNameEx = "New Excel"; }
                    sNameEx = "New Excel";
                    string sExtensionEx = ".xls";
                    OWS.ExportDataset( xDoc, Response.OutputStream, out sExtensionEx );
                    Response.ContentType = "application/vnd.ms-excel";
                    // The extension comes from ExportDataset's out argument, so the download is
                    // New Excel plus whatever extension that call reports.
                    Response.AddHeader("Content-Disposition", "attachment; filename=\"" + sNameEx + sExtensionEx + "\"");
                }
                    catch (Exception eDS)
                {
                    Misc.ShowHTMLError(Response, eDS, _MySession);
                }
                    break;
                case "ExportGroupbySetExcel":
                    try
                {
                    string sStringFromPOST = Request.Form["txtHiddenData"];
                    XmlDocument xDoc1 = new XmlDocument();
                    xDoc1.XmlResolver = null;
                    xDoc1.LoadXml(sStringFromPOST);

                    string sNameEx1 = xDoc1.DocumentElement.GetAttribute("Name");
                    if (sNameEx1 == null || sNameEx1 == String.Empty) { sNameEx1 = "New Excel"; }
                    sNameEx1 = "New Excel";
                    string sExtensionEx1 = ".xls";
                    OWS.ExportGroupbySet( xDoc1, Response.OutputStream, out sExtensionEx1);
                    Response.ContentType = "application/vnd.ms-excel";
                    // Same naming as the dataset export, with the extension reported by
                    // ExportGroupbySet.
                    Response.AddHeader("Content-Disposition", "attachment; filename=\"" + sNameEx1 + sExtensionEx1 + "\"");
                }
                    catch (Exception eDS)
                {
                    Misc.ShowHTMLError(Response, eDS, _MySession);
                }
                    break;

                case "SaveReportStructure":
                    // Takes the raw request body and writes nothing back, so success returns an
                    // empty XML body.
                    OWS.SaveReportStructure(Request.InputStream);
                    break;

                case "SaveReport":
                    // The second argument is true only for mode=public; the last is true only when
                    // the user's type value is below LocationManager.
                    OWS.SaveReport(sUID, sMode == "public", Request.InputStream,(userInfo.UserType < (int)Account.enUserTypes.LocationManager));
                    break;

                case "GetReport":
                    // The same mode=public test as SaveReport decides the flag passed here.
                    XmlDocument xReport = OWS.GetReport(sUID, sMode == "public");
                    Response.Write(xReport.InnerXml);
                    break;

                case "GetPrivateReport":
                    Response.Write(OWS.GetPrivateReport(sUID).InnerXml);
                    break;

                case "SaveCellSet":
                    Response.Write(OWS.SaveCellset(Request.InputStream));
                    break;
                case "GetCubes":
                    Response.Write(OWS.GetCubes());
                    break;
                case "GetCubesDS":
                    Response.Write(OWS.GetCubesDS());
                    break;
                case "GetDSCubes":
                    Response.Write(OWS.GetDSCubes(sUID));
                    break;
                case "GetDSCubeDef":
                    Response.Write(OWS.GetDSCubeDef(Request.InputStream).InnerXml);
                    break;
                case "GetCubeDef":
                    Response.Write(OWS.GetCubeDef(Request.InputStream));
                    break;
                case "GetDimDef":
                    Response.Write(OWS.GetDimDef(Request.InputStream));
                    break;
                case "FindMember":
                    Response.Write(OWS.FindMember(Request.InputStream));
                    break;
                case "GetMemberChildren":
                    Response.Write(OWS.GetMemberChildren(Request.InputStream));
                    break;
                case "GetMemberParent":
                    Response.Write(OWS.GetMemberParent(Request.InputStream));
                    break;
                case "GetMemberProps":
                    Response.Write(OWS.GetMemberProps(Request.InputStream));
                    break;
                case "ExecCriteria":
                    {
                        // A non-empty UserOlapSecurity is appended as an extra Filter under
                        // Filters, which is created when absent, so a security string S adds
                        // <Filter Value="S"/>. A null or empty value passes the body through
                        // untouched.
                        if (userInfo.UserOlapSecurity != null && userInfo.UserOlapSecurity != String.Empty)
                        {
                            XmlDocument xCriteriaDoc = new XmlDocument();
                            xCriteriaDoc.XmlResolver = null;
                            xCriteriaDoc.Load(Request.InputStream);
                            XmlNode xFilters = xCriteriaDoc.DocumentElement.SelectSingleNode("Filters");
                            if( xFilters == null ) {
                                xFilters = xCriteriaDoc.DocumentElement.AppendChild( xCriteriaDoc.CreateElement("Filters"));
                            }
                            XmlElement xFilterEx = (XmlElement)xFilters.AppendChild(xCriteriaDoc.CreateElement("Filter"));
                            xFilterEx.SetAttribute("Value", userInfo.UserOlapSecurity);
                            string xresults = OWS.ExecCriteria(xCriteriaDoc);
                            Response.Write(xresults);

                        }
                        else
                        {
                            Response.Write(OWS.ExecCriteria(Request.InputStream));
                        }
                        break;
                    }
                case "ExecCriteriaRetScalar":
                    // The scalar is written inside a Cell element, so 42 becomes <Cell
                    // Value='42'/>.
                    Response.Write(String.Format("<Cell Value='{0}'/>", OWS.ExecCriteriaRetScalar(Request.InputStream)));
                    break;
                case "DrillThrough":
                    Response.Write(OWS.DrillThrough(Request.InputStream));
                    break;
                case "GetMatrixActions":
                    Response.Write(OWS.GetMatrixActions(Request.InputStream));
                    break;
                case "ExMatrixActions":
                    Response.Write(OWS.ExMatrixActions(Request.InputStream));
                    break;
                case "ExecMDX":
                    Response.Write(OWS.ExecMDX(Request.InputStream));
                    break;
                case "ExecMDXRetScalar":
                    Response.Write(String.Format("<Cell Value='{0}'/>", OWS.ExecMDXRetScalar(Request.InputStream)));
                    break;
                case "ExecSQL":
                    Response.Write(OWS.ExecSQL(Request.InputStream));
                    break;
                case "execSQLRetScalar":
                    Response.Write(OWS.execSQLRetScalar(Request.InputStream));
                    break;
                case "ConvertXMDXLToMDX":
                    Response.Write(OWS.ConvertXMDXLToMDX(Request.InputStream));
                    break;
                case "ClearCache":
                    // Nothing is written, so the reply is an empty text/xml body.
                    OWS.ClearCache();
                    break;
            }

        }
        catch (Exception ex)
        {
            // Any failure not caught by a case, including one from ValidateUser, is reported as
            // XML, possibly with a null session.
            Misc.ShowErrorAsXml(Response, ex, _MySession);
        }

      }

    /// <summary>
    /// Splits UID on '|' into action, entity file, entity id and page; Save|f|9| gives action Save,
    /// file f, id 9 and page 0. A missing UID, fewer than four parts or a non-numeric page throw,
    /// which Page_Load turns into an XML error.
    /// </summary>
    private void HandleGGAction()
    {
        char[] delimiterChars = { '|' };
        string sUID = Request.QueryString["UID"];
        string[] sUIDSplit = sUID.Split(delimiterChars);
        string sAction = sUIDSplit[0];
        string sEntityFile = sUIDSplit[1];
        string sEntityId = sUIDSplit[2];
        string sPage = sUIDSplit[3];
        
        int iPage = 0;
        if (sPage != null && sPage != String.Empty) {
            iPage = int.Parse(sPage);
        }
        
        // The entity file is resolved against the application's physical root path.
        ScreenEntity xActionScreen = new ScreenEntity(sEntityFile, sEntityId, _MySession, HttpRuntime.AppDomainAppPath );

        switch (sAction)
        {
            case "Page" :
                Response.Write(xActionScreen.getEntityPage( Request.InputStream ).InnerXml);
                break;
            case "Delete" :
                Response.Write(xActionScreen.deleteEntity( Request.InputStream, iPage ));
                break;
            case "Save" :
                Response.Write(xActionScreen.saveEntity(Request.InputStream));
                break;
            case "SaveReport" :
                // Expects the root's first child to be a holder whose own first child is the
                // presentation element, which OWS.GetPresentationForSave receives before anything
                // is read from the holder.
                XmlDocument xDoc = new XmlDocument();
                xDoc.XmlResolver = null;
                xDoc.Load(Request.InputStream);
                XmlNode xHolder = xDoc.DocumentElement.FirstChild;
                XmlElement xPresentationTag = (XmlElement)xHolder.FirstChild;
                OWS.GetPresentationForSave(xPresentationTag);
                // Order matters: the holder's markup is read before the element is removed and
                // then stored back as a single text node, so saveEntity gets it as escaped text
                // rather than child elements.
                string sInput = xHolder.InnerXml;
                xHolder.RemoveChild(xPresentationTag);
                xHolder.InnerText = sInput;

                string sResult = xActionScreen.saveEntity(xDoc);
                Response.Write(sResult);
                break;
            case "GetExtended" :
                // Only the page number parsed from UID is used; the body is ignored.
                Response.Write(xActionScreen.getEntityExtended(iPage).InnerXml);
                break;

        }
    }
}
