#region Imports

using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Xml;

using MIVERIX.SYVELIN.DAL;
using MIVERIX.SYVELIN.Entities.About;
using MIVERIX.SYVELIN.Entities.DataSource;
using MIVERIX.SYVELIN.Entities.PrivateReport;
using MIVERIX.SYVELIN.Entities.Profile;
using MIVERIX.Configuration;
using MIVERIX.Data;
using MIVERIX.Operational.Common;

#endregion

namespace MIVERIX.SYVELIN.Entities.Common
{
    public enum enEntities
    {
        None,
        User,
        Profile,
        UserSettings,
        About,
        DataSource,
        PublicReportGroup,
        PublicReport,
        PrivateReportGroup,
        PrivateReport,
        SystemParamter,
        /// <summary>
        /// An explicit value keeps it apart from the sequential entity codes 0 to 10 that are sent
        /// to procedures as integers.
        /// </summary>
        Simulation = 1000
    }

    public enum enEntityLevel
    {
        Administartor,
        User
    }

    public enum enValidateType
    {
        Code,
        Name
    }

    public enum enEntityType
    {
        None,
        Profile,
        User
    }

    public enum enTemplateType
    {
        None,
        Multi,
        Single,
        Find,
        Tree
    }

    public class Entity : IEntity
    {
        public enEntities _entity;

        protected EntityParams m_ep;
        protected string stp_getEntity;
        protected string stp_getEntityExt;
        protected string stp_saveEntity;
        protected string stp_IsUnique;
        protected string entityName;
        protected string uniqueEntityName;
        protected bool simulated;

        //IEntity Members
        public string Name
        {
            set { entityName = value; }
            get { return entityName; }
        }

        public string UniqueName
        {
            set { uniqueEntityName = value; }
            get { return uniqueEntityName; }
        }

        public bool Simulated
        {
            set { simulated = value; }
            get { return simulated; }
        }

        public Entity(EntityParams ep)
        {
            m_ep = ep;
        }

        // will be used by Tree builder framwork
        public Entity(Guid sessionKey)
        {
            // Without caller parameters, site and namespace ids come from configuration and
            // default to 1.
            m_ep = new EntityParams(sessionKey, 
                enEntityType.None, 
                enEntities.None, 
                Convert.ToInt32(ConfigurationManager.getValueWithDefault(
                    "syvelin.entities.SiteId", "1")),
                    Convert.ToInt32(
                    ConfigurationManager.getValueWithDefault(
                    "syvelin.entities.UserNameSpaceId", "1"))
                    );
        }

        #region Diagnostic - Status - Code - Name - Administration

        public virtual XmlDocument getLegendMulti()
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(m_ep.LegendMultiUrl);
            return doc;
        }

        public virtual XmlDocument getLegendMultiExtended()
        {
            XmlDocument doc = this.getLegendMulti();

            XmlElement e = (XmlElement)doc.SelectSingleNode("//Filter");

            XmlDocument xFilter;

            if (e == null)
            {
                xFilter = this.getEntityPage(null);
            }
            else
            {
                XmlDocument xFilterDoc = new XmlDocument();
                xFilterDoc.LoadXml("<Action>" + e.OuterXml + "</Action>");
                xFilter = this.getEntityPage(GF.getDocumentStream(xFilterDoc));
            }
            XmlNode nDataNode = doc.SelectSingleNode("*/Data");
            nDataNode.AppendChild(doc.ImportNode(xFilter.DocumentElement, true));
            return doc;
        }

        public virtual XmlDocument getLegendSingle()
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(m_ep.LegendSingleUrl);
            return doc;
        }

        public virtual XmlDocument getLegendSingleExtended(int entityId)
        {
            XmlDocument doc = this.getLegendSingle();

            XmlNode nDataNode = doc.SelectSingleNode("*/Data");

            XmlDocument xEnitity = new XmlDocument();
            xEnitity.Load(this.getEntityExtended(entityId));
            nDataNode.AppendChild(doc.ImportNode(xEnitity.DocumentElement, true));
            return doc;
        }

        public virtual Stream getEntity(Stream stream)
        {
            XmlDocument xInDoc = new XmlDocument();
            xInDoc.Load(stream);

            // The stream is read here and again in procParams, so it must be positioned at its
            // start again or the second Load fails.
            XmlElement gridElement = (XmlElement)xInDoc.DocumentElement.SelectSingleNode("Grid");

            SqlParameter[] spParams = this.procParams(stream);

            return SQLDal.execSPRetStream(spParams, getDBSpName(stp_getEntity), gridElement, getCustomView());
            
        }

        public virtual Stream getEntityExtended(int entityId)
        {
            SqlParameter[] arParms = new SqlParameter[2];

            arParms[0] = SQLDal.makeParam("@sessionKey", System.Data.SqlDbType.UniqueIdentifier, m_ep.SessionKey);
            arParms[1] = SQLDal.makeParam("@id", System.Data.SqlDbType.Int, entityId);
            return SQLDal.execSPRetStream(stp_getEntityExt, arParms);
        }

        public virtual object save(Stream stream)
        {
            return null;
        }

        public virtual object save(XmlDocument xmlDoc)
        {
            return null;
        }

        public virtual object save(int status, XmlNode saveNode)
        {
            return null;
        }

        public virtual Stream delete(Stream stream, int entityId)
        {
            // A delete runs stp_getEntityExt with the same arguments as a fetch; with no name set
            // it returns null.
            if (stp_getEntityExt != null && stp_getEntityExt != string.Empty)
            {
                string strSPName = stp_getEntityExt;
                SqlParameter[] arParms = new SqlParameter[2];
                arParms[0] = SQLDal.makeParam("@sessionKey", System.Data.SqlDbType.UniqueIdentifier, m_ep.SessionKey);
                arParms[1] = SQLDal.makeParam("@id", System.Data.SqlDbType.Int, entityId);
                return SQLDal.execSPRetStream(strSPName, arParms);
            }
            else
            {
                return null;
            }
        }

        public virtual Stream validate(int siteId, string validateValue)
        {
            int iValidateType = 0;

            // The resolved name is written back, so each call resolves the name it resolved last
            // time.
            stp_IsUnique = getDBSpName(stp_IsUnique);

            // Substring(0, 12) throws when the resolved name has fewer than 12 characters,
            // including a null name from getDBSpName.
            string strSPName = stp_IsUnique.Substring(0, 12) == "DBRWMDN2.SYVELIN" ? "stp_validateEntity" : stp_IsUnique;

            SqlParameter[] arParms = new SqlParameter[3];
            arParms[0] = SQLDal.makeParam("@iValidateType", System.Data.SqlDbType.Int, iValidateType);
            arParms[1] = SQLDal.makeParam("@iSiteId", System.Data.SqlDbType.Int, siteId);
            arParms[2] = SQLDal.makeParam("@vValue", System.Data.SqlDbType.NVarChar, 4000, validateValue);

            return SQLDal.execSPRetStream(arParms, strSPName);
        }

        public virtual Stream validate(string validateType, int siteId, string validateValue)
        {
            int iValidateType = 0;
            // Any value other than "Name", including "Code" or null, maps to type 0.
            if (validateType == "Name")
                iValidateType = 1;

            stp_IsUnique = getDBSpName(stp_IsUnique);

            string strSPName = (stp_IsUnique.Substring(0, 12) == "DBRWMDN2.SYVELIN") ? "stp_validateEntity" : stp_IsUnique;

            SqlParameter[] arParms = new SqlParameter[5];
            arParms[0] = SQLDal.makeParam("@validateType", System.Data.SqlDbType.Int, iValidateType);
            arParms[1] = SQLDal.makeParam("@iEntityType", System.Data.SqlDbType.Int, (int)_entity);
            arParms[2] = SQLDal.makeParam("@siteId", System.Data.SqlDbType.Int, siteId);
            arParms[3] = SQLDal.makeParam("@validateValue", System.Data.SqlDbType.NVarChar, 100, validateValue);
            arParms[4] = SQLDal.makeParam("@xOut", System.Data.SqlDbType.Bit, 1, 0);

            return SQLDal.execSPRetStream(arParms, strSPName);
        }

        public virtual Stream validate(string validateType, int siteId, string validateValue, string xInputString)
        {
            int iValidateType = 0;
            if (validateType == "Name")
                iValidateType = 1;

            stp_IsUnique = getDBSpName(stp_IsUnique);

            string strSPName = (stp_IsUnique.Substring(0, 12) == "DBRWMDN2.SYVELIN") ? "stp_validateEntity" : stp_IsUnique;

            SqlParameter[] arParms = new SqlParameter[5];
            arParms[0] = SQLDal.makeParam("@validateType", System.Data.SqlDbType.Int, iValidateType);
            arParms[1] = SQLDal.makeParam("@iEntityType", System.Data.SqlDbType.Int, (int)(_entity));
            arParms[2] = SQLDal.makeParam("@iSiteId", System.Data.SqlDbType.Int, siteId);
            arParms[3] = SQLDal.makeParam("@validateValue", System.Data.SqlDbType.NVarChar, 4000, validateValue);
            arParms[4] = SQLDal.makeParam("@xInputString", System.Data.SqlDbType.NText, 20000, xInputString);
            return SQLDal.execSPRetStream(arParms, strSPName);
        }

        #endregion

        /// <summary>
        /// An empty name gives null. When character 12 is '2', the SP_DB prefix is followed by
        /// ".dbo." and the rest from index 13; otherwise SP_DB is prepended to the whole name.
        /// Shorter names come back unprefixed.
        /// </summary>
        protected string getDBSpName(string spName)
        {
            if (spName == string.Empty) return null;
            try
            {
                return m_ep.SP_DB + (spName.Substring(12, 1) == "2" ? ".dbo." + spName.Substring(13) : spName);
            }
            catch(ArgumentOutOfRangeException e)
            {
                return spName;
            }
            
        }
        /// <summary>
        /// Reads the Action document: the first child of Filter and of Grid become XML parameters,
        /// and the optional Id attribute becomes the entity id, 0 when missing.
        /// </summary>
        protected SqlParameter[] procParams(Stream stream)
        {
            XmlDocument xInDoc = new XmlDocument();
            xInDoc.Load(stream);

            XmlElement aElement = (XmlElement)xInDoc.DocumentElement;

            XmlElement fElement = (XmlElement)aElement.SelectSingleNode("Filter");
            XmlElement gElement = (XmlElement)aElement.SelectSingleNode("Grid");

            XmlElement filterElement = null;
            if (fElement != null)
                filterElement = (XmlElement)fElement.SelectSingleNode("child::node()");

            XmlElement gridElement = null;
            if (gElement != null)
                gridElement = (XmlElement)gElement.SelectSingleNode("child::node()");

            int id = 0;
            if (aElement.Attributes["Id"] != null)
                id = Convert.ToInt32(aElement.Attributes["Id"].Value);

            return procParams(filterElement, gridElement, id);
        }

        protected SqlParameter[] procParams(XmlElement filterElement, XmlElement gridElement, int entityId)
        {
            SqlParameter[] arParms = new SqlParameter[7];

            arParms[0] = SQLDal.makeParam("@sessionKey", System.Data.SqlDbType.UniqueIdentifier, m_ep.SessionKey);
            arParms[1] = SQLDal.makeParam("@entityId", System.Data.SqlDbType.Int, entityId);
            arParms[2] = SQLDal.makeParam("@entityType", System.Data.SqlDbType.Int, 0);
            arParms[3] = SQLDal.makeParam("@entityTypeId", System.Data.SqlDbType.Int, (int)_entity);
            arParms[4] = SQLDal.makeParam("@xFilter", System.Data.SqlDbType.NText, 4000, (filterElement != null ? filterElement.OuterXml : null));
            arParms[5] = SQLDal.makeParam("@xGrid", System.Data.SqlDbType.NText, 4000, (gridElement != null ? gridElement.OuterXml : null));
            arParms[6] = SQLDal.makeParam("@xAudit", System.Data.SqlDbType.Text, 4000, "");

            return arParms;
        }

        protected Stream getSingleActionResult(bool Rc)
        {
            XmlDocument doc = new XmlDocument();
            if (Rc == true)
                doc.LoadXml("<Message Description='Successful' Number='0'/>");
            else
                doc.LoadXml("<Message Description='Failed' Number='-1'/>");
            return GF.getDocumentStream(doc);
        }

        /// <summary>
        /// Builds Fixed with seven category lists; the first three hold placeholder rows with Id 0,
        /// and the rest are filled from stp_getEnums by name.
        /// </summary>
        protected XmlDocument getDocFixed()
        {
            XmlDocument doc = new XmlDocument();

            XmlElement docElement = doc.CreateElement("Fixed");

            XmlElement dummy = null;
            XmlElement PermissionCategoryElement = doc.CreateElement("PermissionCategory");
            XmlElement ProfileCategoryElement = doc.CreateElement("ProfileCategory");
            XmlElement UserFieldCategoryElement = doc.CreateElement("UserFieldCategory");
            XmlElement DeliveryTypeElement = doc.CreateElement("DeliveryType");
            XmlElement ScheduleTypeElement = doc.CreateElement("ScheduleType");
            XmlElement ScheduleLogicalOperatorElement = doc.CreateElement("ScheduleLogicalOperator");
            XmlElement ReportCategoryElement = doc.CreateElement("ReportCategory");

            dummy = doc.CreateElement("Dummy");
            dummy.SetAttribute("Id", "0");
            dummy.SetAttribute("Value", "Change");
            PermissionCategoryElement.AppendChild(dummy);
            // A clone is used because one node cannot have two parents.
            ProfileCategoryElement.AppendChild(dummy.CloneNode(true));

            dummy = doc.CreateElement("Dummy");
            dummy.SetAttribute("Id", "0");
            dummy.SetAttribute("Value", "EMAIL");
            UserFieldCategoryElement.AppendChild(dummy);

            string strSPName;

            strSPName = "dbo.stp_getEnums";
            SqlParameter[] arParams = new SqlParameter[1];
            // The one parameter array is reused; slot 0 is replaced before each call.
            arParams[0] = SQLDal.makeParam("@enumName", typeof(string), "PermissionType");
            IDataReader dr = SQLDal.execSPRetDataReader(strSPName, arParams);
            while (dr.Read())
            {
                XmlElement element = doc.CreateElement("PermissionType");
                element.SetAttribute("Id", dr["EnumId"].ToString());
                element.SetAttribute("Value", dr["EnumName"].ToString());
                PermissionCategoryElement.AppendChild(element);
            }
            dr = null;


            arParams[0] = SQLDal.makeParam("@enumName", typeof(string), "DeliveryType");
            dr = SQLDal.execSPRetDataReader(strSPName, arParams);
            while (dr.Read())
            {
                XmlElement element = doc.CreateElement("DeliveryType");
                element.SetAttribute("Id", dr["EnumId"].ToString());
                element.SetAttribute("Value", dr["EnumName"].ToString());
                DeliveryTypeElement.AppendChild(element);
            }
            dr = null;

            arParams[0] = SQLDal.makeParam("@enumName", typeof(string), "ScheduleType");
            dr = SQLDal.execSPRetDataReader(strSPName, arParams);
            while (dr.Read())
            {
                XmlElement element = doc.CreateElement("ScheduleType");
                element.SetAttribute("Id", dr["EnumId"].ToString());
                element.SetAttribute("Value", dr["EnumName"].ToString());
                ScheduleTypeElement.AppendChild(element);
            }
            dr = null;

            arParams[0] = SQLDal.makeParam("@enumName", typeof(string), "ScheduleLogicalOperator");
            dr = SQLDal.execSPRetDataReader(strSPName, arParams);
            while (dr.Read())
            {
                XmlElement element = doc.CreateElement("ScheduleLogicalOperator");
                element.SetAttribute("Id", dr["EnumId"].ToString());
                element.SetAttribute("Value", dr["EnumName"].ToString());
                ScheduleLogicalOperatorElement.AppendChild(element);
            }
            dr = null;

            arParams[0] = SQLDal.makeParam("@enumName", typeof(string), "ReportCategory");
            dr = SQLDal.execSPRetDataReader(strSPName, arParams);
            while (dr.Read())
            {
                XmlElement element = doc.CreateElement("ReportCategory");
                element.SetAttribute("Id", dr["EnumId"].ToString());
                element.SetAttribute("Value", dr["EnumName"].ToString());
                ReportCategoryElement.AppendChild(element);
            }
            dr = null;

            docElement.AppendChild(PermissionCategoryElement);
            docElement.AppendChild(ProfileCategoryElement);
            docElement.AppendChild(UserFieldCategoryElement);
            docElement.AppendChild(DeliveryTypeElement);
            docElement.AppendChild(ScheduleTypeElement);
            docElement.AppendChild(ScheduleLogicalOperatorElement);
            docElement.AppendChild(ReportCategoryElement);

            doc.AppendChild(docElement);
            return doc;
        }

        /// <summary>
        /// Only these four kinds are created; any other value gives null.
        /// </summary>
        public static IEntity getEntity(EntityParams ep)
        {
            switch (ep.MainEntity)
            {
                case enEntities.DataSource:
                    return new MIVERIX.SYVELIN.Entities.DataSource.DataSource(ep);

                case enEntities.PrivateReport:
                    return new MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport(ep);

                case enEntities.Profile:
                    return new MIVERIX.SYVELIN.Entities.Profile.Profile(ep);

                case enEntities.About:
                    return new MIVERIX.SYVELIN.Entities.About.About(ep);

                default:
                    return null;
            }
        }

        protected Stream getCustomView()
        {
            Stream InStream = null;

            // Only an entity named "report" gets a custom view; the special implementation must
            // then be non-null or ToLower throws.
            if (this.Name.ToLower() == "report")
            {
                switch (m_ep.SpecialImplementation.ToLower())
                {
                    case "allsitereports":
                        InStream = this.getAllSiteReport();
                        break;

                    case "allreportsgroupbysitename":
                        InStream = this.getAllReportsGroupedBySiteName();
                        break;

                    case "allreportsgroupbyreportcategory":
                        InStream = this.getAllReportsGroupedByReportCategory();
                        break;
                }
            }

            return InStream;
        }


        protected Stream getAllSiteReport()
        {
            return null;
        }

        protected Stream getAllReportsGroupedBySiteName()
        {
            return null;
        }

        protected Stream getAllReportsGroupedByReportCategory()
        {
            Stream InStream = SQLDal.execSPRetStream("dbo.stp_getReportCategories", null);

            XmlDocument docReportCategory = new XmlDocument();
            docReportCategory.Load(InStream);

            XmlDocument xDoc = new XmlDocument();
            xDoc.LoadXml("<Action><Filter/></Action>");

            FilterNode filter = FilterNode.getFilterNode(GF.getDocumentStream(xDoc), false);

            if (docReportCategory.DocumentElement.ChildNodes.Count > 0)
                filter.Properties["add"] = "Yes";
            else
                filter.Properties["add"] = "No";

            Stream returnStream = null;

            for (int i = 0; i < docReportCategory.DocumentElement.ChildNodes.Count; i++)
            {
                XmlDocument xCategoriesFilter = new XmlDocument();
                xCategoriesFilter.LoadXml("<Categories><Category Id='" + docReportCategory.DocumentElement.ChildNodes[i].Attributes["Id"].Value + "'/></Categories>");

                FilterNode filterNodeCategory = FilterNode.getFilterNode(GF.getDocumentStream(xCategoriesFilter), false);

                // Only the last category filter gets add="Yes".
                if (i == docReportCategory.DocumentElement.ChildNodes.Count - 1)
                {
                    filterNodeCategory.Properties["add"] = "Yes";
                }

                filter.setFilterNode(filterNodeCategory, "EntityFilter");
            }

            return returnStream;
        }

    }
}
