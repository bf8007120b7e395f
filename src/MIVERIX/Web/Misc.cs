using System;
using System.Configuration;
using System.Threading;
using System.Web;
using System.Xml;

namespace MIVERIX.Web
{
    /// <summary>
    /// Helpers the pages share: web.config and query-string readers, the page access check and
    /// the error output of the pages' catch blocks.
    /// </summary>
    public class Misc
    {
        /// <summary>
        /// The appSettings value of key, or defaultValue when the key is missing.
        /// </summary>
        public static string GetStringValueFromWebconfig(string key, string defaultValue)
        {
            string value = ConfigurationSettings.AppSettings[key];
            return value == null ? defaultValue : value;
        }

        /// <summary>
        /// The appSettings value of key as a bool ("true"/"false"); a missing or unparsable value
        /// gives defaultValue (itself "true" or "false").
        /// </summary>
        public static bool GetBoolValueFromWebconfig(string key, string defaultValue)
        {
            bool value;
            if (bool.TryParse(ConfigurationSettings.AppSettings[key], out value))
                return value;
            return Convert.ToBoolean(defaultValue);
        }

        /// <summary>
        /// The query-string value of key as an int; a missing or unparsable value gives
        /// defaultValue.
        /// </summary>
        public static int GetIntValueFromRequestQueryString(HttpRequest request, string key, int defaultValue)
        {
            int value;
            if (int.TryParse(request.QueryString[key], out value))
                return value;
            return defaultValue;
        }

        /// <summary>
        /// Runs first on every page a user opens directly (login, navigation and the viewers),
        /// before any login: the page may not be kept in or served from the browser's cache, so
        /// after the session ends it cannot be shown again without the server's session check.
        /// It never refuses a request.
        /// </summary>
        public static void CheckPageAccess(HttpResponse response)
        {
            response.Cache.SetCacheability(HttpCacheability.NoCache);
            response.Cache.SetNoStore();
            response.Expires = -1;
        }

        /// <summary>
        /// Replaces the page with an HTML page that shows the error, and ends the response. The
        /// ThreadAbortException of Response.End (a login failure or a redirect) is not an error
        /// and writes nothing. session is null when the error came before or from the login; a
        /// session without a key (no session cookie) gets the login-fail page instead.
        /// </summary>
        public static void ShowHTMLError(HttpResponse response, Exception ex, MIVERIXSession session)
        {
            if (ex is ThreadAbortException)
                return;
            if (session != null && session.SessionKey == Guid.Empty)
                MIVERIXSession.doLoginFail(HttpContext.Current.Request, response);
            response.Clear();
            response.ContentType = "text/html";
            response.Write("<html><head><title>Error</title></head><body><h3>Error</h3><p>"
                + HttpUtility.HtmlEncode(ex.Message) + "</p><p>" + HttpUtility.HtmlEncode(ex.Source) + "</p></body></html>");
            response.End();
        }

        /// <summary>
        /// Replaces the response with the error as XML (the Error element of getErrorDom), and
        /// ends it; the ThreadAbortException of Response.End writes nothing.
        /// </summary>
        public static void ShowErrorAsXml(HttpResponse response, Exception ex, MIVERIXSession session)
        {
            if (ex is ThreadAbortException)
                return;
            response.Clear();
            response.ContentType = "text/xml";
            response.Write(getErrorDom("-9999", ex.Source, ex.Message).OuterXml);
            response.End();
        }

        /// <summary>
        /// &lt;Error Number Source Description SQL=""/&gt;, built by the dashboard's getErrorDom.
        /// </summary>
        public static XmlDocument getErrorDom(string number, string source, string description)
        {
            return MIVERIX.SYVELIN.Analysis.Dashboard.getErrorDom(number, source, description, string.Empty);
        }

        /// <summary>
        /// The viewer page of a report, from the navigation page's folder: report type 1 is an
        /// OLAP report, 2 a dashboard, 3 a presentation (0 is none: the navigation asks only for
        /// a type above 0); any other type gives an empty string. The mode is "private" when isPrivate, else
        /// "public".
        /// </summary>
        public static string GetReportURLFromId(int reportId, int reportType, bool isPrivate)
        {
            string page;
            switch (reportType)
            {
                case 1:
                    page = "../../MIVERIXAnalysis/Olap/Default.aspx";
                    break;
                case 2:
                    page = "../../MIVERIXAnalysis/Dashboard/Dashboard.aspx";
                    break;
                case 3:
                    page = "../../MIVERIXAnalysis/Presentation/Presentation.aspx";
                    break;
                default:
                    return string.Empty;
            }
            return string.Format("{0}?UID={1}&mode={2}", page, reportId, isPrivate ? "private" : "public");
        }

        public static string[] SplitByString(string value, string separator)
        {
            return value.Split(new string[] { separator }, StringSplitOptions.None);
        }

        public static void LocalizeLegend(XmlDocument legend, string sLang, Guid sessionKey)
        {
            MIVERIXDictionary.LocalizeLegend(legend, sLang, sessionKey);
        }
    }
}
