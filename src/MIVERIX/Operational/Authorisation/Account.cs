/*
 * Handles account sessions against SQL Server through the SQLDal helpers, mostly by calling stored
 * procedures. login checks credentials and hands back a session GUID. Later calls pass that GUID
 * back to end, impersonate, validate or read the session's user data and XML profile. The UserInfo
 * login first checks that the machine is registered. That check, the registration-key methods and
 * the licence count all look up rows by the name from GetComputerName. integratedWindowsLogin maps
 * the current Windows identity to a stored password, creating an account from the first matching
 * group profile when none exists.
 */
using System;
using System.Data;
using System.Web;
using System.Security.Principal;
using System.Web.Security;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml;

using MIVERIX.Data;
using System.Data.SqlClient;

namespace MIVERIX.Operational.Authorisation
{
    /// <summary>
    /// Has no instance fields, so a default-constructed Account is enough to call the instance
    /// methods login, logout and GetNumberOfLicenses.
    /// </summary>
    public class Account
    {
        public Account()
        {

        }
        /// <summary>
        /// Overwrites the caller's variable with 3 through the ref parameter.
        /// </summary>
        public static void test(ref int i)
        {
            i = 3;
        }
        #region enums
        /// <summary>
        /// Explicit numeric values; login returns loginFailed, loginSuccessfuly or
        /// systenNotRegistered.
        /// </summary>
        public enum enLoginStatus
        {
            loginFailed= 0,
            loginSuccessfuly= 1,
            loginMaxConcUsers= 3,
            systenNotRegistered= 4
        }

        /// <summary>
        /// The first login overload casts the stored UserType straight to this enum, so a stored
        /// number outside these values still casts to an unnamed value; None (-1) marks no user.
        /// </summary>
        public enum enUserTypes
        {
            None					=-1,
            Administrator			= 0,
            DistrictManager			= 1,
            LocationManager			= 2,
            Worker					= 4

        }
	
        #endregion

      
        #region stored procedure names
        /// <summary>
        /// Procedure names shared by the session methods; other procedures are named inline where
        /// they are called.
        /// </summary>
        static string stp_accountLogin = "stp_accountLogin";
        static string stp_accountLogout = "stp_accountLogout";
        static string stp_accountImpersonate = "stp_accountImpersonate";
        static string stp_accountUnImpersonate = "stp_accountUnImpersonate";
        static string stp_validateSession = "stp_validateSession";
        #endregion


        #region login/ logout
        /// <summary>
        /// Runs stp_accountLogin and counts any returned row as success, reading SessionKey and
        /// UserType from the first row; no row gives loginFailed, Guid.Empty and None. A null
        /// userName or password throws at .Length before the query runs.
        /// </summary>
        public enLoginStatus login(string userName, string password, 
                                    out Guid sessionKey, 
                                    out enUserTypes userType)
        {

            // Out parameters must be assigned on every path, so the failure values are set before
            // the query can throw.
            sessionKey = Guid.Empty;
            userType = enUserTypes.None;
            enLoginStatus ret = enLoginStatus.loginFailed;
            SqlParameter[] paramArr = 
                    {
                        SQLDal.makeParam("@userName",SqlDbType.NVarChar, userName.Length, userName),
                        SQLDal.makeParam("@password",SqlDbType.NVarChar,password.Length, password)
                    };
            SqlDataReader dr = SQLDal.execSPRetDR(stp_accountLogin, paramArr);

            using(dr)
            {
                if(dr.Read())
                { 
                    // A DBNull in SessionKey or UserType makes these casts throw instead of
                    // returning a status.
                    sessionKey = (Guid)dr["SessionKey"];
                    userType =(enUserTypes)dr["UserType"];
                    ret = enLoginStatus.loginSuccessfuly;
                }
                else
                {
                    sessionKey = Guid.Empty;
                    userType =enUserTypes.None;
                    ret = enLoginStatus.loginFailed;
                }
            }
            return ret;
        }

        public enLoginStatus login(string userName, string password, out Guid sessionKey, out UserInfo userInfo)
        {
            
            
            // Assigned first so the out parameter is set on the early unregistered return too.
            userInfo = new UserInfo();
            // The registration check runs before any credentials are sent, so an unregistered
            // machine never reaches stp_accountLogin.
            if(!IsSystemRegistered())
            {
                sessionKey = Guid.Empty;
                return enLoginStatus.systenNotRegistered;
            }
            enLoginStatus  ret = enLoginStatus.loginFailed;
            
            SqlParameter[] paramArr = 
                {
                    SQLDal.makeParam("@userName",SqlDbType.NVarChar, userName.Length, userName),
                    SQLDal.makeParam("@password",SqlDbType.NVarChar,password.Length, password )
                };
            SqlDataReader dr = SQLDal.execSPRetDR(stp_accountLogin,paramArr );
            
            using(dr)
            {
                
                if(dr.Read() )
                { 
                    sessionKey = (Guid)dr["SessionKey"];
                    userInfo.UserId = (int)dr["UserId"];
                    userInfo.UserType = (int)dr["UserType"];
                    userInfo.UserCaption =(string)dr["UserCaption"];
                    userInfo.UserName = (string)dr["Username"];
                    userInfo.Language = (string)dr["Language"];
                    // An empty Language falls back to eng, an empty direction to ltr and an empty
                    // theme to Classic; a DBNull in these columns fails the string cast before
                    // reaching these checks.
                    if (userInfo.Language == String.Empty)
                    {
                        userInfo.Language = "eng";
                    }
                    userInfo.UIDirection =(string)dr["UIDirection"];
                    if (userInfo.UIDirection == string.Empty)
                        userInfo.UIDirection = "ltr";
                    userInfo.UITheme =(string)dr["UITheme"];
                    if (userInfo.UITheme == string.Empty)
                        userInfo.UITheme = "Classic";
                    // Optional columns: a missing or null one throws, the rest are skipped and
                    // earlier ones stay set. For example, a null ReportType keeps DefaultReportId
                    // but leaves ReportType 0 and UITag null.
                    try
                    {
                        userInfo.DefaultReportId = (int)dr["DefaultReportId"];
                        userInfo.ReportType = (int)dr["ReportType"];
                        userInfo.UITag = (string)dr["UITag"];
                    }
                    catch(Exception)
                    {}
                    ret = enLoginStatus.loginSuccessfuly;
                }
                else
                {
                    sessionKey = Guid.Empty;
                    userInfo.UserType = (int)enUserTypes.None;
                    ret = enLoginStatus.loginFailed;
                }
    
            }
            return ret;
        }

        /// <summary>
        /// Returns true with userName and password filled when a stored or newly created account
        /// exists for the current Windows user, and false otherwise.
        /// </summary>
        public static bool integratedWindowsLogin(ref string userName, ref string password)
        {

            // GetCurrent gives the identity the current thread runs under; its Name becomes the
            // lookup key and overwrites the caller's userName.
            WindowsIdentity wUser = WindowsIdentity.GetCurrent();
            userName = wUser.Name;

            password = (string)SQLDal.execSPRetScalar(
                "stp_getWindowsAuthenticationPassword", 
                SQLDal.makeParam("@userName",SqlDbType.NVarChar, userName.Length, userName));
            
            // A non-null scalar means an account already exists for this Windows name.
            if(password != null)
                return true;

            // must create the user

            XmlDocument xDoc = new XmlDocument();
            xDoc.XmlResolver = null;
            try
            {
                xDoc.Load(SQLDal.execSPRetStream("stp_getWindowsAuthenticationProfiles"));


                // Each child of the profiles document carries Name and Id attributes. Only the
                // first profile whose Name is a role of the current user (as Roles.IsUserInRole
                // reports) creates the account.
                foreach(XmlElement xProfile in xDoc.DocumentElement.ChildNodes)
                {
                    String groupName = xProfile.GetAttribute("Name");
                    // test for user is in group.

                    if(!Roles.IsUserInRole(groupName))
                        continue;

                    int profileId = Convert.ToInt32(xProfile.GetAttribute("Id"));

                    // The new account's password comes back as the scalar and reaches the caller
                    // through the ref parameter.
                    password = ( string)SQLDal.execSPRetScalar(
                        "stp_createWindowsAuthenticationAccount", 
                        SQLDal.makeParam("@userName",SqlDbType.NVarChar, userName.Length, userName), 
                        SQLDal.makeParam("@groupName",SqlDbType.NVarChar, groupName.Length, groupName));

                    return true;
                }
            }
            catch(Exception)
            {
                // Any failure while loading or walking the profiles reports false, with userName
                // already replaced by the Windows name.
                return false;
            }
            // Reached when no profile names a role the user belongs to.
            return false;
        }


        /// <summary>
        /// Ends the session by key through stp_accountLogout.
        /// </summary>
        public void logout(Guid sessionKey)
        {
            SqlParameter[] paramArr = 
                {
                    SQLDal.makeParam("@sessionKey",SqlDbType.UniqueIdentifier, sessionKey)
                };
            SQLDal.execSP(stp_accountLogout, paramArr);
        }
        #endregion

        #region impersonate
        /// <summary>
        /// Passes the session key and target userId to stp_accountImpersonate; unImpersonate sends
        /// only the key, so the procedures hold the link between them.
        /// </summary>
        public static  void impersonate(Guid sessionKey, int userId)
        {
            SqlParameter[] paramArr = 
                {
                    SQLDal.makeParam("@sessionKey",SqlDbType.UniqueIdentifier, sessionKey),
                    SQLDal.makeParam("@userid",SqlDbType.Int, userId)
                };
            SQLDal.execSP(stp_accountImpersonate, paramArr);
        }


        public static void unImpersonate(Guid sessionKey)
        {
            SqlParameter[] paramArr = 
                {
                    SQLDal.makeParam("@sessionKey",SqlDbType.UniqueIdentifier, sessionKey)
                };

            SQLDal.execSP(stp_accountUnImpersonate, paramArr);
        }
        #endregion

        #region get UserInfo & Profile
        /// <summary>
        /// Reads user details for a session key. With no row the struct keeps defaults: UserId 0
        /// and UserType 0, the same number as Administrator. Only the language, direction and theme
        /// fallbacks below are then filled.
        /// </summary>
        public static  UserInfo getUserInfo(Guid sessionKey)
        {
            UserInfo ret = new UserInfo();
            string cmd = "stp_accountGetUserInfo";
            SqlParameter[] paramArr =
                {
                    SQLDal.makeParam("@sessionKey",SqlDbType.UniqueIdentifier, sessionKey)
                };
            using(SqlDataReader dr = SQLDal.execSPRetDR(cmd, paramArr))
            {
                if(dr.Read())
                {
                    // sessionKey is a by-value Guid, so this changes only the local copy, not the
                    // caller's value.
                    sessionKey = (Guid)dr["SessionKey"];
                    ret.UserId = (int)dr["UserId"];
                    ret.UserType = (int)dr["UserType"];
                    ret.UserCaption =(string)dr["UserCaption"];
                    ret.UserName = (string)dr["Username"];
                    ret.Language = (string)dr["Language"];
                    ret.UIDirection =(string)dr["UIDirection"];
                    ret.UITheme =(string)dr["UITheme"];
                    try
                    {
                        ret.DefaultReportId = (int)dr["DefaultReportId"];
                        ret.ReportType = (int)dr["ReportType"];
                        ret.UITag = (string)dr["UITag"];
                    }
                    catch(Exception)
                    { }
                    // Kept in its own try so a missing UserOlapSecurity column does not affect the
                    // report fields above.
                    try
                    {
                        ret.UserOlapSecurity = (string)dr["UserOlapSecurity"];
                    }
                    catch(Exception)
                    {}
                }
            }
            // These checks also cover null, which happens when no row was read; the theme fallback
            // here is blue, whereas login uses Classic.
            if(ret.Language == null || ret.Language == string.Empty)
            {
                ret.Language = "eng";
            }
            if(ret.UIDirection == null || ret.UIDirection == string.Empty)
            {
                ret.UIDirection ="ltr";
            }
            if(ret.UITheme == null || ret.UITheme == string.Empty)
            {
                ret.UITheme = "blue";
            }
            
            
            return ret;       
        }

        /// <summary>
        /// Loads the extended profile XML (id -1) for a session. If the root has a non-empty UITAG
        /// attribute, that attribute text is parsed as XML and its root imported under the profile
        /// root. Any failure returns null. Example: UITAG="&lt;ui a='1'/&gt;" adds a child &lt;ui
        /// a="1"/&gt;.
        /// </summary>
        public static XmlDocument getUserProfile(Guid sessionKey)
        {
            try
            {
                XmlDocument xDoc = new XmlDocument();
                xDoc.XmlResolver = null;

                xDoc.Load(SQLDal.execSPRetStream("stp_getProfileExt",
                    SQLDal.makeParam("@sessionKey",SqlDbType.UniqueIdentifier,sessionKey),
                    SQLDal.makeParam("@id",SqlDbType.Int,-1)));
                XmlElement xTop = xDoc.DocumentElement;
                if (xTop != null)
                {
                    // GetAttribute returns an empty string when the attribute is absent, so the
                    // empty check is what skips the import.
                    String uiTag = xTop.GetAttribute("UITAG");
                    if (uiTag != null && uiTag != string.Empty)
                    {
                        XmlDocument xuiDoc = new XmlDocument();
                        xuiDoc.XmlResolver = null;
                        xuiDoc.LoadXml(uiTag);
                        xTop.AppendChild(xTop.OwnerDocument.ImportNode(xuiDoc.DocumentElement,true));
                    }
                }
                return xDoc;
            }
            catch(Exception)
            { 
            }
            return null;
        }
        #endregion

        /// <summary>
        /// Counts Sessions rows whose LastCommTime is within the last 16 minutes by the database
        /// server clock.
        /// </summary>
        private static int getNumberOfConcurrentSessions()
        {
            return (int)SQLDal.execSQLRetScalar("select count(*) from Sessions "
                + " where  LastCommTime > dateadd(minute, -16, getdate())");
        }
        private static int getNumberOfLicensedConcurrentSessions()
        {
            // Reads the Value of the SystemParameters row with TemplateId 1; the int returned is
            // whatever Security.Licensing.decrypt produces from it.
            string year = (string)SQLDal.execSQLRetScalar("select Value from SystemParameters where TemplateId=1");
            return Security.Licensing.decrypt((string)year);
        }

       
        /// <summary>
        /// validateSession - checks to see if the sessionID is registered in the database.
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <returns></returns>
        public static bool validateSession(Guid sessionKey)
        {
            bool  ret = false;
            try
            {
                SqlParameter[] paramArr = 
                    {
                        SQLDal.makeParam("@sessionKey",SqlDbType.UniqueIdentifier, sessionKey)
                    };
                // Any positive scalar counts as valid; a null or DBNull scalar fails this cast and
                // ends in the catch.
                int res = (int)SQLDal.execSPRetScalar(stp_validateSession, paramArr);
                ret =  (res> 0);
            }
            catch(Exception)
            {
                ret = false; // a session that cannot be checked is not valid
            }
            return ret;
        }


        /// <summary>
        /// Sends the element's OuterXml, including the element itself, as NText; stp_updateUserInfo
        /// decides how it is applied.
        /// </summary>
        public static void saveUserInfo(Guid sessionKey, XmlElement xml)
        {
            SqlParameter[] paramArr =
                {
                    SQLDal.makeParam("@sessionKey",SqlDbType.UniqueIdentifier, sessionKey),
                    SQLDal.makeParam("@xml",SqlDbType.NText, xml.OuterXml)
                };
            SQLDal.execSP("stp_updateUserInfo",paramArr);
        }



        public static XmlDocument getUserDictionary(String sLang, Guid sessionKey)
        {
            string cmd = "Stp_getUserDictionary";

            System.IO.Stream dictionaryStream = 
                SQLDal.execSPRetStream(cmd,
                    SQLDal.makeParam("@sessionKey",SqlDbType.UniqueIdentifier,sessionKey),
                    SQLDal.makeParam("@LangId",SqlDbType.NVarChar,10,sLang));
            XmlDocument xDoc = new XmlDocument();
            xDoc.XmlResolver = null;
            xDoc.Load(dictionaryStream);
            
            XmlDocument retXml = new XmlDocument();

            XmlElement xNewElement = retXml.CreateElement("Language");

            // The star steps match elements only, so the cast to XmlElement in the loop holds for
            // every node.
            XmlNodeList interfaceEntries = xDoc.SelectNodes("*/Interface/*");
            // now build the keys inthe xmlDocument
            foreach(XmlElement xe in interfaceEntries)
            {
                // An Id that is not a valid XML name after replacing spaces makes SetAttribute
                // throw, and that entry alone is skipped.
                try
                {
                    string keyName = xe.GetAttribute("Id").Replace(" ","_");
                    string keyValue = xe.GetAttribute("Name");
                    if(keyName != string.Empty && keyValue != string.Empty)
                    {
                        // Entries with a repeated Id overwrite earlier ones, so the last value
                        // wins.
                        xNewElement.SetAttribute(keyName, keyValue);
                    }
                }
                catch (Exception)
                { // ignore
                }
            }
            // The Language element becomes the document root before sections are appended under
            // it, and each section is imported because it belongs to the source document.
            retXml.AppendChild(xNewElement);
            XmlNode section;
            section = xDoc.SelectSingleNode("*/Presentations");
            if(section != null)
            {
                xNewElement.AppendChild(retXml.ImportNode(section, true)); 
            }
            section = xDoc.SelectSingleNode("*/PresentationsData");
            if(section != null)
            {
                xNewElement.AppendChild(retXml.ImportNode(section, true)); 
            }
            section = xDoc.SelectSingleNode("*/Data");
            if(section != null)
            {
                xNewElement.AppendChild(retXml.ImportNode(section, true)); 
            }
            return retXml;
        }

        /// <summary>
        /// this function gets the computer name
        /// </summary>
        /// <returns></returns>
        public static string GetComputerName()
        {
            try
            {
                // Returns null when COMPUTERNAME is unset; the fixed fallback below is used only
                // when the read throws, for example on a SecurityException.
                return System.Environment.GetEnvironmentVariable("COMPUTERNAME");
            }
            catch(Exception)
            { 
            }
            return "CyrefenHost";
        }

   
        /// <summary>
        /// this function get information about whether the application is licensed or not
        /// </summary>
        /// <returns></returns>
        public static bool IsSystemRegistered()
        {
            
            // Registration is per machine name, and only a scalar of exactly 1 counts as
            // registered; a null name from GetComputerName throws at .Length.
            string computerName = GetComputerName();
            
            string cmd = "stp_IsApplicationRegistered";
            SqlParameter[] paramArr = {
                                        SQLDal.makeParam("@ComputerName",SqlDbType.NVarChar, computerName.Length, computerName)
                                      };
            int iTmp =(int)SQLDal.execSPRetScalar(cmd, paramArr);
            return (iTmp==1);
        }

        public static string GetRegistrationKey()
        {
            string computerName = GetComputerName();
            string cmd = "stp_GetRegistrationKey";
            SqlParameter[] paramArr = {
                                        SQLDal.makeParam("@ComputerName",SqlDbType.NVarChar, computerName.Length, computerName)
                                      };

            // A null scalar gives a null key; a DBNull would fail the string cast.
            string regKey = (string)SQLDal.execSPRetScalar(cmd, paramArr);
            return regKey;
        }


        /// <summary>
        /// Stores the key against this machine name and reports success only when the procedure
        /// returns 1.
        /// </summary>
        public static bool SaveRegistrationKey(string sKey)
        {
            string computerName = GetComputerName();
            string cmd = "stp_SetRegistrationKey";
            SqlParameter[] paramArr = {
                                        SQLDal.makeParam("@ComputerName",SqlDbType.NVarChar, computerName.Length, computerName),
                                        SQLDal.makeParam("@RegKey",SqlDbType.NVarChar, sKey.Length, sKey)
                                      };

            int res = (int)SQLDal.execSPRetScalar(cmd, paramArr);
            return res== 1;
        }




        /// <summary>
        /// Asks stp_GetNumberOfLicenses for this machine's licence count; the method uses no
        /// instance state.
        /// </summary>
        public int GetNumberOfLicenses()
        {
            string computerName = GetComputerName();
            string cmd = "stp_GetNumberOfLicenses";
            SqlParameter[] paramArr = {
                                        SQLDal.makeParam("@ComputerName",SqlDbType.NVarChar, computerName.Length, computerName)
                                      };
            int NumberOfLicenses = (int)SQLDal.execSPRetScalar(cmd, paramArr);
            return NumberOfLicenses;
        }
    } // account class

	#region UserInfo struct
    /// <summary>
    /// As a struct, assigning a UserInfo copies every field. Unset fields stay 0 or null, and none
    /// of the reads in Account fill DateFormat or DateSeparator.
    /// </summary>
    public struct UserInfo
    {
        public int UserId;
        public string UserName;
        public int UserType;
        public int DateFormat;
        public string DateSeparator;
        public string UserCaption;
        public string Language;
        public string UIDirection;
        public string UITheme; // by default should be set to blue
        public int DefaultReportId;
        public int ReportType;
        public string UITag;
        public string UserOlapSecurity;
    }
    #endregion
}
