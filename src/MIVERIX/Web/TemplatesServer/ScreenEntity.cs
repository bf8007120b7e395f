/*
 * Builds the settings for one entity screen from the user's session, a base folder and two type
 * names, then hands them to a new GeneralEntity for each legend, load, save, delete and validation
 * call. A constructor parses the type names, fills ep with the language file path and session key,
 * and then calls setEntityParams. That method appends the entity's folder to path and sets the
 * legend file paths, sample data file paths and script URLs for that entity. Legend getters pass
 * their result through PersistLayout, which applies the column layout that CacheLayout stored for
 * this session under the key "entityType_templateType". setEntityParams changes path in place, so
 * a second call appends the entity folder again.
 */
using System;
using System.IO;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Entities;
using MIVERIX.Operational.Data;

namespace MIVERIX.Web.TemplatesServer
{
    public class ScreenEntity
    {
        /// <summary>
        /// Initialises a new entity of the specified type
        /// </summary>

        public ScreenEntity(string sEntityType, string sTemplateType, MIVERIXSession oMIVERIXSession, string sPath, string FV, string FN)
        {
            // The user's language chooses which L_<language>.xml file ep points at.
            MIVERIX.Operational.Authorisation.UserInfo userInfo;
		    string Language;
		
	        userInfo=MIVERIXSession.GetUserInfo(oMIVERIXSession); 
		    Language= userInfo.Language;

            // Enum.Parse ignores case here, so "user" and "User" give the same member; a name that
            // is not a member throws ArgumentException, and no object is built.
            entityType = (MIVERIX.SYVELIN.Entities.Common.enEntities)System.Enum.Parse(typeof(MIVERIX.SYVELIN.Entities.Common.enEntities), sEntityType, true);
            templateType = (MIVERIX.SYVELIN.Entities.Common.enTemplateType)System.Enum.Parse(typeof(MIVERIX.SYVELIN.Entities.Common.enTemplateType), sTemplateType, true);

            ep = new EntityParams();
            path = sPath;
            // Built before setEntityParams appends the entity folder, so it sits under the base
            // path: base "C:\site\" with language "en" gives
            // "C:\site\Localization\Language\L_en.xml".
            ep.FixedDataUrl = path + "Localization\\Language\\L_" + Language + ".xml";
            ep.SessionKey = oMIVERIXSession.SessionKey;
            ep.TemplateType = this.templateType;
            ep.EntityType = this.entityType;
            ep.FV = FV;
            ep.FN = FN;
		    // Only this overload sets FV, FN and SiteId; the four-argument constructor leaves them
		    // at EntityParams' defaults.
		    ep.SiteId = 0;
            // Must run after path is assigned, because setEntityParams builds every file path by
            // appending to path.
            setEntityParams();      // Set additional params - URL's for javascript and templates
        }

        /// <summary>
        /// Same setup as the six-argument constructor, without FV, FN or SiteId.
        /// </summary>
        public ScreenEntity(string sEntityType, string sTemplateType, MIVERIXSession oMIVERIXSession, string sPath)
        {
            MIVERIX.Operational.Authorisation.UserInfo userInfo;
		    string Language;
		
	        userInfo=MIVERIXSession.GetUserInfo(oMIVERIXSession); 
		    Language= userInfo.Language;

            entityType = (MIVERIX.SYVELIN.Entities.Common.enEntities)System.Enum.Parse(typeof(MIVERIX.SYVELIN.Entities.Common.enEntities), sEntityType, true);
            templateType = (MIVERIX.SYVELIN.Entities.Common.enTemplateType)System.Enum.Parse(typeof(MIVERIX.SYVELIN.Entities.Common.enTemplateType), sTemplateType, true);

            ep = new EntityParams();
            path = sPath;
            ep.FixedDataUrl = path + "Localization\\Language\\L_" + Language + ".xml";
            ep.SessionKey = oMIVERIXSession.SessionKey;
            ep.TemplateType = this.templateType;
            ep.EntityType = this.entityType;
            setEntityParams();      // Set additional params - URL's for javascript and templates
        }

        /// <summary>
        /// Legend and sample data paths are file-system paths built on path, while the script URLs
        /// are web paths relative to a page two folders down. Example: path "C:\site\" with User
        /// gives LegendMultiUrl "C:\site\Enterprise\User\XML\UserMaintLegend.xml". An entity type
        /// with no case here leaves path unchanged and every URL unset.
        /// </summary>
        public void setEntityParams()
        {
            switch (entityType)
            {
                case enEntities.User:
                    path += "Enterprise\\User\\";
                    scriptBehindSingleURL = "../../Enterprise/User/User.js";
                    scriptBehindMultiURL = "../../Enterprise/User/UserMaint.js";

                    this.ep.LegendMultiUrl = path + "XML\\UserMaintLegend.xml";
                    this.ep.SampleDataMultiUrl = path + "XML\\UserMaintData.xml";
                    this.ep.LegendSingleUrl = path + "XML\\UserLegend.xml";
                    this.ep.SampleDataSingleUrl = path + "XML\\UserData.xml";

                    this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
                    break;

                // Like About, PublicReportGroup and PrivateReportGroup, this case sets only the
                // single-record script, so ScriptBehindMultiURL stays null, although the multi
                // legend and data paths are still set.
                case enEntities.UserSettings:
                    path += "Enterprise\\UserSettings\\";
                    scriptBehindSingleURL = "../../Enterprise/UserSettings/UserSettings.js";

                    this.ep.LegendMultiUrl = path + "XML\\UserSettingsMaintLegend.xml";
                    this.ep.SampleDataMultiUrl = path + "XML\\UserSettingsMaintData.xml";
                    this.ep.LegendSingleUrl = path + "XML\\UserSettingsLegend.xml";
                    this.ep.SampleDataSingleUrl = path + "XML\\UserSettingsData.xml";

                    this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
                    break;

                case enEntities.About:
                    path += "Enterprise\\About\\";
                    scriptBehindSingleURL = "../../Enterprise/About/About.js"; 

                    this.ep.LegendMultiUrl = path + "XML\\AboutMaintLegend.xml";
                    this.ep.SampleDataMultiUrl = path + "XML\\AboutMaintData.xml";
                    this.ep.LegendSingleUrl = path + "XML\\AboutLegend.xml";
                    this.ep.SampleDataSingleUrl = path + "XML\\AboutData.xml";

                    this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
                    break;

                case enEntities.Profile:
                    path += "Enterprise\\Profile\\";
                    scriptBehindSingleURL = "../../Enterprise/Profile/Profile.js";
                    scriptBehindMultiURL = "../../Enterprise/Profile/ProfileMaint.js";

                    this.ep.LegendMultiUrl = path + "XML\\ProfileMaintLegend.xml";
                    this.ep.SampleDataMultiUrl = path + "XML\\ProfileMaintData.xml";
                    this.ep.LegendSingleUrl = path + "XML\\ProfileLegend.xml";
                    this.ep.SampleDataSingleUrl = path + "XML\\ProfileData.xml";

                    this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
                    break;
                case enEntities.DataSource:
                    path += "Enterprise\\DataSource\\";
                    scriptBehindSingleURL = "../../Enterprise/DataSource/DataSource.js";
                    // The property setter writes the same field that the other cases assign
                    // directly.
                    this.ScriptBehindMultiURL = "../../Enterprise/DataSource/DataSource_Maint.js";

                    this.ep.LegendMultiUrl = path + "XML\\DataSourceMaintLegend.xml";
                    this.ep.SampleDataMultiUrl = path + "XML\\DataSourceMaintData.xml";
                    this.ep.LegendSingleUrl = path + "XML\\DataSourceLegend.xml";
                    this.ep.SampleDataSingleUrl = path + "XML\\DataSourceData.xml";

                    this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
                    // Only DataSource sets a caption; for every other entity EntityCaption falls
                    // back to the enum name.
                    this.entityCaption = "DataSourceConnection";
                    break;
                case enEntities.PublicReport:
                    path += "Enterprise\\PublicReport\\";
                    scriptBehindSingleURL = "../../Enterprise/PublicReport/PublicReport.js";
                    scriptBehindMultiURL = "../../Enterprise/PublicReport/PublicReport_Maint.js";

                    this.ep.LegendMultiUrl = path + "XML\\PublicReportMaintLegend.xml";
                    this.ep.SampleDataMultiUrl = path + "XML\\PublicReportMaintData.xml";
                    this.ep.LegendSingleUrl = path + "XML\\PublicReportLegend.xml";
                    this.ep.SampleDataSingleUrl = path + "XML\\PublicReportData.xml";

                    this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
                    break;
                
                case enEntities.PublicReportGroup:
	                path += "Enterprise\\PublicReportGroup\\";
	                scriptBehindSingleURL = "../../Enterprise/PublicReportGroup/PublicReportGroup.js";

	                this.ep.LegendMultiUrl = path + "XML\\PublicReportGroupMaintLegend.xml";
	                this.ep.SampleDataMultiUrl = path + "XML\\PublicReportGroupMaintData.xml";
	                this.ep.LegendSingleUrl = path + "XML\\PublicReportGroupLegend.xml";
	                this.ep.SampleDataSingleUrl = path + "XML\\PublicReportGroupData.xml";

	                this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
	                break;

                case enEntities.PrivateReport:
                    path += "Enterprise\\PrivateReport\\";
                    scriptBehindSingleURL = "../../Enterprise/PrivateReport/PrivateReport.js";
                    scriptBehindMultiURL = "../../Enterprise/PrivateReport/PrivateReport_Maint.js";

                    this.ep.LegendMultiUrl = path + "XML\\PrivateReportMaintLegend.xml";
                    this.ep.SampleDataMultiUrl = path + "XML\\PrivateReportMaintData.xml";
                    this.ep.LegendSingleUrl = path + "XML\\PrivateReportLegend.xml";
                    this.ep.SampleDataSingleUrl = path + "XML\\PrivateReportData.xml";

                    this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
                    break;
                
                case enEntities.PrivateReportGroup:
                    path += "Enterprise\\PrivateReportGroup\\";
                    scriptBehindSingleURL = "../../Enterprise/PrivateReportGroup/PrivateReportGroup.js";

                    this.ep.LegendMultiUrl = path + "XML\\PrivateReportGroupMaintLegend.xml";
                    this.ep.SampleDataMultiUrl = path + "XML\\PrivateReportGroupMaintData.xml";
                    this.ep.LegendSingleUrl = path + "XML\\PrivateReportGroupLegend.xml";
                    this.ep.SampleDataSingleUrl = path + "XML\\PrivateReportGroupData.xml";

                    this.ep.EntityLevel = MIVERIX.SYVELIN.Entities.Common.enEntityLevel.Administartor;
                    break;
            }
        }

        /// <summary>
        /// Returns a legend XmlDocument customised according to the EntityParams property ep.
        /// </summary>
        public XmlDocument getLegendMulti()
        {
            // Each call builds a new GeneralEntity from the shared ep, so nothing carries over
            // between calls except what ep holds.
            GeneralEntity entity = new GeneralEntity(ep);
            return PersistLayout(entity.getLegendMulti());
        }

        public XmlDocument getLegendMultiExtended(bool getAllPages)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return PersistLayout(entity.getLegendMultiExtended());
        }

        public XmlDocument getLegendMultiExtended()
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return PersistLayout(entity.getLegendMultiExtended());
        }

        public XmlDocument getLegendSingle()
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return PersistLayout(entity.getLegendSingle());
        }

        public XmlDocument getLegendSingleExtended(int entityId)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return PersistLayout(entity.getLegendSingleExtended(entityId));
        }

        /// <summary>
        /// Prepares a legend for copying a record when isCopy is set: Id and Code are removed so a save
        /// creates a new record, and the name gets a "Copy of " prefix. Otherwise the record is as loaded.
        /// </summary>
        public XmlDocument getLegendSingleExtended(int entityId, bool isCopy)
        {
            XmlDocument docData = getLegendSingleExtended(entityId);
            // Takes the first element under the root's Data child; if there is none, the document
            // comes back unchanged even when isCopy is true.
            XmlElement dataElement = (XmlElement)docData.SelectSingleNode("*/Data/*");

            if (dataElement != null && isCopy)
            {
                // GetAttribute returns an empty string for a missing attribute, so absent
                // attributes are skipped, and an attribute present with an empty value is left in
                // place.
                if (dataElement.GetAttribute("Id") != string.Empty)
                    dataElement.RemoveAttribute("Id");

                if (dataElement.GetAttribute("Code") != string.Empty)
                    dataElement.RemoveAttribute("Code");

                // Example: Name "Sales" becomes "Copy of Sales".
                if (dataElement.GetAttribute("Name") != string.Empty)
                    dataElement.SetAttribute("Name", "Copy of " + dataElement.GetAttribute("Name"));
            }

            return docData;
        }

        public XmlDocument getEntityPage(Stream stream)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return entity.getEntityPage(stream);
        }
            
        public XmlDocument getEntityExtended(int entityId)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return entity.getEntityExtended(entityId);
        }
        
    	public XmlDocument getEntityExtended(string sEntityId)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return entity.getEntityExtended(sEntityId);
        }
        
        public string saveEntity(Stream stream)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return entity.saveEntity(stream);
        }

        public string saveEntity(XmlDocument doc)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return entity.saveEntity(doc);
        }

        public string deleteEntity(Stream stream, int entityId)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return entity.deleteEntity(stream, entityId);
        }

        public XmlDocument validateEntity(Stream InStream)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return entity.validateEntity(InStream);
        }

        public XmlDocument validateEntity(string validateType, string validateValue, Stream InStream)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            return entity.validateEntity(validateType, validateValue, InStream);
        }

        /// <summary>
        /// Returns a small XML message string rather than a bool: Number 4 when the value is
        /// unique, Number 5 when it already exists.
        /// </summary>
        public string CheckUniqueAttribute(Stream stream)
        {
            GeneralEntity entity = new GeneralEntity(ep);
            if (entity.CheckUniqueAttribute(stream))
            {
                return "<Message Description='Unique' Number='4'/>";
            }
            else
            {
                return "<Message Description='Exist' Number='5'/>";
            }
        }

        /// <summary>
        /// Returns the raw enum name, not EntityCaption, so DataSource gets "DataSource" here.
        /// </summary>
        public string getScreenTitle()
        {
            return this.entityType.ToString();
        }

        /// <summary>
        /// Reads the posted layout XML from the stream and stores it for this session under the
        /// entity key; PersistLayout later reads it back under the same key. Input that is not
        /// well-formed XML throws while loading, before anything is saved.
        /// </summary>
        public void CacheLayout(Stream stream)
        {
            string key = this.getEntityKey();
            UserData.save(ep.SessionKey, 0, key, true, getStramString(stream));
        }

        /// <summary>
        /// The saved layout is expected to have a root whose element children carry an Id matching
        /// a legend Template Id and hold Attribute elements with Id, DW, Seq and Hidden. Templates
        /// and attributes with no saved match keep their legend defaults. Example: saved Attribute
        /// Id "Name" with DW "120", Seq "2" and no Hidden gives the legend's matching Attribute
        /// DW="120" and Seq="2", and removes its Hidden.
        /// </summary>
        public XmlDocument PersistLayout(XmlDocument doc)
        {
            string key = this.getEntityKey();
            string cacheLayout = MIVERIX.Operational.Data.UserData.getData2(ep.SessionKey, key);

            // Nothing has been saved for this session and entity yet, so the legend is used as
            // built.
            if ((cacheLayout == null) || (cacheLayout == string.Empty))
                return doc;

            XmlDocument cdoc = new XmlDocument();
            cdoc.LoadXml(cacheLayout);

            XmlNode templateNode;
            XmlElement attNode;

            XmlNodeList cnodes = cdoc.DocumentElement.ChildNodes;
            XmlNodeList nodes;

            // Each child of the saved root is cast to XmlElement, so the saved XML must hold only
            // elements directly under its root.
            foreach (XmlElement cnode in cnodes)
            {
                // Only templates found through Sections/Section/Templates under Legend are
                // matched; a saved Id with no such template is ignored.
                templateNode = doc.SelectSingleNode("*/Legend/Sections/Section/Templates/Template[@Id = '" + cnode.GetAttribute("Id") +"']");
                if (templateNode != null)
                {
                    nodes = templateNode.SelectNodes("Attribute");
                    foreach (XmlElement node in nodes)
                    {
                        attNode = (XmlElement)cnode.SelectSingleNode("Attribute[@Id = '" + node.GetAttribute("Id") + "']");
                        if (attNode != null)
                        {
                            // DW and Seq are copied even when the saved attribute lacks them; a
                            // missing one becomes an empty string on the legend.
                            node.SetAttribute("DW", attNode.GetAttribute("DW"));
                            node.SetAttribute("Seq", attNode.GetAttribute("Seq"));
                            // Hidden is written only as "1"; any other saved value, or none,
                            // removes the attribute, so a hidden flag from the legend's defaults
                            // is cleared too.
                            if (attNode.GetAttribute("Hidden") == "1")
                                node.SetAttribute("Hidden", "1");
                            else
                                node.RemoveAttribute("Hidden");
                        }
                    }
                }
            }
            return doc;
        }

        /// <summary>
        /// Reads the whole stream into an XmlDocument and returns it as one XML string; the stream
        /// is left read to the end.
        /// </summary>
        public string getStramString(System.IO.Stream stream)
        {
            XmlDocument doc = new System.Xml.XmlDocument();
            doc.Load(stream);
            return doc.InnerXml;

        }

        /// <summary>
        /// Example: entity User with template type X gives "User_X"; CacheLayout and PersistLayout
        /// must use the same key to find each other's data.
        /// </summary>
        public string getEntityKey()
        {
            return this.entityType.ToString() + "_" + this.templateType.ToString();
        }


        #region Properties

        /// <summary>
        /// Type of Entity associated with the class
        /// </summary>
        public enEntities EntityType
        {
            get { return this.entityType; }
            set { this.entityType = value; }
        }

        public enTemplateType TemplateType
        {
            get { return this.templateType; }
            set { this.templateType = value; }
        }

        public enEntityLevel EntityLevel
        {
            get { return this.entityLevel; }
            set { this.entityLevel = value; }
        }

        public string ScriptBehindMultiURL
        {
            get { return this.scriptBehindMultiURL; }
            set { this.scriptBehindMultiURL = value; }
        }

        public string ScriptBehindSingleURL
        {
            get { return this.scriptBehindSingleURL; }
            set { this.scriptBehindSingleURL = value; }
        }

        public string ScriptBehindFindURL
        {
            get { return this.scriptBehindFindURL; }
            set { this.scriptBehindFindURL = value; }
        }

        /// <summary>
        /// Returns the same EntityParams object that every wrapper method passes to GeneralEntity,
        /// so changes made through it affect later calls.
        /// </summary>
        public EntityParams EntityParams
        {
            get { return this.ep; }
        }

        public string EntityCaption
        {
            // An empty or null caption falls back to the enum name, for example "User".
            get { return (this.entityCaption == null || this.entityCaption == string.Empty ? this.EntityType.ToString() : this.entityCaption); }
        }
        #endregion Properties

		#region Variables

		/// <summary>
		/// Built once in the constructor and shared by every GeneralEntity this object creates.
		/// </summary>
		private EntityParams ep;

		private enEntities entityType;
        private enTemplateType templateType;
        private enEntityLevel entityLevel;
        private string scriptBehindMultiURL;
		private string scriptBehindSingleURL;
		private string scriptBehindFindURL;
		private string entityCaption;
		/// <summary>
		/// Holds the base folder passed to the constructor; after setEntityParams it also includes
		/// the entity's folder, for example "C:\site\Enterprise\User\".
		/// </summary>
		private string path;
        #endregion Variables

	}
}
