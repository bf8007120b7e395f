/*
 * Moves XML between streams, DOM documents and strings, and finds template and attribute elements
 * inside a legend document. Documents are loaded with no XML resolver, and text is converted to
 * and from bytes as ASCII. locateAttribute first finds the template through locateTemplate, then
 * searches only that template's children.
 */
using System;
using System.Text;
using System.Xml;
using System.IO;

namespace MIVERIX.Operational.Common
{
    public class GF
    {
        public GF()
        {
        }
        public static XmlDocument getStreamDom(Stream in_Stream)
        {
            XmlDocument doc = new XmlDocument();
            // With no resolver, external DTDs or entities named in the input are not fetched.
            doc.XmlResolver = null;
            doc.Load(in_Stream);
            return doc;

        }

        public static string getStreamString(Stream in_Stream)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;

            doc.Load(in_Stream);

            return doc.InnerXml;

        }
        public static Stream getDocumentStream(XmlNode d)
        {
            // InnerXml leaves out the node's own tag and keeps only its content.
            return new MemoryStream(System.Text.ASCIIEncoding.ASCII.GetBytes(d.InnerXml));
        }

        public static string convertStreamToString(Stream stream)
        {
            StringBuilder sb = new StringBuilder();
            Byte[] buffer = new Byte[1000];

            // Reading Length requires a seekable stream. Each Read takes at most 999 bytes, so a
            // 2500-byte stream is read as 999, 999 and 502 bytes.
            Int32 length = (int)stream.Length;
            Int32 nLength = 0;

            while (length > 0)
            {
                int nBytes = stream.Read(buffer, 0, 999);
                if (nBytes == 0)
                {
                    break;
                }

                nLength += nBytes;

                length -= nBytes;

                sb.Append(Encoding.ASCII.GetString(buffer, 0, nBytes));

            }
            // The caller's stream is closed here.
            stream.Close();

            return sb.ToString();
        }

        public static XmlElement locateTemplate(XmlElement xmlData, Int32 TemplateId)
        {
            // Returns the first Template at any depth under Legend/Sections of any child element,
            // or null if none matches.
            return (XmlElement)xmlData.SelectSingleNode(String.Format("*/Legend/Sections//Template[@Id = '{0}']", TemplateId));
        }
        public static XmlElement locateAttribute(XmlElement xmlData, Int32 TemplateId, Int32 AttributeId)
        {
            XmlElement templateNode = locateTemplate(xmlData, TemplateId);

            if (templateNode == null)
            {
                return null;
            }

            // Matches a direct child of any element name whose Id equals AttributeId.
            return (XmlElement)templateNode.SelectSingleNode(String.Format("./*[@Id = '{0}']", AttributeId));
        }
    }
}
