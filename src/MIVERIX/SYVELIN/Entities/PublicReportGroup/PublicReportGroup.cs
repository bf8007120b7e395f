/*
 * Points the shared Entity base at the public report group procedures and saves posted XML through
 * the save procedure with a fixed user id of -1, where PrivateReportGroup sends 0. Both
 * constructors run the same field setup after the base constructor. save parses the stream, takes
 * one element and returns the procedure's scalar result.
 */
using System;
using System.IO;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using System.Data;
using System.Data.SqlClient;
using MIVERIX.Data;


namespace MIVERIX.SYVELIN.Entities.PublicReportGroup
{
    /// <summary>
    /// Same save procedure as PrivateReportGroup but with its own list, detail and uniqueness
    /// procedures.
    /// </summary>
    public class PublicReportGroup:Entity
    {
        public PublicReportGroup(EntityParams ep) : base(ep)
        {
            CommonConstructure();
        }

        public PublicReportGroup(Guid sessionKey)
            : base(sessionKey)
        {
            CommonConstructure();
        }        
        private void CommonConstructure()
        {
            _entity = enEntities.PublicReportGroup;
            stp_getEntity = "stp_getReportGroups";
            stp_getEntityExt = "stp_getReportGroupExt";
            stp_saveEntity = "stp_saveReportGroup";
            stp_IsUnique = "stp_PublicReportGroupEntityUnique";
            entityName = "PublicReportGroup";
            uniqueEntityName = "PublicReportGroups";
            simulated = false;
        }
        public override object save(Stream stream)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // Clearing the resolver keeps Load from fetching external references such as a DTD.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(stream);
            // If the root has no children, elem is null and OuterXml throws. A comment or text
            // node in the first position makes the cast throw.
            XmlElement elem = (XmlElement)xmlDoc.DocumentElement.FirstChild;
            // The same first-child rule as the base save applies.
            return SQLDal.execSPRetScalar(stp_saveEntity,
                                          SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                          SQLDal.makeParam("@userId", SqlDbType.Int, -1),
                                          SQLDal.makeParam("@xml", SqlDbType.NText, elem.OuterXml));
        }
    }
}
