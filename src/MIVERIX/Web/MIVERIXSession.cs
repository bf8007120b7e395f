/*
 * Tracks a user's login session by its key and decides, for each request, whether that request may
 * go on. External callers supply the key in the SID query parameter; other callers supply it as
 * the sid value of the MIVERIX cookie. ValidateUser accepts a live key, or else tries Windows
 * login or configured auto-login, and on failure writes a redirect page through doLoginFail.
 * doLogin stores a new key in the same cookie, so later requests find it. User info, session
 * checks and impersonation all go through Account calls keyed by the session key.
 */
using System;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Entities.Dashboard;
using MIVERIX.Operational.Authorisation;

namespace MIVERIX.Web
{
    public class MIVERIXSession
    {
        /// <summary>
        /// Guid.Empty stands for no key, which ValidateUser treats as not logged in.
        /// </summary>
        private Guid sessionKey;
        private int userType;

        #region user info
        /// <summary>
        /// These are filled only by the constructor that takes a UserInfo, which runs after a
        /// successful login. The request constructor leaves them null.
        /// </summary>
        private string userCaption;
        private string userUiDirection;
        private string userUiLanguage;
        private string userUiTheme;
        private string userSiteId;
        #endregion

        #region Impersonation
        private bool isImpersonating;
        private UserInfo impersonateUserInfo;
        #endregion


        #region Constructors

        public MIVERIXSession()
        {
            sessionKey = Guid.Empty;
        }

        public MIVERIXSession(System.Web.HttpRequest request, bool isExternal)
        {
            string sessionKeyStr;
            if (isExternal)
            {
                sessionKeyStr = request.QueryString["SID"];
            }
            else
            {
                // A missing MIVERIX cookie yields null, so it takes the same path as an empty key.
                sessionKeyStr = (request.Cookies["MIVERIX"] == null ? null : request.Cookies["MIVERIX"]["sid"]);
            }
            if (sessionKeyStr == null || sessionKeyStr == String.Empty)
            {
                sessionKey = Guid.Empty;
                return;
            }
            // A value that does not parse also leaves sessionKey as Guid.Empty, because TryParse
            // sets its out argument to Empty on failure.
            Guid.TryParse(sessionKeyStr, out sessionKey);
        }

        public MIVERIXSession(Guid _sessionKey, int _userType, UserInfo userInfo)
        {
            sessionKey = _sessionKey;
            userType = _userType;
            userCaption = userInfo.UserCaption;
            userUiDirection = userInfo.UIDirection;
            userUiLanguage = userInfo.Language;
            userUiTheme = userInfo.UITheme;
        }

        public MIVERIXSession(InitData d) { }
        #endregion

        public static MIVERIXSession ValidateUser(System.Web.HttpResponse Response, System.Web.HttpRequest request)
        {
            return MIVERIXSession.ValidateUser(Response, request, false, false);
        }

        public static UserInfo GetUserInfo(MIVERIXSession os)
        {
            return Account.getUserInfo(os.sessionKey);
        }
        /// <summary>
        /// Returns the session to go on with, or null after a failure. Traces: no key, Windows
        /// login off and isAuth true gives a session with an empty key. No key and isAuth false
        /// gives the failure page. A key that Account rejects gives null, with the failure page or
        /// an auto-login attempt only when isAuth is false. An accepted key returns the session
        /// read from the request.
        /// </summary>
        public static MIVERIXSession ValidateUser(System.Web.HttpResponse Response, System.Web.HttpRequest request, bool isAuth, bool isExternal)
        {
            MIVERIXSession miverixSession = new MIVERIXSession(request, isExternal);
            string username = null;
            string password = null;
            if (miverixSession.SessionKey.Equals(Guid.Empty))
            {
                string winAuth = System.Configuration.ConfigurationSettings.AppSettings["WindowsAuthentication"];
                // When set, WindowsAuthentication must be the text true or false; if absent, it
                // means off.
                bool winAuthWebConfig = ((winAuth != null) && Convert.ToBoolean(winAuth));

                if (winAuthWebConfig && Account.integratedWindowsLogin(ref username, ref password))
                {
                    // integratedWindowsLogin fills username and password by ref before the normal
                    // login runs.
                    MIVERIXSession re = doLogin(Response, request, username, password);
                    if (re != null) return re;
                    doLoginFail(request, Response);
                    return null;
                }
                if (!isAuth)
                {
                    doLoginFail(request, Response);
                    return null;
                }
            }
            else
            {

                if (!Account.validateSession(miverixSession.SessionKey))
                {

                    if (!isAuth)
                    {
                        // "0", which is also the default, turns auto-login off. Any other value
                        // holds credentials that are used when the query string lacks U or P.
                        string autoLogin = Misc.GetStringValueFromWebconfig("EnableAutoLogin", "0");
                        if (autoLogin == "0")
                        {
                            doLoginFail(request, Response);
                        }
                        else
                        {
                            username = request.QueryString["U"];
                            password = request.QueryString["P"];
                            MIVERIXSession u = null;
                            // U and P are used only when both are present; if either is missing,
                            // both come from the config value.
                            if (username == null || password == null)
                            {
                                // Splitting on '|' turns a doubled separator into an empty middle
                                // part: "name||secret" gives "name", "" and "secret", hence
                                // indexes 0 and 2.
                                char[] chars = {'|','|'};
                                string[] userCredentials = autoLogin.Split(chars);
                                username = userCredentials[0];
                                password = userCredentials[2];
                            }
                            if (username!=null && password!=null)
                                u = doLogin(Response, request, username, password);
                            if (u == null)
                            {
                                doLoginFail(request, Response);
                            }
                            else
                            {
                                return u;
                            }
                        }
                    }

                    return null;
                }
            }
            return miverixSession;
        }

        /// <summary>
        /// On success, the new key is written to the cookie and a fully filled session is returned.
        /// A failed status is turned into an exception, so that it and any other login error share
        /// one path: the failure page, then null.
        /// </summary>
        public static MIVERIXSession doLogin(
            System.Web.HttpResponse Response, System.Web.HttpRequest request,
            string username, string password)
        {
            Guid sessionKey = Guid.Empty;
            Account.enLoginStatus loginStatus;
            Account.enUserTypes userType;
            Account account = new Account();
            try
            {
                UserInfo userInfo;
                loginStatus = account.login(username, password, out sessionKey, out userInfo);
                userType = (Account.enUserTypes)userInfo.UserType;
                if (loginStatus == Account.enLoginStatus.loginSuccessfuly)
                {
                    setSessionCookie(Response, sessionKey.ToString());
                    return new MIVERIXSession(sessionKey, (int)userType, userInfo);
                }

                throw new Exception("Login Error");
            }
            catch (Exception)
            {
                doLoginFail(request, Response);
            }
            return null;
        }

        public static void LogOut(MIVERIXSession miverixSession, System.Web.HttpResponse response)
        {
            Account account = new Account();
            account.logout(miverixSession.sessionKey);
            response.Cookies.Clear();
        }

        public static string doExternalLogin(System.Web.HttpRequest request)
        {
            string username = request.QueryString["U"];
            string password = request.QueryString["P"];
            return doExternalLogin(username, password);
        }

        /// <summary>
        /// Returns XML text instead of setting a cookie. On success this is a Login element with
        /// the SID and the user type's enum name. On any failure, including a failed status, it is
        /// the error document from Misc.getErrorDom with the exception's source and message.
        /// </summary>
        public static string doExternalLogin(string username, string password)
        {
            Guid sessionKey = Guid.Empty;
            Account.enLoginStatus loginStatus;
            Account.enUserTypes userType;

            Account account = new Account();
            try
            {
                UserInfo userInfo;
                loginStatus = account.login(username, password, out sessionKey, out userInfo);
                userType = (Account.enUserTypes)userInfo.UserType;
                if (loginStatus == Account.enLoginStatus.loginSuccessfuly)
                {
                    return "<Login SID=\"" + sessionKey.ToString() + "\" UserType=\"" + userType.ToString() + "\"/>";
                }
                throw new Exception("Login Error");
            }
            catch (Exception e)
            {
                return Misc.getErrorDom("-9999", e.Source, e.Message).InnerXml;
            }
        }

        public static void doExternalLogOut(System.Web.HttpRequest request)
        {
            string sessionKeyStr = request.QueryString["SID"];
            // Unlike the request constructor, Guid.Parse throws here on a value that is not a
            // Guid.
            if (sessionKeyStr != null && sessionKeyStr != String.Empty)
                doExternalLogOut(Guid.Parse(sessionKeyStr));
        }

        public static void doExternalLogOut(Guid sessionKey)
        {
            Account account = new Account();
            account.logout(sessionKey);
        }

        public Guid SessionKey
        {
            get
            {
                return sessionKey;
            }
        }

        public static void doImpersonate(int userId)
        {
        }

        /// <summary>
        /// Clears whatever was buffered and writes a small page whose script sets URLRedirect and
        /// calls HandleSessionEnd. The default target is Default.aspx with r=1; when the VL query
        /// parameter is present, the configured SessionEndURL is used instead. response.End then
        /// ends the response.
        /// </summary>
        public static void doLoginFail(System.Web.HttpRequest request, System.Web.HttpResponse response)
        {
            response.Clear();
            string relativePath = "../../Default.aspx?r=1";
            if (request.QueryString["VL"] != null)
                relativePath = Misc.GetStringValueFromWebconfig("SessionEndURL", "../../Authorisation/Login/SessionEnd.aspx");
            System.IO.StringWriter swLoginFail = new System.IO.StringWriter();
            swLoginFail.Write("<html><head>");
            swLoginFail.Write("<script language=javascript src=../../Templates/Assets_UI/Module.js></script>");
            swLoginFail.Write("<script language=javascript src=../../Templates/Assets/Server.js></script>");
            swLoginFail.Write("<script language=\"javascript\">");
            swLoginFail.Write(String.Format("var URLRedirect = \"{0}\";", relativePath));
            swLoginFail.Write("HandleSessionEnd();");
            swLoginFail.Write("</script>");
            swLoginFail.Write("</head><body></body></html>");
            response.Write(swLoginFail.ToString());
            response.End();
        }

        public static void setSessionCookie(System.Web.HttpResponse response, string sid)
        {
            // The session key is stored as the sid subkey of the single MIVERIX cookie, which the
            // request constructor reads back.
            MIVERIXSession.setCooky(response, "sid", sid);
        }

        public static Guid getSessionCookie(System.Web.HttpRequest request)
        {
            return Guid.Parse(MIVERIXSession.getCooky(request, "sid"));
        }

        public static void setCooky(System.Web.HttpResponse response, string in_CookyName, string in_CookyValue)
        {
            // Every value set here becomes a subkey of the one MIVERIX cookie.
            response.Cookies["MIVERIX"][in_CookyName] = in_CookyValue;
        }

        public static string getCooky(System.Web.HttpRequest request, string in_CookyName)
        {
            // Reads from the same subkey store; the MIVERIX cookie must be present on the request.
            return request.Cookies["MIVERIX"][in_CookyName];
        }

        public void impersonate(int userid)
        {
            // Delegates to Account with this session's key; the fields of this object are not
            // changed.
            Account.impersonate(this.sessionKey, userid);
        }
        public void unImpersonate()
        {
            Account.unImpersonate(this.sessionKey);
        }
    }
}
