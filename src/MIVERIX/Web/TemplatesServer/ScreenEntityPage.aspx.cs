/*
 * Builds the HTML page that hosts the WC_ScreenEntity control. After the session is validated, it
 * creates a ScreenEntity from the ET, TT and filter query values and copies the entity's settings
 * and the user's details onto the control. It then picks a script-behind URL and a layout XML
 * based on the template type and work mode. The layout is passed through AccessabilityParser
 * together with the fully configured control, and the parser's result becomes the control's
 * DocData. Failures are rendered as an HTML error instead.
 */
namespace MIVERIX.Web.TemplatesServer
{
    using System;
    using MIVERIX.Web;
    using MIVERIX.Operational.Authorisation;

	public class ScreenEntityPage : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
	{
		protected WC_ScreenEntity WC_ScreenEntity1;
		protected System.Web.Profile.DefaultProfile Profile
		{
			get{ return ((System.Web.Profile.DefaultProfile)(this.Context.Profile)); }
		}
		protected ASP.global_asax ApplicationInstance
		{
			get{ return ((ASP.global_asax)(this.Context.ApplicationInstance)); }
		}
		private MIVERIXSession _MySession = null;
		/// <summary>
		/// Set during Page_Load and read by the UserType property, so that property only works
		/// after a successful load.
		/// </summary>
		private MIVERIX.Operational.Authorisation.UserInfo userInfo;

		protected void Page_Load(object sender, System.EventArgs e)
		{
			// Put user code to initialize the page here
			try
			{
				_MySession = MIVERIXSession.ValidateUser(Response,Request);
				userInfo = MIVERIXSession.GetUserInfo(_MySession);
				
				string ws_ET = Request.QueryString["ET"];
				string ws_TT = Request.QueryString["TT"];
				string ws_Flag = Request.QueryString["Flag"];
				string ws_FilterValue = Request.QueryString["FV"];
				string ws_FilterName = Request.QueryString["FN"];
				// The last argument is the fallback: 0 for UID and WM, -1 for SI.
				Int32 ws_UID = Misc.GetIntValueFromRequestQueryString(Request,"UID",0);
				Int32 ws_WM = Misc.GetIntValueFromRequestQueryString(Request,"WM",0);
				Int32 ws_SiteId = Misc.GetIntValueFromRequestQueryString(Request,"SI",-1);

				ScreenEntity MyEntity = new ScreenEntity(ws_ET,ws_TT,_MySession,MapPathSecure("../../"),ws_FilterValue,ws_FilterName);
				// -1 means no site, so EntityParams keeps its own SiteId, while the control is
				// still given the raw value below.
				if(ws_SiteId != -1)
				    MyEntity.EntityParams.SiteId = ws_SiteId;
				MyEntity.EntityParams.WorkMode = ws_WM;

				WC_ScreenEntity1.Userinfo = MIVERIXSession.GetUserInfo(_MySession);
				WC_ScreenEntity1.App = Request.QueryString["App"];
				WC_ScreenEntity1.EntityType = MyEntity.EntityType;
				WC_ScreenEntity1.TemplateType = MyEntity.TemplateType;
				WC_ScreenEntity1.WorkMode = ws_WM;
				WC_ScreenEntity1.EntityLevel = MyEntity.EntityParams.EntityLevel;
				WC_ScreenEntity1.UserType = userInfo.UserType;
				WC_ScreenEntity1.EntityCaption = MyEntity.EntityCaption;
				WC_ScreenEntity1.SiteId = ws_SiteId;
				WC_ScreenEntity1.Flag = ws_Flag;
				WC_ScreenEntity1.EP = MyEntity.EntityParams;
				System.Xml.XmlDocument layoutXML = new System.Xml.XmlDocument();
				// Multi and Find both use the multi legend but different script-behind URLs, and
				// Single chooses its layout by work mode. Any other template type leaves layoutXML
				// as the empty document created above.
				switch(MyEntity.TemplateType)
				{
					case MIVERIX.SYVELIN.Entities.Common.enTemplateType.Multi:
						WC_ScreenEntity1.ScriptBehindURL = MyEntity.ScriptBehindMultiURL;
						layoutXML = MyEntity.getLegendMulti();
						break;
                    case MIVERIX.SYVELIN.Entities.Common.enTemplateType.Single:
						WC_ScreenEntity1.ScriptBehindURL = MyEntity.ScriptBehindSingleURL;
						switch(ws_WM)
						{
							case (int)MIVERIX.Web.ScreenEntity.AvailableWorkMode.EntitySingle_EditMode:
                                // Editing requires the entity level to equal the user type, unless
                                // the user is a LocationManager. For example, level 3 with user
                                // type 2 gives a difference of 1, so the control is flagged
                                // MissingAccessibility and the layout stays empty.
                                int iLevelDif = (int)MyEntity.EntityParams.EntityLevel - userInfo.UserType;
                                if(iLevelDif != 0 && userInfo.UserType != (int)Account.enUserTypes.LocationManager)
                                    WC_ScreenEntity1.MissingAccessibility = true;
                                else
								    layoutXML = MyEntity.getLegendSingle();
								break;
							case (int)MIVERIX.Web.ScreenEntity.AvailableWorkMode.EntitySingle_AddMode:
								layoutXML = MyEntity.getLegendSingleExtended(ws_UID,true);
								// The control is given edit mode even though the layout was loaded
								// in add form.
								WC_ScreenEntity1.WorkMode = (int)MIVERIX.Web.ScreenEntity.AvailableWorkMode.EntitySingle_EditMode;
								break;
							default:
								// Any other work mode loads the extended single legend for the
								// requested UID.
								layoutXML = MyEntity.getLegendSingleExtended(ws_UID);
								break;
						}
						break;
					case MIVERIX.SYVELIN.Entities.Common.enTemplateType.Find:
						WC_ScreenEntity1.ScriptBehindURL = MyEntity.ScriptBehindFindURL;
						layoutXML = MyEntity.getLegendMulti();
						break;
				}
				AccessabilityParser parser;
                // The parser is created only after every control property is set, and its output
                // replaces the layout.
                parser = new AccessabilityParser(WC_ScreenEntity1, layoutXML);
				layoutXML = parser.Parse();
				WC_ScreenEntity1.DocData = layoutXML;
			}
			catch(System.Exception errMsg)
			{
				// Errors are rendered as HTML here because this endpoint returns a page.
				Misc.ShowHTMLError(Response,errMsg,_MySession);
			}
		}


        /// <summary>
        /// Returns the user info stored by Page_Load; before that, the field is still null.
        /// </summary>
        public int UserType
        {
            get { return userInfo.UserType; }

        }


		#region Web Form Designer generated code
		override protected void OnInit(System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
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
