/*
 * Collects the settings for one report request. These include the session user's info; the report
 * id, mode, data source and cube from the query string; display options that fall back to the
 * user's own settings; and the EnhancedSecurity web config flag. A constructor may also attach a
 * parameters document, either taken once from the runtime cache by key or passed in directly. Each
 * constructor ends in Init, which fills the rest, and the properties allow each value to be read
 * or overridden afterward.
 */
using System;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Entities.Presentation;
using MIVERIX.SYVELIN.Entities.DataSource;
using MIVERIX.SYVELIN.Entities.DataSource.Cube.DSServices;
using MIVERIX.SYVELIN.Entities.DataSource.Cube.MdxExpressions;
using MIVERIX.SYVELIN.Exceptions;
using MIVERIX.SYVELIN.Analysis;
using MIVERIX.Operational.Authorisation;
using System.Xml;
using System.Xml.Xsl;

namespace MIVERIX.Web
{
    public class ReportParams
    {
        private int reportId;
        private string reportMode;
        private string displayMethod;
        private string filterParams;
        private string uiDir;
        private string uiTheme;
        private string uiLang;
        private string ds;
        private string cube;
        private string cacheKey;
        private Guid sessionKey;
        /// <summary>
        /// Copied from userInfo at Init; replacing UserInfo later does not update it.
        /// </summary>
        private int userType;

        /// <summary>
        /// Parameters document from the cache or from the caller; null when built by the
        /// two-argument constructor.
        /// </summary>
        private XmlDocument docParams;
        private UserInfo userInfo;

        private bool useEnhancedSecurity;

        public ReportParams(System.Web.HttpRequest request, MIVERIXSession _MySession, string _cacheKey)
        {
            if (_cacheKey != null && _cacheKey != String.Empty)
            {
                cacheKey = _cacheKey;
                // Each cache entry serves one request. The finally removes it even when the cast
                // throws because the entry is not an XmlDocument. A second ReportParams with the
                // same key therefore gets a null DocParams.
                try
                {
                    docParams = (XmlDocument)System.Web.HttpRuntime.Cache.Get(cacheKey);
                }
                finally
                {
                    System.Web.HttpRuntime.Cache.Remove(cacheKey);
                }
            }
            this.Init(request, _MySession);
        }

        public ReportParams(System.Web.HttpRequest request, MIVERIXSession _MySession, XmlDocument _docParams)
        {
            docParams = _docParams;
            this.Init(request, _MySession);
        }

        /// <summary>
        /// Leaves DocParams and CacheKey null.
        /// </summary>
        public ReportParams(System.Web.HttpRequest request, MIVERIXSession _MySession)
        {
            this.Init(request, _MySession);
        }

        /// <summary>
        /// Public, so it can run again on a new request; it overwrites every field except docParams
        /// and cacheKey.
        /// </summary>
        public void Init(System.Web.HttpRequest request, MIVERIXSession _MySession)
        {
            userInfo = MIVERIXSession.GetUserInfo(_MySession);
            this.userType = userInfo.UserType;
            sessionKey = _MySession.SessionKey;

            // 0 is the default passed for a missing UID.
            reportId = Misc.GetIntValueFromRequestQueryString(request, "UID", 0);
            reportMode = request.QueryString["mode"];

            // DS and Cube stay null when the query string lacks them.
            ds = request.QueryString["DS"];
            cube = request.QueryString["Cube"];


            displayMethod = request.QueryString["DM"];
            // Only "single" selects SingleItem; any other value, including none, gives "normal".
            displayMethod = displayMethod == "single" ? "SingleItem" : "normal";
			uiDir = request.QueryString["UDir"];
			uiDir = uiDir == null || uiDir == string.Empty ? userInfo.UIDirection : uiDir;
			uiTheme = request.QueryString["UIT"];
			if (uiTheme == null || uiTheme == string.Empty)
			{
				uiTheme = userInfo.UITheme;
			}
			// Checked after the fallback, so a right-to-left direction from either the query
			// string or the user's settings adds the suffix to whichever theme was chosen. For
			// example, theme Blue with direction rtl becomes Blue_rtl.
			if (uiDir == "rtl")
			{
				uiTheme += "_rtl";
			}
			uiLang = request.QueryString["UIL"];
            // Empty and missing UDir, UIT and UIL values all fall back to the user's settings.
            uiLang = uiLang == null || uiLang == string.Empty ? userInfo.Language : uiLang;
            filterParams = request.QueryString["FilterParams"];

            // Defaults to true when the setting is absent, by the default passed.
            useEnhancedSecurity = Misc.GetBoolValueFromWebconfig("EnhancedSecurity", "true");
        }

        public UserInfo UserInfo
        {
            get { return userInfo; }
            set { userInfo = value; }
        }

        public string CacheKey
        {
            get
            {
                return cacheKey;
            }
            set
            {
                cacheKey = value;
            }
        }

        public XmlDocument DocParams
        {
            get
            {
                return docParams;
            }
            set
            {
                docParams = value;
            }
        }
        public int ReportId
        {
            get
            {
                return reportId;
            }
            set
            {
                reportId = value;
            }
        }
        public string ReportMode
        {
            get
            {
                return reportMode;
            }
            set
            {
                reportMode = value;
            }
        }
        public string FilterParams
        {
            get
            {
                return filterParams;
            }
            set
            {
                filterParams = value;
            }
        }
        public string DS
        {
            get
            {
                return ds;
            }
            set
            {
                ds = value;
            }
        }
        public string Cube
        {
            get
            {
                return cube;
            }
            set
            {
                cube = value;
            }
        }
        public string DisplayMethod
        {
            get
            {
                return displayMethod;
            }
            set
            {
                displayMethod = value;
            }
        }
        /// <summary>
        /// Returns the theme with any _rtl suffix that Init added; the setter stores the value as
        /// given.
        /// </summary>
        public string UITheme
        {
            get
            {
                return uiTheme;
            }
            set
            {
                uiTheme = value;
            }
        }
        public string UIDir
        {
            get
            {
                return uiDir;
            }
            set
            {
                uiDir = value;
            }
        }
        public string UILang
        {
            get
            {
                return uiLang;
            }
            set
            {
                uiLang = value;
            }
        }
        public Guid SessionKey
        {
            get
            {
                return sessionKey;
            }
            set
            {
                sessionKey = value;
            }
        }
        public int UserType
        {
            get
            {
                return userType;
            }
            set
            {
                userType = value;
            }
        }
        public bool UseEnhancedSecurity
        {
            get
            {
                return useEnhancedSecurity;
            }
            set
            {
                useEnhancedSecurity = value;
            }
        }
    }
}
