/*
 * Applies conditional rules written inside a screen's XML document back onto that same document,
 * setting attributes on or removing nodes of the screen markup. Parse reads the "Rules" element
 * under the root and any debug settings on it, finds the "Screen" and "Data" elements, and hands
 * the rules to InternalParse. For each rule, RolesVerified checks its "if" conditions against
 * WC_ScreenEntity members or against attributes found under the Data element. When they all hold,
 * ApplayThen edits nodes under the Screen element in place. The XmlDocument given to the
 * constructor is the one modified and returned, and malformed rules raise exceptions.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml;
using MIVERIX.SYVELIN.Entities;
namespace MIVERIX.Web.TemplatesServer
{
    /// <summary>
    /// This class used to parse the screen to accessibility in mind
    /// Cases are written in Xml in the screen it self
    /// </summary>
    public class AccessabilityParser
    {
        //debug flag if true ,saving parsed xml to file 
        private bool m_debug = false;
        //the file name in wich the first xml sould be writen to
        private string m_sPreviousPath = "";
        // the file name in wich the results xml sould be writen to
        private string m_sAfterPath = "";
        /// <summary>
        /// Set by Parse to the root element, and only when that root is named "Screen"; every Then
        /// XPath is evaluated relative to it.
        /// </summary>
        private XmlElement m_xmlLegand;
        /// <summary>
        /// First "Data" element anywhere in the document; Xpath conditions are evaluated relative
        /// to it.
        /// </summary>
        private XmlElement m_xmlData;
        private XmlDocument m_DocData;
        WC_ScreenEntity m_ScreenEntity;
        /// <summary>
        /// Parser Constructor
        /// </summary>
        /// <param name="ScreenEntity">Screen Entity , the screen will be parsed accordingly</param>
        /// <param name="DocData">xml Document representing the screen</param>
        public AccessabilityParser(WC_ScreenEntity ScreenEntity,XmlDocument DocData)
        {
            // Stored by reference, so Parse edits the caller's document rather than a copy.
            m_DocData = DocData;
            m_ScreenEntity = ScreenEntity;
        }
        /// <summary>
        /// Parse the screen according to the cases in the xml
        /// </summary>
        /// <returns>xml Document after parsing</returns>
        public XmlDocument Parse()
        {
            string sDebug = "";
            // With no document, no root or no Rules element, the input is returned unchanged.
            if (m_DocData != null)
            {
                
                if (m_DocData.DocumentElement != null)
                {
                    XmlElement xmlRule = (XmlElement)m_DocData.DocumentElement.SelectSingleNode("Rules");
                    if (xmlRule != null)
                    {
                        sDebug = xmlRule.GetAttribute("Debug");
                        if (sDebug != "")
                        {
                            // Only "1" turns debugging on; any other non-empty value turns it off,
                            // and a missing attribute keeps the default of false.
                            m_debug = sDebug == "1";
                        }
                        if (m_debug)
                        {
                            sDebug = xmlRule.GetAttribute("PreviousPath");
                            if (sDebug != "")
                            {
                                m_sPreviousPath = sDebug;
                            }
                            sDebug = xmlRule.GetAttribute("AfterPath");
                            if (sDebug != "")
                            {
                                m_sAfterPath = sDebug;
                            }
                        }
                        // "Screen" is evaluated from the document node, so it matches only the
                        // document element itself, not a deeper Screen element.
                        m_xmlLegand = (XmlElement)m_DocData.SelectSingleNode("Screen");
                        m_xmlData = (XmlElement)m_DocData.SelectSingleNode("//Data");
                        if (m_debug && m_sPreviousPath != "")
                        {
                            // Writes the snapshot before any rule runs, so it can be compared with
                            // the AfterPath file.
                            m_DocData.Save(m_sPreviousPath);
                        }
                        // The Screen and Data elements must be located before this call, because
                        // the condition and action steps query them.
                        InternalParse(xmlRule);
                       
                        if (m_debug && m_sAfterPath != "")
                        {
                            m_DocData.Save(m_sAfterPath);
                        }
                    }

                }
            }
            return m_DocData;
        }
        /// <summary>
        /// Internal parse according the rule block in the xml
        /// </summary>
        /// <param name="xmlRules">Rule Block</param>
        private void InternalParse(XmlElement xmlRules)
        {
            // Rules run in document order, so each rule sees the edits made by the rules before
            // it.
            foreach (XmlElement xmlRule in xmlRules.SelectNodes("*"))
            {
                XmlNodeList xmlIfList = xmlRule.SelectNodes("if");
                XmlNodeList xmlThenList = xmlRule.SelectNodes("Then");
                // A rule with Then actions but no if conditions is still skipped, because
                // RolesVerified returns false for an empty list.
                if (xmlIfList.Count != 0 || xmlThenList.Count != 0)

                    if (RolesVerified(xmlIfList))
                    {
                        ApplayThen(xmlThenList);

                    }
            }
        }
        /// <summary>
        /// Varifing the screen meets the required if's statmenst
        /// according to the member types
        /// </summary>
        /// <param name="xmlIfs">If Block</param>
        /// <returns></returns>
        private bool RolesVerified(XmlNodeList xmlIfs)
        {
            // Starts false so that an empty condition list never verifies.
            bool bVerified = false;
            string sMemberValue, sValueToVarify, sIfType, sField;
            XmlElement xmlResult = null;
            string sResult;
            // Conditions are combined with AND: the first failing one ends the loop with false,
            // and the result is true only when the last one checked passed.
            foreach (XmlElement xmlIf in xmlIfs)
            {
                sValueToVarify = xmlIf.GetAttribute("Value");
                if (sValueToVarify == "")
                {
                    throw(new Exception(string.Format("No value in if statement {0}", xmlIf.OuterXml)));
                }
                // An Xpath attribute takes precedence, and Member is read only when Xpath is
                // absent or empty.
                sIfType = xmlIf.GetAttribute("Xpath");
                if (sIfType == "")
                {
                    string smtype = xmlIf.GetAttribute("Member");
                    if (smtype == "")
                    {
                        throw(new Exception(string.Format("Error in if statment , no if type  {0}", xmlIf.OuterXml)));
                    }
                    else
                    {
                        sMemberValue = GetMemberValue(smtype);
                        // Exact, case-sensitive text comparison; for example, Value="2" matches
                        // only when GetMemberValue returns "2".
                        if (sValueToVarify == sMemberValue)
                        {
                            bVerified = true;
                            continue;
                        }
                        else
                        {
                            bVerified = false;
                            break;
                        }
                    }
                }
                else
                {
                    sField = xmlIf.GetAttribute("Field");
                    if (sField == "")
                    {
                        throw(new Exception(string.Format("Error in if statment , no field for type Xpath: {0}", xmlIf.OuterXml)));
                    }
                    // A path with no match fails the rule rather than throwing.
                    xmlResult = (XmlElement)m_xmlData.SelectSingleNode(sIfType);
                    if (xmlResult != null)
                    {
                        // A missing attribute reads as "", which can never equal the non-empty
                        // Value, so the condition fails.
                        sResult = xmlResult.GetAttribute(sField);
                        if (sValueToVarify == sResult)
                        {
                            bVerified = true;
                        }
                        else
                        {
                            bVerified = false;
                            break;
                        }
                    }
                    else
                    {
                        bVerified = false;
                        break;
                    }
                }
            }
            return bVerified;
        }
        /// <summary>
        /// Get the value of WC_Screen entity member
        /// </summary>
        /// <param name="Member">memeber type</param>
        /// <returns>value as string</returns>
        private string GetMemberValue(string Member)
        {
            string sValueOut = "";
            // An unrecognised member name yields "", which fails the comparison because Value is
            // never empty at this point.
            switch (Member)
            {
                case "UserType":
                    sValueOut = m_ScreenEntity.UserType.ToString();
                    break;
                case "EntityLevel":
                    // Cast to int so that rules compare the numeric level, for example "3", rather
                    // than the name of the enum member.
                    sValueOut = ((int)m_ScreenEntity.EntityLevel).ToString();
                    break;
                case "WorkMode":
                    sValueOut = m_ScreenEntity.WorkMode.ToString();
                    break;
            }
            return sValueOut;
        }
        /// <summary>
        /// Preform the actions in the then xml members
        /// </summary>
        /// <param name="xmlThens">then block</param>
        private void ApplayThen(XmlNodeList xmlThens)
        {
            string sXpath,sActionType;
            XmlElement xmlResult;
            foreach (XmlElement xmlThen in xmlThens)
            {
                sXpath = xmlThen.GetAttribute("Xpath");
                if (sXpath == "")
                {
                    throw(new Exception(string.Format("Error in Then statment , no Xpath: {0}", xmlThen.OuterXml)));
                }
                // Only the first node matching the path is acted on, and a path with no match
                // stops all processing with an exception.
                xmlResult = (XmlElement)m_xmlLegand.SelectSingleNode(sXpath);
                if (xmlResult == null)
                {
                    throw(new Exception(string.Format("Error in Then statment , no resultes for Xpath: {0}", xmlThen.OuterXml)));
                }
                // A missing Action reads as "" and reaches the default case, which throws.
                sActionType = xmlThen.GetAttribute("Action");
                switch (sActionType)
                {
                    case "SetAttribute":
                        string sField = xmlThen.GetAttribute("Field");
                        if (sField == "")
                        {
                            throw(new Exception(string.Format("Error in Then statment , no target field for SetAttribute: {0}", xmlThen.OuterXml)));
                        }
                        string sValueTo =  xmlThen.GetAttribute("Value");
                        if (sField == null)
                        {
                            throw(new Exception(string.Format("Error in Then statment , no value for target field for SetAttribute: {0}", xmlThen.OuterXml)));
                        }
                        // A missing Value attribute reads as "", so the target attribute is set to
                        // an empty string.
                        xmlResult.SetAttribute(sField, sValueTo);
                        break;
                    case "RemoveNode":
                        // Detaches the matched node from its parent in the document, so later
                        // XPaths in this or later rules no longer find it.
                        xmlResult.ParentNode.RemoveChild(xmlResult);
                        break;

                    default:

                        // Throwing here leaves the edits from earlier actions and rules in the
                        // document, and the remaining rules are not applied.
                        throw(new Exception(string.Format("Error in Then statment , unsopproted action : {0}", xmlThen.OuterXml)));
                }

            }
        }
    }
}
