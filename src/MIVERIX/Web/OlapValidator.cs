/*
 * Upgrades an OLAP view document in place to the current OLAP version, using the same step loop as
 * the other validators. Version 1 replaces a root HiddenDimensions list with Dimension entries
 * under Params/Dimensions marked Hidden="1", then records Version="1".
 */
using System;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Entities.Presentation;
using MIVERIX.SYVELIN.Entities.DataSource;
using MIVERIX.SYVELIN.Entities.DataSource.Cube.DSServices;
using MIVERIX.SYVELIN.Entities.DataSource.Cube.MdxExpressions;
using MIVERIX.SYVELIN.Exceptions;
using MIVERIX.SYVELIN.Analysis;
using MIVERIX.Operational.Authorisation;
using System.Xml;
using System.Xml.Xsl;

namespace MIVERIX.Web
{
    public struct OlapValidator
    {
        public static void Validate(XmlDocument docData)
        {
            // Read before the try, so a non-numeric Version throws to the caller; errors inside
            // the step are discarded.
            int presVersion = UIVersions.getReportVersion(docData);
            try
            {
                for (; presVersion < UIVersions.OlapVersion; presVersion++)
                {
                    switch (presVersion)
                    {
                        case 0: genrate_V1(docData); break;
                    }
                }
            }
            catch (Exception e) { }
        }
        public static void genrate_V1(XmlDocument docData)
        {
            // The [*] predicate matches only a HiddenDimensions element that has at least one
            // child element; an empty one is left in place.
            XmlNode filterNode = docData.DocumentElement.SelectSingleNode("HiddenDimensions[*]");
            if (filterNode!=null){
                XmlNode paramsNode = docData.DocumentElement.SelectSingleNode("Params");
                if (paramsNode==null) paramsNode = docData.DocumentElement.AppendChild(docData.CreateElement("Params"));
                XmlNode dimNode = paramsNode.SelectSingleNode("Dimensions");
                // Hidden dimensions are copied only when Dimensions does not exist yet; otherwise
                // they are dropped along with HiddenDimensions below.
                if (dimNode == null)
                {
                    dimNode = paramsNode.AppendChild(docData.CreateElement("Dimensions"));
                    XmlNodeList lst = filterNode.SelectNodes("Dimension");
                    XmlElement clone;
                    foreach (XmlElement e in lst) {
                        // A shallow clone keeps the Dimension's attributes but not its children.
                        clone = (XmlElement)e.CloneNode(false);
                        clone.SetAttribute("Hidden", "1");
                        dimNode.AppendChild(clone);
                    }
                }
                docData.DocumentElement.RemoveChild(filterNode);
            }
            docData.DocumentElement.SetAttribute("Version", "1");
        }
    }
}
