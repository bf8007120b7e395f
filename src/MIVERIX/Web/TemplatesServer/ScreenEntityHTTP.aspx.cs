/*
 * Serves XML responses to the screen-entity client. After the session is validated, it reads the
 * Action, ET and TT query values and builds a ScreenEntity from them. It then dispatches the
 * action to one of that entity's methods and writes the result straight to the response. Request
 * bodies are passed on as Request.InputStream, so actions that post XML read it inside
 * ScreenEntity. Any exception, including a missing required value, is returned as XML through
 * Misc.ShowErrorAsXml.
 */
namespace MIVERIX.Web.TemplatesServer
{
    using System;
    using MIVERIX.Web;

	public class ScreenEntityHTTP: System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
	{
		protected System.Web.Profile.DefaultProfile Profile
		{
			get{ return ((System.Web.Profile.DefaultProfile)(this.Context.Profile)); }
		}
		protected ASP.global_asax ApplicationInstance
		{
			get{ return ((ASP.global_asax)(this.Context.ApplicationInstance)); }
		}
		/// <summary>
		/// Stays null until ValidateUser returns, so an exception thrown during validation reaches
		/// the error handler with a null session.
		/// </summary>
		private MIVERIXSession _MySession = null;

		protected void Page_Load(object sender, System.EventArgs e)
		{
			// Put user code to initialize the page here
			try
			{
				// Validation runs before any query value is read, and the user info is kept for
				// the report save check below.
				_MySession = MIVERIXSession.ValidateUser(Response,Request);
				MIVERIX.Operational.Authorisation.UserInfo ws_userInfo = MIVERIXSession.GetUserInfo(_MySession);
				string ws_act = Request.QueryString["Action"];
				// Action, ET and TT are all required; a missing one throws, and the catch below
				// reports it as XML.
				if(ws_act == null)
				{
					throw new System.Exception("Error: Misssing Action!");
				}
				string ws_ET = Request.QueryString["ET"];
				if(ws_ET == null)
				{
					throw new System.Exception("Error: Misssing Entity Type!");
				}
				string ws_TT = Request.QueryString["TT"];
				if(ws_TT == null)
				{
					throw new System.Exception("Error: Misssing Template Type!");
				}
				Int32 ws_UID = 0;
				string ws_SiteProductionUID = "";
				// SiteProduction entities are keyed by the raw string UID, while every other type
				// reads UID as an integer with 0 as the fallback.
				if(ws_ET=="SiteProduction")
				{
					ws_SiteProductionUID = Request.QueryString["UID"];
				}
				else
				{
					ws_UID = Misc.GetIntValueFromRequestQueryString(Request,"UID",0);
				}
				// SI falls back to -1 and is assigned to EntityParams even then.
				Int32 ws_SiteId = Misc.GetIntValueFromRequestQueryString(Request,"SI",-1);

				ScreenEntity MyEntity = new ScreenEntity(ws_ET,ws_TT,_MySession,MapPathSecure("../../"));
				MyEntity.EntityParams.SiteId = ws_SiteId;
				// The content type is set before dispatch, so every action's output is labelled
				// XML, including an empty body for SystemParameter or an unknown action.
				Response.ContentType="text/xml";
				Response.AddHeader("Content-Type","text/xml");
                switch (ws_act)
                {
                    case "Page":
                        Response.Write(MyEntity.getEntityPage(Request.InputStream).InnerXml);
                        break;
                    case "Delete":
                        Response.Write(MyEntity.deleteEntity(Request.InputStream, ws_UID));
                        break;
                    case "Save":
                        // Reports get an extra check when EnhancedSecurity is on and the user type
                        // is numerically above DistrictManager: the entity is still saved, but the
                        // returned XML gets RS="1" on its root element so the client switches to
                        // read-only mode.
                        if (ws_ET == "PublicReport" || ws_ET == "PrivateReport")
                        {
                       
                            bool blReadOnly = Misc.GetBoolValueFromWebconfig("EnhancedSecurity", "true");
                            if (blReadOnly && ws_userInfo.UserType > (int)MIVERIX.Operational.Authorisation.Account.enUserTypes.DistrictManager)
                            {
                                string strRet = MyEntity.saveEntity(Request.InputStream);
                       
                                System.Xml.XmlDocument retXml = new System.Xml.XmlDocument();
                                // Clearing the resolver stops the returned XML from loading
                                // external DTDs or entities while it is parsed.
                                retXml.XmlResolver = null;
                                retXml.LoadXml(strRet);
                                //Tell the client that we are in read only mode
                                retXml.DocumentElement.SetAttribute("RS", "1");
                                Response.Write(retXml.InnerXml);
                            }
                            else
                                Response.Write(MyEntity.saveEntity(Request.InputStream));

                        }
                        else
                            Response.Write(MyEntity.saveEntity(Request.InputStream));
                        break;
                    case "GetExtended":
                        // The UID passed here matches how it was parsed above: the string form for
                        // SiteProduction, the integer form otherwise.
                        if(ws_ET== "SiteProduction")
                            Response.Write(MyEntity.getEntityExtended(ws_SiteProductionUID).InnerXml);
                        else
                            Response.Write(MyEntity.getEntityExtended(ws_UID).InnerXml);
                        break;
                    case "getLegendMulti":
                        Response.Write(MyEntity.getLegendMulti().InnerXml);
                        break;
                    case "GetLegendSingle":
                        Response.Write(MyEntity.getLegendSingle().InnerXml);
                        break;
                    case "getLegendSingleExtended":
                        Response.Write(MyEntity.getLegendSingleExtended(ws_UID).InnerXml);
                        break;

                    case "Validate":
                        // Validate reads VT and VV from the query string as well as the body;
                        // Validate2 uses only the body.
                        Response.Write(MyEntity.validateEntity(Request.QueryString["VT"], Request.QueryString["VV"], Request.InputStream).InnerXml);
                        break;
                    case "Validate2":
                        Response.Write(MyEntity.validateEntity(Request.InputStream).InnerXml);
                        break;
                    case "CheckUnique":
                        Response.Write(MyEntity.CheckUniqueAttribute(Request.InputStream));
                        break;
                    // Accepted but does nothing, which leaves the response body empty.
                    case "SystemParameter":
                        break;
                    case "CacheLayout":
                        MyEntity.CacheLayout(Request.InputStream);
                        // CacheLayout returns nothing, so a fixed acknowledgement element is
                        // written for the client.
                        Response.Write("<a Message='Persisted'/>");
                        break;
                }
			}
			catch(System.Exception errMsg)
			{
				// Errors are written as XML rather than as an error page, to match what the
				// callers of this endpoint read.
				Misc.ShowErrorAsXml(Response,errMsg,_MySession);
			}
		}
		#region Web Form Designer generated code
		override protected void OnInit(System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			// The designer setup, which is empty here, runs before the base Init events are
			// raised.
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
		}
		#endregion
	}
}
