/*
 * Renders the head of an entity screen as raw HTML. It writes an XML data island holding DocData,
 * a script block that publishes the control's properties as global JavaScript variables, a title
 * and a loader script chosen by template type. The page sets the properties before rendering, and
 * Render reads them once and writes everything as one string. For Single templates it also builds
 * a window.onload handler that, in New mode, creates an empty entity node in the data island
 * before display starts. An optional script-behind file is emitted last.
 */
using System;
using System.ComponentModel;
using System.Web.UI;
using System.Text;
using System.Web.UI.WebControls;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Analysis;
namespace MIVERIX.Web.TemplatesServer
{
    [DefaultProperty("Text"), ToolboxData("<{0}:WCScreenEntity runat=server></{0}:WCScreenEntity>")]

    public class WC_ScreenEntity : System.Web.UI.WebControls.WebControl
    {
        private string app;
        private MIVERIX.SYVELIN.Entities.Common.enEntities entityType;
        private MIVERIX.SYVELIN.Entities.Common.enTemplateType templateType;
        private MIVERIX.SYVELIN.Entities.Common.enEntityLevel entityLevel;
        /// <summary>
        /// Held as an int and compared with enWorkMode.New cast to int, both in the NewCode
        /// variable and in the Single onload handler.
        /// </summary>
        private int workMode;
        private int userType;
        private System.Xml.XmlDocument docData;
        private string scriptBehindURL;
        private bool missingAccessibility;
        private string entityCaption;
        private string flag;
        private int siteId;
        private MIVERIX.Operational.Authorisation.UserInfo userInfo;

        /// <summary>
        /// Null is never stored or returned: it becomes the string "-1", which is what the App
        /// script variable receives.
        /// </summary>
        public string App
        {
            get
            {
                if (this.app == null)
                {
                    return "-1";
                }
                else
                {
                    return this.app;
                }
            }
            set
            {

                if (value == null)
                {
                    this.app = "-1";
                }
                else
                {
                    this.app = value;
                }

            }
        }
        public MIVERIX.SYVELIN.Entities.Common.enEntities EntityType
        {
            get
            {
                return this.entityType;
            }
            set
            {
                this.entityType = value;
            }
        }
        public MIVERIX.SYVELIN.Entities.Common.enTemplateType TemplateType
        {
            get
            {
                return this.templateType;
            }
            set
            {
                this.templateType = value;
            }
        }
        public MIVERIX.SYVELIN.Entities.Common.enEntityLevel EntityLevel
        {
            get
            {
                return this.entityLevel;
            }
            set
            {
                this.entityLevel = value;
            }
        }
        public int WorkMode
        {
            get
            {
                return this.workMode;
            }
            set
            {
                this.workMode = value;
            }
        }

        public int UserType
        {
            get
            {
                return this.userType;
            }
            set
            {
                this.userType = value;
            }
        }
        public System.Xml.XmlDocument DocData
        {
            get
            {
                return this.docData;
            }
            set
            {
                this.docData = value;
            }
        }
        /// <summary>
        /// When null, no script-behind tag is rendered.
        /// </summary>
        public string ScriptBehindURL
        {
            get
            {
                return this.scriptBehindURL;
            }
            set
            {
                this.scriptBehindURL = value;
            }
        }
        public bool MissingAccessibility
        {
            get
            {
                return this.missingAccessibility;
            }
            set
            {
                this.missingAccessibility = value;
            }
        }
        public string EntityCaption
        {
            get
            {
                return this.entityCaption;
            }
            set
            {
                this.entityCaption = value;
            }
        }
        public int SiteId
        {
            get
            {
                return this.siteId;
            }
            set
            {
                this.siteId = value;
            }
        }
        public string Flag
        {
            get
            {
                return this.flag;
            }
            set
            {
                this.flag = value;
            }
        }
        public MIVERIX.Operational.Authorisation.UserInfo Userinfo
        {
            get
            {
                return this.userInfo;
            }
            set
            {
                this.userInfo = value;
            }
        }
        private EntityParams ep;
        public MIVERIX.SYVELIN.Entities.Common.EntityParams EP
        {
            set { this.ep = value; }
        }

        protected override void Render(HtmlTextWriter output)
        {
            StringBuilder sb = new StringBuilder();

            // DocData must be set before rendering. Its inner XML is embedded as an inline data
            // island with id xmlData, and the generated scripts query it by that name.
            sb.Append("<xml id='xmlData'>");
            sb.Append(this.docData.InnerXml);
            sb.Append("</xml>");
            sb.Append("<script language=javascript src='../../Templates/Assets_UI/PersistSimulation.js'></script>");
            sb.Append("<script language=javascript>");
            sb.Append("App='" + this.App + "';");
            // Enum values are written by name and quoted as strings, while EntityLevel below is
            // written as its integer value.
            sb.Append("EntityType='" + this.entityType.ToString() + "';");
            sb.Append("TemplateType='" + this.templateType.ToString() + "';");
            sb.Append("workMode=" + this.workMode + ";");
            sb.Append("EntityLevel=" + (int)this.entityLevel + ";");
            sb.Append("UserType=" + this.userType + ";");
            sb.Append("EntitySiteId=" + this.siteId + ";");
            sb.Append("FLAG='" + this.flag + "';");
            // The user site and district values are fixed literals here and are not taken from
            // Userinfo or SiteId.
            sb.Append("UserSiteId='" + 0 + "';");
            sb.AppendFormat("UserSiteName={0}{1}{0};",
                    '"',
                    "Site");
            sb.Append("UserSiteCode='0';");
            sb.AppendFormat("UserDistrictName={0}{1}{0};",
                    '"',
                    "District");
            sb.Append("UserDistrictId='" + 0 + "';");
            sb.Append("ReportServicesPath='" + Globals.ReportingServicesPath + "';");
            // NewCode is the literal 'new code' only in New work mode; any other mode emits '-1'.
            if (workMode == (int)MIVERIX.SYVELIN.Entities.Common.enWorkMode.New)
            {
                sb.Append("NewCode='new code';");
            }
            else
            {
                sb.Append("NewCode='-1';");
            }
            sb.Append("</script>");

            sb.Append("<title>" + this.EntityCaption + "</title>");

            // Template types not listed get no loader script or onload handler. Tree loads its
            // script without setting onload here.
            switch (templateType)
            {
                case MIVERIX.SYVELIN.Entities.Common.enTemplateType.Multi:
                    sb.Append("<script language=javascript src='../../Templates/Master/Assets/Master.js'></script>");
                    sb.Append("<script language=javascript>window.onload = function(){handleDisplay();endInit();}</script>");
                    break;
                case MIVERIX.SYVELIN.Entities.Common.enTemplateType.Tree:
                    sb.Append("<script language=javascript src='../../Templates/tree/Assets/tree.js'></script>");
                    break;
                case MIVERIX.SYVELIN.Entities.Common.enTemplateType.Single:
                    sb.Append("<script language=javascript src='../../Templates/Detail/Assets/Detail.js'></script>");
                    sb.Append("<script language=javascript>");
                    // A default hook that lets initialization go on. A later script, such as the
                    // script-behind tag emitted at the end, can declare its own
                    // beforeWindowOnload, which replaces this one before onload fires.
                    sb.Append("function beforeWindowOnload(){return true;}");
                    sb.Append("window.onload = function(){");

                    if (WorkMode == (int)MIVERIX.SYVELIN.Entities.Common.enWorkMode.New)
                    {
                        if (MissingAccessibility)
                        {
                            // With MissingAccessibility, access is checked on the new node first,
                            // and the window closes when setEntityAccess fails. The legend is then
                            // fetched over HTTP and appended to the data island before the Data
                            // node is looked up, so a Data node in the fetched result can be
                            // found.
                            sb.Append(
                                "var d = xmlData.createElement(EntityType);" +
                                "setNodeStatus(d,STATUSNEW);" +
                                "if (!setEntityAccess(d)){self.close();}");

                            sb.Append(
                                "var ret = doEntityHTTPRequest(getEntityHttpURL('GetLegendSingle'," +
                                "'" + entityType.ToString() + "','Single',false,d.getAttribute('SiteId')),'');"
                                + "if(!ret){doClose();}");

                            sb.Append(
                                "xmlData.appendChild(ret);" +
                                "var x = xmlData.selectSingleNode('*/Data');" +
                                "x.appendChild(d);");
                        }
                        else
                        {
                            // Without the access step, the new node is appended straight to the
                            // existing Data node of the DocData content.
                            sb.Append(
                                "var d = xmlData.createElement(EntityType);" +
                                "setNodeStatus(d,STATUSNEW);" +
                                "var x = xmlData.selectSingleNode('*/Data');" +
                                "x.appendChild(d);");
                        }
                    }
                    // Runs on every Single-template load, after any new node has been added, so
                    // the page starts in an unchanged state.
                    sb.Append("bWasChanged = false;");
                    // Call the new function,ihn Script behind or generated by Xsl 
                    // and return false before the main initialize beginning.
                    sb.Append("if(!beforeWindowOnload())return;");
                    // The same handleDisplay then endInit sequence also ends the Multi and Find
                    // handlers.
                    sb.Append("handleDisplay();endInit();}");
                    sb.Append("</script>");
                    break;
                case MIVERIX.SYVELIN.Entities.Common.enTemplateType.Find:
                    sb.Append("<script language=javascript src='../../Templates/Find/Assets/Find.js'></script>");
                    sb.Append("<script language=javascript>window.onload = function(){handleDisplay();endInit();}</script>");
                    break;
            }


            // Emitted after the template scripts, so its functions can use theirs and can override
            // hooks such as beforeWindowOnload.
            if (this.scriptBehindURL != null)
            {
                sb.Append("<script language=javascript src='" + this.scriptBehindURL + "'></script>");
            }

            // The whole markup is built in memory and written to the output in one call.
            output.Write(sb.ToString());
        }
    }
}
