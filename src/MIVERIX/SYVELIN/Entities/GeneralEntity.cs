/*
 * Acts as a facade over the entity that Entity.getEntity picks for the given parameters. Legend
 * calls pass straight through, and the extended variants add data under the legend's Data element.
 * Reads load sample XML from URLs in the parameters whenever there is no entity or it is
 * simulated. Save and delete return fixed XML message strings. Validation returns the entity's
 * result document, or an error document with Number -3 when nothing comes back.
 */
using System;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using System.IO;
using MIVERIX.SYVELIN.Entities.DataSource;
using MIVERIX.Operational.Common;
using MIVERIX.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;

namespace MIVERIX.SYVELIN.Entities
{
    /// <summary>
    /// Summary description for Entity.
    /// </summary>
    public class GeneralEntity
    {


        /// <summary>
        /// Kept so the sample-data URLs and the site id are available after construction.
        /// </summary>
        private EntityParams entityParams;
        /// <summary>
        /// May be null, and most read and write methods check for that before using it.
        /// </summary>
        private IEntity m_entity;

        public GeneralEntity(EntityParams ep)
        {
            entityParams = ep;
            m_entity = Entity.getEntity(ep);
        }

        public XmlDocument getLegendMulti()
        {
            return m_entity.getLegendMulti();
        }

        public XmlDocument getLegendMultiExtended()
        {
            XmlDocument doc = this.getLegendMulti();

            // "//Filter" matches the first Filter element anywhere in the legend. If there is one,
            // it is wrapped in an Action root and streamed to getEntityPage as the query.
            // Otherwise the page is fetched with a null stream.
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

        public XmlDocument getLegendSingle()
        {
            return m_entity.getLegendSingle();
        }

        public XmlDocument getLegendSingleExtended(int entityId)
        {
            XmlDocument doc = this.getLegendSingle();

            XmlNode nDataNode = doc.SelectSingleNode("*/Data");

            XmlDocument xEnitity = this.getEntityExtended(entityId);
            nDataNode.AppendChild(doc.ImportNode(xEnitity.DocumentElement, true));
            return doc;
        }

        public XmlDocument getEntityPage(Stream stream)
        {
            XmlDocument doc = new XmlDocument();


            // A null or simulated entity falls back to the multi-item sample file, so callers get
            // XML without touching the database.
            if (m_entity != null && !m_entity.Simulated)
            {
                doc.Load(m_entity.getEntity(stream));
            }
            else
            {
                doc.Load(entityParams.SampleDataMultiUrl);
            }
            return doc;
        }

        public XmlDocument getEntityExtended(int entityId)
        {
            XmlDocument doc = new XmlDocument();
            if (m_entity != null && !m_entity.Simulated)
            {
                doc.Load(m_entity.getEntityExtended(entityId));
            }
            else
            {
                doc.Load(entityParams.SampleDataSingleUrl);
            }
            return doc;
        }

        /// <summary>
        /// Convert.ToInt32 runs only in the non-simulated branch. "42" becomes 42, null becomes 0,
        /// and non-numeric text throws FormatException.
        /// </summary>
        public XmlDocument getEntityExtended(string sEntityId)
        {
            XmlDocument doc = new XmlDocument();
            if (m_entity != null && !m_entity.Simulated)
            {
                doc.Load(m_entity.getEntityExtended(Convert.ToInt32(sEntityId)));
            }
            else
            {
                doc.Load(entityParams.SampleDataSingleUrl);
            }
            return doc;
        }

        public string saveEntity(XmlDocument doc)
        {
            // Rc stays null when there is no entity, so the reply still reports success but
            // carries no Id.
            object Rc = null;
            if (m_entity != null)
                Rc = m_entity.save(doc);

            return this.getSaveResult(Rc);
        }

        public string saveEntity(Stream stream)
        {
            object Rc = null;
            if (m_entity != null)
                Rc = m_entity.save(stream);

            return this.getSaveResult(Rc);
        }

        /// <summary>
        /// A returned key of 17 gives "&lt;Message Description='Saved Successfully' Number='1'
        /// Id='17'/&gt;". A null or DBNull result leaves out the Id attribute. A value that cannot
        /// be converted to long throws.
        /// </summary>
        private string getSaveResult(object Rc)
        {
            if (Rc != null && Rc != DBNull.Value)
            {
                long Id = Convert.ToInt64(Rc);
                return "<Message Description='Saved Successfully' Number='1' Id='" + Id.ToString() + "'/>";
            }
            return "<Message Description='Saved Successfully' Number='1'/>";
        }

        public string deleteEntity(Stream stream, int entityId)
        {
            if (m_entity != null)
                m_entity.delete(stream, entityId);

            // This message is returned even when there is no entity and nothing was deleted.
            return "<Message Description='Deleted Successfully' Number='2'/>";
        }

        public XmlDocument validateEntity(Stream InStream)
        {
            XmlDocument xOut = new XmlDocument();
            Stream outStream;
            XmlDocument xInDoc = new XmlDocument();
            xInDoc.Load(InStream);
            // The site id and the whole input document, serialized as a string, are passed to the
            // entity.
            outStream = m_entity.validate(this.entityParams.SiteId, xInDoc.OuterXml);
            if (outStream != null)
            {
                xOut.Load(outStream);
                return xOut;
            }
            else
            {
                xOut.LoadXml("<Error Description='" + "No match found" + "' Number='-3'/>");
                return xOut;
            }
        }

        public XmlDocument validateEntity(string validateType, string validateValue, Stream InStream)
        {
            XmlDocument xOut = new XmlDocument();
            Stream outStream;
            // An empty body selects the overload that takes no XML. Reading Length throws
            // NotSupportedException on streams that cannot seek.
            if (InStream.Length == 0)
            {
                outStream = m_entity.validate(validateType, this.entityParams.SiteId, validateValue);
            }
            else
            {
                XmlDocument xInDoc = new XmlDocument();
                xInDoc.Load(InStream);
                outStream = m_entity.validate(validateType, this.entityParams.SiteId, validateValue, xInDoc.OuterXml);
            }
            if (outStream != null)
            {
                xOut.Load(outStream);
                return xOut;
            }
            else
            {
                xOut.LoadXml("<Error Description='" + "No match found" + "' Number='-3'/>");
                return xOut;
            }
        }

        public bool CheckUniqueAttribute(Stream stream)
        {
            // Returns true without reading the stream.
            return true;
        }
    }
}
