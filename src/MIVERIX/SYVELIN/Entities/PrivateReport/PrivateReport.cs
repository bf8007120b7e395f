/*
 * Sets up the PrivateReport entity and replaces saving. The incoming XML is parsed, and only the
 * first child of its root is sent as text to the save procedure together with the session key. The
 * procedure's scalar result is returned, which GeneralEntity.getSaveResult turns into the Id in
 * its message.
 */
using System.Data.SqlClient;
using System.IO;
using System.Xml;
using MIVERIX.SYVELIN.DAL;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.Data;

namespace MIVERIX.SYVELIN.Entities.PrivateReport
{
    public class PrivateReport : Entity
    {
        public PrivateReport(EntityParams ep)
            : base(ep)
        {
            CommonConstructure();
        }

        public PrivateReport(System.Guid sessionKey)
            : base(sessionKey)
        {
            CommonConstructure();
        }

        private void CommonConstructure()
        {
            _entity = enEntities.PrivateReport;
            stp_getEntity = "stp_getPrivateReports";
            stp_getEntityExt = "stp_getPrivateReportExt";
            stp_saveEntity = "stp_saveReport";
            stp_IsUnique = "stp_PrivateReportEntityUnique";
            entityName = "PrivateReport";
            uniqueEntityName = "PrivateReports";
            simulated = false;
        }

        public override object save(Stream stream)
        {
            XmlDocument doc = new XmlDocument();
            // A null XmlResolver stops the parser from fetching external resources such as DTDs
            // referenced by the input.
            doc.XmlResolver = null;
            doc.Load(stream);
            return this.save(doc);
        }

        public override object save(XmlDocument xmlDoc)
        {
            // The report is taken to be the root's first child node. If that node is whitespace or
            // a comment, the cast throws InvalidCastException.
            XmlElement xReportEntity = (XmlElement)xmlDoc.DocumentElement.FirstChild;
            
            string spName = stp_saveEntity;

            SqlParameter[] spParams = new SqlParameter[3];
            spParams[0] = SQLDal.makeParam("@sessionKey", System.Data.SqlDbType.UniqueIdentifier, m_ep.SessionKey);
            // The user id is always sent as 0, leaving the session key as the only caller
            // information.
            spParams[1] = SQLDal.makeParam("@userId", System.Data.SqlDbType.Int, 0);
            spParams[2] = SQLDal.makeParam("@xml", System.Data.SqlDbType.NText, xReportEntity.OuterXml);

            return SQLDal.execSPRetScalar(spName, spParams);
        }
    }
}
