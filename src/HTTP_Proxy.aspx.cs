/*
 * Relays a request to the server configured as BaseURL in appSettings, signing in there on the
 * caller's behalf. A session id from a cached login is attached together with the Action, UID and
 * CKEY query values, and the call is posted as text/xml. The three export actions forward the
 * txtHiddenData form field and return the answer as a ReportPrint.xls download. Every other action
 * forwards the raw request body and copies back the upstream text and content type.
 */
using System;
using System.IO;
using System.Net;
using System.Configuration;
using System.Xml;

public partial class HTTP_Proxy : System.Web.UI.Page
{
    protected void Page_Load(object sender, EventArgs e)
    {
        WebRequest xRequest = null;
        WebResponse xResponse = null;
        string sBaseURL = ConfigurationManager.AppSettings["BaseURL"];
        string sAction = Request.QueryString["Action"];
        // Values are URL-encoded, and UID and CKEY are appended only when non-empty;
        // Action=GetCubes with UID "a b" gives BaseURL?Action=GetCubes&SID=...&UID=a+b.
        string sURL = sBaseURL + "?Action=" + System.Web.HttpUtility.UrlEncode(sAction);
        try {
            string sSID = handleCyrefenLogin(sBaseURL);
            if (sSID != null && sSID != String.Empty) {
                sURL += "&SID=" + sSID;
            }
        }
        catch (Exception eCyrefen) {
            // without the proxy's session no call can be forwarded: the login's error is the answer
            MIVERIX.Web.Misc.ShowErrorAsXml(Response, eCyrefen, null);
            return;
        }
        string sUID = Request.QueryString["UID"];
        if (sUID != null && sUID != String.Empty) {
            sURL += "&UID=" + System.Web.HttpUtility.UrlEncode(sUID);
        }
        string sCKEY = Request.QueryString["CKEY"];
        if (sCKEY != null && sCKEY != String.Empty) {
            sURL += "&CKEY=" + System.Web.HttpUtility.UrlEncode(sCKEY);
        }
        xRequest = System.Net.WebRequest.Create( sURL );
        xRequest.ContentType = "text/xml";
        xRequest.Method = "post";
        switch (sAction) {
            case "ExportOlapExcel" :
            case "ExportDatasetExcel" :
            case "ExportGroupbySetExcel" :
                // WriteLine adds a line break after the form field's XML; the upstream reply is
                // read whole as text and returned with its own content type under a fixed file
                // name.
                StreamWriter xWriterEx = new StreamWriter(xRequest.GetRequestStream());
                xWriterEx.WriteLine(Request.Form["txtHiddenData"]);
                xWriterEx.Close();
                xResponse = xRequest.GetResponse();
                Stream xResponseStreamEx = xResponse.GetResponseStream();
                StreamReader xReaderEx = new StreamReader(xResponseStreamEx);
                string sExcelData = xReaderEx.ReadToEnd();
                xReaderEx.Close();
                Response.AddHeader("Content-Disposition", "attachment; filename=\"" + "ReportPrint.xls" + "\"");
                Response.ContentType = xResponse.ContentType;		
                Response.Write(sExcelData);
                return;
        }

        // Write Client Request to Request Stream 
        StreamWriter xWriter = new StreamWriter(xRequest.GetRequestStream());
        // The caller's entire body is read into memory and forwarded with a trailing line break.
        StreamReader xInputReader = new StreamReader(Request.InputStream);
        string sInputData = xInputReader.ReadToEnd();
        xWriter.WriteLine(sInputData);
        xInputReader.Close();
        xWriter.Close();
        // Get the response from the URL 
        xResponse = xRequest.GetResponse();
        Stream xResponseStream = xResponse.GetResponseStream();
       
        StreamReader xReader = new StreamReader(xResponseStream);
        string sData = xReader.ReadToEnd();
        xReader.Close();

        // The caller gets the upstream content type, so XML answers keep their type.
        Response.ContentType = xResponse.ContentType;
        
        Response.Write(sData);
    }

    /// <summary>
    /// Returns the SID cached under CyrefenLoginSid. When none is cached, it signs in through
    /// Action=Login on BaseURL with a fixed account and takes the SID attribute of the reply's root
    /// element. That SID is cached with an absolute one-day expiry. A reply without SID gives an
    /// empty string from GetAttribute, so the root's Description becomes the exception message that
    /// Page_Load reports as XML.
    /// </summary>
    private string  handleCyrefenLogin(string sBaseURL)
    {

        string sSID = (string) Cache.Get("CyrefenLoginSid");
        if (sSID == null || sSID == String.Empty ) {
            string sUser = "admin";
            string sPass = "<password>";

            string sURL = sBaseURL + "?Action=Login&U=" + sUser + "&P=" + sPass;
            WebRequest xRequest = null;
            WebResponse xResponse = null;
            xRequest = System.Net.WebRequest.Create( sURL );
            xRequest.ContentType = "text/xml";
            xRequest.Method = "post";
            xResponse = xRequest.GetResponse();

            XmlDocument doc = new XmlDocument();
            doc.Load( xResponse.GetResponseStream() );
            sSID = doc.DocumentElement.GetAttribute("SID");
            if (sSID == String.Empty)
                throw new Exception(doc.DocumentElement.GetAttribute("Description"));

            DateTime dNow = System.DateTime.Now;
            Cache.Add ("CyrefenLoginSid", sSID, null, dNow.AddDays(1), System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, null);
        }

        return sSID;
    }

    private void handleCyrefenLogout(string sBaseURL)
    {
        //not working 
        try
        {
            string sSID = (string) Cache.Get("CyrefenLoginSid");
            if (sSID == null || sSID == String.Empty ) {
                string sURL = sBaseURL + "?Action=Logout&SID=" + sSID;
                WebRequest xRequest = null;
                xRequest = System.Net.WebRequest.Create( sURL );
            }
        }
        catch (Exception)
        {
        }
    }
}
