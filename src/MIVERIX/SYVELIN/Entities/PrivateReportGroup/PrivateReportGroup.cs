/*
 * Points the shared Entity base at the private report group procedures and saves posted XML
 * through the save procedure with a fixed user id of 0. Both constructors run the same field setup
 * after the base constructor. save parses the stream, takes one element and returns the
 * procedure's scalar result.
 */
using System;
using System.IO;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using System.Data;
using System.Data.SqlClient;
using MIVERIX.Data;


namespace MIVERIX.SYVELIN.Entities.PrivateReportGroup
{
    public class PrivateReportGroup:Entity
    {
        public PrivateReportGroup(EntityParams ep) : base(ep)
        {
            CommonConstructure();
        }
        public PrivateReportGroup(Guid sessionKey)
            : base(sessionKey)
        {
            CommonConstructure();
        }  
        private void CommonConstructure()
        {
            _entity = enEntities.PrivateReportGroup;
            stp_getEntity = "stp_getPrivateReportGroups";
            stp_getEntityExt = "stp_getPrivateReportGroupExt";
            stp_saveEntity = "stp_saveReportGroup";
            stp_IsUnique = "stp_PrivateReportGroupEntityUnique";
            entityName = "PrivateReportGroup";
            uniqueEntityName = "PrivateReportGroups";
            simulated = false;
        }
        public override object save(Stream stream)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // With no resolver set, Load does not fetch external references such as a DTD.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(stream);            
            // If the root has no children, the cast yields null and OuterXml then throws. A first
            // child that is not an element, such as a comment, makes the cast itself throw.
            XmlElement elem = (XmlElement)xmlDoc.DocumentElement.FirstChild;
            // The saved element is the root's first child, as in the base save.
            return SQLDal.execSPRetScalar(stp_saveEntity,
                                          SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                          SQLDal.makeParam("@userId", SqlDbType.Int,0),
                                          SQLDal.makeParam("@xml", SqlDbType.NText, elem.OuterXml));
        }
    }
}
