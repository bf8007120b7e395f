/*
 * Defines the entity kinds and a base class that turns XML requests into stored-procedure calls
 * through SQLDal, returning results as streams, XML documents or scalars. Subclass constructors
 * assign the procedure names and entity names, and the base methods for listing, extended read,
 * save, delete, validation and uniqueness read only those fields and the shared EntityParams,
 * whose session key goes with the calls. The legend methods merge an XML template, the fixed-data
 * document and an empty Data element, which getLegendSingleExtended later fills with the entity's
 * extended record. The static getEntity factory picks the subclass from EntityParams.EntityType.
 */
using System;
using System.IO;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using MIVERIX.Operational.Common;
using MIVERIX.Data;
using MIVERIX.SYVELIN.Entities.User;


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
        /// <summary>
        /// Values are distinct powers of two so they can be combined as bit flags; delete writes
        /// Status="8" literally, which is isDeleted.
        /// </summary>
        public enum enStatus
        {
            isEditable = 1,
            isUpdated = 2,
            isNew = 4,
            isDeleted = 8,			
        }
		protected enEntities _entity;
		/// <summary>
		/// Procedure names are left null here and assigned by subclass constructors; getEntity,
		/// validate, getEntityExtended, getEntityExtended2, save and delete pass them straight to
		/// SQLDal.
		/// </summary>
		protected string stp_getEntity;
		protected string stp_getEntityExt;
        protected string stp_saveEntity; 
        protected string entityName;
        protected string uniqueEntityName;
        protected bool simulated;
        /// <summary>
        /// Default uniqueness procedure for IsUniqueAttribute, which sends uniqueEntityName with it
        /// to say which entity to check.
        /// </summary>
        protected string	stp_IsUnique = "stp_entityUnique";
        protected string    stp_GenerateNewCode="stp_GenerateNewCode";
        protected EntityParams m_ep;
        protected bool enableAutomaticCodeGenerator;
        protected int defaultValue;
        protected int seed=1;
        protected int CodeLength=5;
        protected char PaddingChar='0';
        protected int PaddingDirection;
        protected bool generateCodeAtDistrictLevel=true;      

        public Entity(Guid sessionKey)
        {
            m_ep = new EntityParams();
            m_ep.SessionKey = sessionKey;
            _entity = enEntities.None;
        }
        public Entity(Guid sessionKey, string path)
        {
            m_ep = new EntityParams();
            m_ep.SessionKey = sessionKey;
            _entity = enEntities.None;
        }
        /// <summary>
        /// Keeps the caller's EntityParams object itself, so later changes made through either
        /// reference are seen by both; _entity starts from ep.EntityType and subclass constructors
        /// then overwrite it.
        /// </summary>
        public Entity(EntityParams ep)
        {
            m_ep = ep;
            m_ep.SessionKey = ep.SessionKey;
            _entity = ep.EntityType;
        }
        /// <summary>
        /// Loads the multi-row legend template and makes sure its root has a Fixed child, creating
        /// one when absent. It then deep-imports the whole fixed-data document under that child and
        /// appends an empty Data element for the caller to fill.
        /// </summary>
        public virtual XmlDocument getLegendMulti()
        {
            XmlDocument xmldoc= new XmlDocument();
            xmldoc.Load(m_ep.LegendMultiUrl);
           
            XmlDocument docFixed = getDocFixed();
            XmlNode elemFixed = xmldoc.SelectSingleNode("*/Fixed");
            if (elemFixed == null)
            {
                elemFixed = xmldoc.DocumentElement.AppendChild(xmldoc.CreateElement("Fixed"));
            }
           
            // ImportNode is required because a node owned by docFixed cannot be appended to
            // another document directly.
            elemFixed.AppendChild(xmldoc.ImportNode(docFixed.DocumentElement, true));

            xmldoc.DocumentElement.AppendChild(xmldoc.CreateElement("Data"));
            return xmldoc;
        }
        /// <summary>
        /// Same merge as getLegendMulti but on the single-record template; getLegendSingleExtended
        /// relies on the Data element added at the end.
        /// </summary>
        public virtual XmlDocument getLegendSingle()
        {
            XmlDocument legendSingleDoc = new XmlDocument();
            legendSingleDoc.Load(m_ep.LegendSingleUrl);
            XmlDocument fixedDoc = getDocFixed();
            XmlNode elemFixed = legendSingleDoc.SelectSingleNode("*/Fixed");
            if (elemFixed == null)
            {
                elemFixed = legendSingleDoc.DocumentElement.AppendChild(legendSingleDoc.CreateElement("Fixed"));
            }

            elemFixed.AppendChild(legendSingleDoc.ImportNode(fixedDoc.DocumentElement, true));

            legendSingleDoc.DocumentElement.AppendChild(legendSingleDoc.CreateElement("Data"));
            return legendSingleDoc;
            
        }
        /// <summary>
        /// These overloads all funnel into getEntity(Guid, Stream); a null stream means the first
        /// page with no sort or filter.
        /// </summary>
        public Stream getEntity()
        {
            return getEntity((Stream)null);
        }
        public Stream getEntity(Stream stream)
        {
            return getEntity(m_ep.SessionKey, stream);
        }
        public Stream getEntity(Guid sessionKey)
        {
            return getEntity(sessionKey, null);
        }
        public Stream   getEntity(Stream stream,int SiteId)
        {
            return getEntity(m_ep.SessionKey, stream);
        }
        public virtual Stream getEntity(Guid sessionKey, Stream stream)
        {
            
            if (stream == null)
            {
                  return SQLDal.execSPRetStream(stp_getEntity,
                                                   SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey),
                                                   SQLDal.makeParam("@pageDirection",SqlDbType.Int,0),
                                                   SQLDal.makeParam("@lastRecord", SqlDbType.Int,0));
            
            }

            XmlDocument xmlRequest = new XmlDocument();
            // Clearing XmlResolver stops the loader from fetching external DTDs or entities
            // referenced by the incoming XML.
            xmlRequest.XmlResolver = null;
            xmlRequest.Load(stream);
            XmlElement rootNodeRequest = xmlRequest.DocumentElement;

            XmlElement elemFilter = (XmlElement)rootNodeRequest.SelectSingleNode("Filter");

            // Example: a root with lastRecord="40" pageDirection="1" sends @lastRecord 40 and
            // @pageDirection 1; with neither attribute both are 0.
            int lastRecord = rootNodeRequest.GetAttribute("lastRecord") != string.Empty ? Convert.ToInt32(rootNodeRequest.GetAttribute("lastRecord")) : 0;

            if (elemFilter == null)
            {
              return SQLDal.execSPRetStream(stp_getEntity,
                                               SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey),
                                               SQLDal.makeParam("@pageDirection", SqlDbType.Int, rootNodeRequest.GetAttribute("pageDirection") != string.Empty ? Convert.ToInt32(rootNodeRequest.GetAttribute("pageDirection")) : 0),
                                               SQLDal.makeParam("@lastRecord", SqlDbType.Int, lastRecord),
                                               SQLDal.makeParam("@sortBy", SqlDbType.NVarChar, rootNodeRequest.GetAttribute("SortField")),
                                               SQLDal.makeParam("@direction", SqlDbType.NVarChar, rootNodeRequest.GetAttribute("SortDir")));
            }



            else
            {
                int pageDir = rootNodeRequest.GetAttribute("pageDirection") != string.Empty ? Convert.ToInt32(rootNodeRequest.GetAttribute("pageDirection")) : 0;
                return SQLDal.execSPRetStream(stp_getEntity,
                                                 SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey),
                                                 SQLDal.makeParam("@pageDirection", SqlDbType.Int, pageDir),
                                                 SQLDal.makeParam("@lastRecord", SqlDbType.Int, lastRecord),
                                                 SQLDal.makeParam("@sortBy", SqlDbType.NVarChar, rootNodeRequest.GetAttribute("SortField")),
                                                 SQLDal.makeParam("@direction", SqlDbType.NVarChar, rootNodeRequest.GetAttribute("SortDir")),
                                                 SQLDal.makeParam("@xmlFilter", SqlDbType.NText, elemFilter == null ? null : elemFilter.OuterXml)
                                                 );
            }
        }
        /// <summary>
        /// Makes the same procedure call as getEntityExtended and hands the resulting stream to
        /// GF.getStreamString, so callers receive a string.
        /// </summary>
        public virtual string getEntityExtended2(int entityId)
        {                     
            //Initiate Store Procedure
            return GF.getStreamString(SQLDal.execSPRetStream(stp_getEntityExt,
                                                   SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                                   SQLDal.makeParam("@id", SqlDbType.Int, entityId))); ;
        }
        public virtual Stream getEntityExtended(int entityId)
        {

            return SQLDal.execSPRetStream(stp_getEntityExt,
                                                   SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                                   SQLDal.makeParam("@id", SqlDbType.Int, entityId));
        }
        
        /// <summary>
        /// Sends the element's OuterXml to the save procedure and discards any result; Users.save
        /// uses this path, while save(XmlDocument) returns the procedure's scalar.
        /// </summary>
        protected void save(int status, XmlNode elem)
        {
            SQLDal.execSP(stp_saveEntity,
                          SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                          SQLDal.makeParam("@xml", SqlDbType.NText, elem.OuterXml));            
        }

       

        public virtual object save(Stream stream)
        {
            XmlDocument xmlRequest = new XmlDocument();
            xmlRequest.XmlResolver = null;
            xmlRequest.Load(stream);
            return save(xmlRequest);
        }
        /// <summary>
        /// Only the root's first child is sent, so the entity element must come first. A leading
        /// comment or text node makes the cast throw InvalidCastException, and an empty root leaves
        /// elem null. The procedure's scalar is returned unchanged.
        /// </summary>
        public virtual object save(XmlDocument xmlDoc)
        {
            XmlElement elem = (XmlElement)xmlDoc.DocumentElement.FirstChild;

            return SQLDal.execSPRetScalar(stp_saveEntity,
                                          SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                          SQLDal.makeParam("@xml", SqlDbType.NText, elem.OuterXml));
        }
        /// <summary>
        /// Deletion goes through the save procedure with a lone element named by entityName:
        /// entityName "User" and UID 12 give &lt;User Id="12" Status="8"/&gt;, where 8 matches
        /// enStatus.isDeleted. entityName must be a valid XML name or LoadXml throws.
        /// </summary>
        public virtual object delete(Stream stream, int UID)
        {
            
            
            XmlDocument xmlDoc= new XmlDocument();
            string xmlString = String.Format("<{0} Id=\"{1}\" Status=\"8\"/>", entityName, UID);
            xmlDoc.LoadXml(xmlString);

            XmlElement elem = xmlDoc.DocumentElement;

            return SQLDal.execSPRetScalar(stp_saveEntity,
                                          SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                          SQLDal.makeParam("@xml", SqlDbType.NText, elem.OuterXml));
        }
        /// <summary>
        /// Static check that needs no instance; every argument goes to stp_validate and its scalar
        /// comes back unchanged.
        /// </summary>
        public static object validate(Guid sessionKey, string entityName, string name, int siteId, string value)
        {

            return SQLDal.execSPRetScalar("stp_validate",
                                          SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey),
                                          SQLDal.makeParam("@entityName", SqlDbType.NVarChar, entityName),
                                          SQLDal.makeParam("@name", SqlDbType.NVarChar, name),
                                          SQLDal.makeParam("@siteId", SqlDbType.Int, siteId),
                                          SQLDal.makeParam("@value", SqlDbType.NVarChar, value));
        }

        
        public virtual Stream validate(int siteId,string Filter)    
        {       
              XmlDocument xmlDocFilter = new XmlDocument();
          
              xmlDocFilter.LoadXml(Filter);
            
            return SQLDal.execSPRetStream(stp_getEntity,
                                   SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                   SQLDal.makeParam("@pageDirection", SqlDbType.Int, 0),
                                   SQLDal.makeParam("@lastRecord", SqlDbType.Int, 0),
                                   SQLDal.makeParam("@sortBy", SqlDbType.NVarChar, null),
                                   SQLDal.makeParam("@direction", SqlDbType.NVarChar, null),
                                   SQLDal.makeParam("@xmlFilter", SqlDbType.NText, xmlDocFilter.OuterXml)
                                   );
        }

        /// <summary>
        /// Appends Attribute conditions (DataType 1, ValueOp 2, as in the other validate overloads)
        /// to the caller's filter root. When the root carries IdFieldName, a second condition on
        /// that field and IdFieldValue is added. For example, a root with IdFieldName="Id"
        /// IdFieldValue="7", name "Code" and value "A1" yields two Attribute children, Code=A1 and
        /// Id=7. Values set through SetAttribute are escaped when serialized.
        /// </summary>
        public virtual Stream validate(string name, int siteId, string value, string Filter)
        {
           
            XmlDocument xmlDocAttribute;
            XmlDocument xmlDocFilter;
            xmlDocFilter = new XmlDocument();
            xmlDocFilter.LoadXml(Filter);

            if (xmlDocFilter.DocumentElement.GetAttribute("IdFieldName")!=string.Empty)
            {
                XmlElement elemAttribute = xmlDocFilter.CreateElement("Attribute");
                    elemAttribute.SetAttribute("FieldName", name);
                    elemAttribute.SetAttribute("Value", value);
                    elemAttribute.SetAttribute("DataType", "1");
                    elemAttribute.SetAttribute("ValueOp", "2");

                XmlElement elemAttribute2 = xmlDocFilter.CreateElement("Attribute");
                elemAttribute2.SetAttribute("FieldName", xmlDocFilter.DocumentElement.GetAttribute("IdFieldName"));
                elemAttribute2.SetAttribute("Value", xmlDocFilter.DocumentElement.GetAttribute("IdFieldValue"));
                elemAttribute2.SetAttribute("DataType", "1");
                elemAttribute2.SetAttribute("ValueOp", "2");

                xmlDocFilter.DocumentElement.AppendChild(elemAttribute);
                xmlDocFilter.DocumentElement.AppendChild(elemAttribute2);
                xmlDocAttribute = xmlDocFilter;
            }
            else
            {
                XmlElement elemAttribute;
                elemAttribute = xmlDocFilter.CreateElement("Attribute");
                elemAttribute.SetAttribute("FieldName", name);
                elemAttribute.SetAttribute("Value", value);
                elemAttribute.SetAttribute("DataType", "1");
                elemAttribute.SetAttribute("ValueOp", "2");

                xmlDocFilter.DocumentElement.AppendChild(elemAttribute);
                xmlDocAttribute = xmlDocFilter;
            }
     

           
            
            return SQLDal.execSPRetStream(stp_getEntity,
                                       SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                       SQLDal.makeParam("@pageDirection", SqlDbType.Int, 0),
                                       SQLDal.makeParam("@lastRecord", SqlDbType.Int, 0),
                                       SQLDal.makeParam("@sortBy", SqlDbType.NVarChar, null),
                                       SQLDal.makeParam("@direction", SqlDbType.NVarChar, null),
                                       SQLDal.makeParam("@xmlFilter", SqlDbType.NText, xmlDocAttribute.OuterXml)
                                       );
        }

        public virtual Stream validate(string name, int siteId, string value)
        {
            XmlDocument xmlDocAttribute = new XmlDocument();

            // Escape turns quotes, ampersands and angle brackets in name and value into entities
            // so the formatted string stays well-formed XML.
            xmlDocAttribute.LoadXml(String.Format("<Filter><Attribute FieldName=\"{0}\"  Value=\"{1}\" DataType=\"1\" ValueOp=\"2\"/></Filter>", System.Security.SecurityElement.Escape(name), System.Security.SecurityElement.Escape(value)));



                return SQLDal.execSPRetStream(stp_getEntity,
                                       SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                       SQLDal.makeParam("@pageDirection", SqlDbType.Int, 0),
                                       SQLDal.makeParam("@lastRecord", SqlDbType.Int, 0),
                                       SQLDal.makeParam("@sortBy", SqlDbType.NVarChar, null),
                                       SQLDal.makeParam("@direction", SqlDbType.NVarChar, null),
                                       SQLDal.makeParam("@xmlFilter", SqlDbType.NText, xmlDocAttribute.OuterXml)
                                       );
         
        }
        /// <summary>
        /// Forwards with siteId 0.
        /// </summary>
        public virtual Stream validate(string name, string value)
        {
            return validate(name, 0, value);
        }

        /// <summary>
        /// Loads the document from FixedDataUrl again on each call; both legend methods import its
        /// root.
        /// </summary>
        public XmlDocument getDocFixed()
        {
            XmlDocument fixedDoc = new XmlDocument();
            fixedDoc.Load(m_ep.FixedDataUrl);
            return fixedDoc;               
        }
        /// <summary>
        /// Factory keyed on ep.EntityType. None, SystemParamter, Simulation and any value without a
        /// case return null, so callers must check for null.
        /// </summary>
        public static IEntity getEntity(EntityParams ep)
        {
            switch (ep.EntityType)
            {
                case enEntities.User:
                    return new Users(ep);
                case enEntities.UserSettings:
                    return new UserSettings.UserSettings(ep);

                case enEntities.About:
                    return new About.About(ep);
                case enEntities.Profile:
                    return new Profile.Profile(ep);
                case enEntities.DataSource:
                    return new DataSource.DataSource(ep);
                case enEntities.PublicReportGroup:
                    return new PublicReportGroup.PublicReportGroup(ep);
                case enEntities.PublicReport:
                    return new PublicReport.PublicReport(ep);
                case enEntities.PrivateReportGroup:
                    return new PrivateReportGroup.PrivateReportGroup(ep);

                case enEntities.PrivateReport:
                    return new PrivateReport.PrivateReport(ep);
            }
            return null;
        }
    

        public bool Simulated
        {
            get { return simulated; }
        }

        /// <summary>
        /// A simulated entity reports unique without reading the stream or touching the database.
        /// Otherwise the whole request root goes to the uniqueness procedure: a scalar of 0 means
        /// unique and any other integer means not. A scalar that is not a boxed int makes the cast
        /// throw.
        /// </summary>
        public virtual bool IsUniqueAttribute(Stream stream)
        {
           if (simulated)
           {
                return true;
           }

            XmlDocument xmlRequest = new XmlDocument();
            xmlRequest.XmlResolver = null;
            xmlRequest.Load(stream);
            XmlElement rootNodeRequest = xmlRequest.DocumentElement;


                int result = (int)SQLDal.execSPRetScalar(stp_IsUnique,
                                                 SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                                 SQLDal.makeParam("@entity", SqlDbType.VarChar, uniqueEntityName),
                                                 SQLDal.makeParam("@xml", SqlDbType.NText, rootNodeRequest.OuterXml));
                if (result != 0)
                {
                    return false;
                }
                else
            
            return true;
        }

        //IEntity Members
        public string Name
        {
            // entityName is also the element name that delete builds, so it must be a valid XML
            // name.
            set { entityName = value; }
            get { return entityName; }
        }

        public string UniqueName
        {
            // uniqueEntityName is the @entity value that IsUniqueAttribute sends.
            set { uniqueEntityName = value; }
            get { return uniqueEntityName; }
        }

        /// <summary>
        /// Fills the single legend's Data element with the entity's extended record by loading the
        /// extended stream and deep-importing its root. SelectSingleNode returns the first matching
        /// Data child, which is the one getLegendSingle appended only when the template has no Data
        /// element of its own.
        /// </summary>
        public virtual XmlDocument getLegendSingleExtended(int entityId)
        {
            XmlDocument doc = this.getLegendSingle();

            XmlNode nDataNode = doc.SelectSingleNode("*/Data");

            XmlDocument xEnitity = new XmlDocument();
            xEnitity.Load(this.getEntityExtended(entityId));
            nDataNode.AppendChild(doc.ImportNode(xEnitity.DocumentElement, true));
            return doc;
        }

        /// <summary>
        /// Builds a database-qualified procedure name from SP_DB, with the character at index 12
        /// acting as a marker. For "stp_abcdefgh2Proc" that character is '2', giving SP_DB +
        /// ".dbo.Proc", and any other character gives SP_DB + spName. Names shorter than 13
        /// characters make Substring throw, and the catch returns them unprefixed; an empty name
        /// returns null.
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
        /// Reads a request whose root may hold Filter and Grid wrappers and an Id attribute. The
        /// first child node of each wrapper is taken and must be an element or the cast throws.
        /// Missing wrappers give null and a missing Id gives 0, and all three are forwarded to the
        /// three-argument overload.
        /// </summary>
        protected SqlParameter[] procParams(Stream stream)
        {
            XmlDocument xInDoc = new XmlDocument();
            xInDoc.XmlResolver = null;
            xInDoc.Load(stream);

            XmlElement aElement = xInDoc.DocumentElement;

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

        /// <summary>
        /// Wraps a fixed Message document, Number 0 for success and -1 for failure, into a stream
        /// through GF.getDocumentStream.
        /// </summary>
        protected Stream getSingleActionResult(bool Rc)
        {
            XmlDocument doc = new XmlDocument();
            if (Rc)
                doc.LoadXml("<Message Description='Successful' Number='0'/>");
            else
                doc.LoadXml("<Message Description='Failed' Number='-1'/>");
            return GF.getDocumentStream(doc);
        }

        protected Stream getAllSiteReport()
        {
            return null;
        }

        protected Stream getAllReportsGroupedBySiteName()
        {
            return null;
        }

    }
}
