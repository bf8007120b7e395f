/*
 * Points the shared Entity base at the public report procedures and splits saving in two.
 * save(Stream) only parses the stream, then passes the document to save(XmlDocument), which picks
 * the element and returns the save procedure's scalar result. Both constructors run the same field
 * setup after the base constructor.
 */
using System;
using System.IO;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using System.Data;
using System.Data.SqlClient;
using MIVERIX.Data;


namespace MIVERIX.SYVELIN.Entities.PublicReport
{
    public class PublicReport:Entity
    {
        public PublicReport(EntityParams ep) : base(ep)
        {
            CommonConstructure();
        }

        public PublicReport(Guid sessionKey)
            : base(sessionKey)
        {
            CommonConstructure();
        }

        private void CommonConstructure()
        {
            _entity = enEntities.PublicReport;
            stp_getEntity = "stp_getReports";
            stp_getEntityExt = "stp_getReportExt";
            stp_saveEntity = "stp_saveReport";
            stp_IsUnique = "stp_PublicReportEntityUnique";
            entityName = "PublicReport";
            uniqueEntityName = "PublicReports";
            simulated = false;
        }
        public override object save(Stream stream)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // With no resolver set, Load does not fetch external references such as a DTD.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(stream);

            return save(xmlDoc);
        }

        public override object save(XmlDocument xmlDoc)
        {
            // A root without children gives null here, so OuterXml below throws. A first child
            // that is not an element makes the cast throw. Callers passing an already parsed
            // document meet the same rule.
            XmlElement elem = (XmlElement)xmlDoc.DocumentElement.FirstChild;

            return SQLDal.execSPRetScalar(stp_saveEntity,
                                          SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, m_ep.SessionKey),
                                          SQLDal.makeParam("@userId", SqlDbType.Int, -1),
                                          SQLDal.makeParam("@xml", SqlDbType.NText, elem.OuterXml));
        }
    }
}
