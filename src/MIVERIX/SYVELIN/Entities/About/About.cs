/*
 * Sets up the About entity as simulated with no save procedure, and builds its single-item legend
 * from the legend XML at the configured URL. The legend gets the document from getDocFixed and an
 * empty Data element added under its root. Extended data comes from a stored procedure keyed by
 * session and id.
 */
using System.Data.SqlClient;
using System.IO;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.Data;
using MIVERIX.Operational.Common;

namespace MIVERIX.SYVELIN.Entities.About
{
    public class About : Entity
    {
        public About(EntityParams ep)
            : base(ep)
        {
            _entity = enEntities.About;
            stp_getEntity = "stp_";
            stp_getEntityExt = "";
            stp_saveEntity = "";
            entityName = "About";
            simulated = true;
        }

        public override XmlDocument getLegendSingle()
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(m_ep.LegendSingleUrl);

            XmlDocument xDocFixed = this.getDocFixed();

            // ImportNode makes a deep copy owned by doc, because a node from another XmlDocument
            // cannot be appended directly.
            doc.DocumentElement.AppendChild(doc.ImportNode(xDocFixed.DocumentElement, true));
            doc.DocumentElement.AppendChild(doc.CreateElement("Data"));

            return doc;
        }

        public override Stream getEntityExtended(int entityId)
        {
            string strSPName = "stp_getUserSettingsExt";
            SqlParameter[] arParms = new SqlParameter[2];

            // The session key and entity id are the only two parameters, and the procedure's
            // result is returned as a stream.
            arParms[0] = SQLDal.makeParam("@sessionKey", System.Data.SqlDbType.UniqueIdentifier, m_ep.SessionKey);
            arParms[1] = SQLDal.makeParam("@id", System.Data.SqlDbType.Int, entityId);
            return SQLDal.execSPRetStream(strSPName, arParms);
        }

   }
}
