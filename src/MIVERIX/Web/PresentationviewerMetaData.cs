/*
 * Builds the presentation editor page document: a localized legend template receives either a
 * blank presentation or a stored report from OlapWebServer under its Data node, translated for
 * display, then page attributes are set on the legend root.
 */
using System;
using System.Xml;
using MIVERIX.Operational.Authorisation;
using MIVERIX.Operational.Data;
using MIVERIX.Web.MIVERIXAnalysis;

namespace MIVERIX.Web
{
	public struct PresentationviewerMetaData
	{
		/// <summary>
		/// Unlike the dashboard version, a reportId of 0 is accepted for every user type, and no
		/// lists, filters or caching are added.
		/// </summary>
		public static XmlDocument GetMetaData(ReportParams reportParams) 
		{
			string rootPath			= AppDomain.CurrentDomain.BaseDirectory;
			string path				= rootPath + "MIVERIXAnalysis\\Presentation\\";
			int reportId			= reportParams.ReportId;
			string mode				= reportParams.ReportMode;
			string title			= "Presentation Editor";

			/* LOAD LEGEND */
			XmlDocument legend		= new XmlDocument();
			// Missing template files make Load throw, and a template without Legend or Data
			// children makes the later AppendChild fail.
			legend.Load(path + "XML/Legend_Presentation.xml");
			XmlElement xlKeyNode		= (XmlElement)legend.SelectSingleNode("*/Legend");
			XmlElement xlDataNode		= (XmlElement)legend.SelectSingleNode("*/Data");

			/* LOAD DATA */
			XmlDocument data		= new XmlDocument();

			/* LOAD DICTIONARY */
			XmlDocument uLanguage = MIVERIXDictionary.GetULanguage(reportParams.UILang, reportParams.SessionKey);
			MIVERIXDictionary.LocalizeLegend(legend, uLanguage);

			if ( reportId == 0 ) // BLANK Presentation - new report
			{
				data.Load(path + "XML/Blank_Presentation_Data.xml");
				data.DocumentElement.SetAttribute("Version", "1");
			}
			else
			{
				// The report is read in public mode only when the requested mode is exactly
				// "public".
				data = new OlapWebServer(reportParams.SessionKey, null, reportParams.UserInfo, reportParams.UseEnhancedSecurity).GetReport(reportId.ToString(),  mode == "public" ); 
				PresentationValidator.Validate(data);
				TranslatePresentation(data.DocumentElement, uLanguage, false);
				title		= data.DocumentElement.GetAttribute("ReportName");
				// The stored report's name and mode override the defaults and the requested mode.
				mode	= data.DocumentElement.GetAttribute("RMD");
			}

			xlDataNode.AppendChild(legend.ImportNode(data.DocumentElement, true));

			legend.DocumentElement.SetAttribute("Title", title);
			legend.DocumentElement.SetAttribute("UT", reportParams.UserType.ToString());
            // IA is "1" for user types numerically below LocationManager, the same rule the
            // dashboard uses.
            if (reportParams.UserType < (int)Account.enUserTypes.LocationManager)
            {
                legend.DocumentElement.SetAttribute("IA", "1");
            }
            else
            {
                legend.DocumentElement.SetAttribute("IA", "0");
            }
			legend.DocumentElement.SetAttribute("RID", reportId.ToString());
			legend.DocumentElement.SetAttribute("RMD",  mode);
			legend.DocumentElement.SetAttribute("UIDir", reportParams.UIDir);
			legend.DocumentElement.SetAttribute("UIT", reportParams.UITheme);
			legend.DocumentElement.SetAttribute("UT", reportParams.UserType.ToString());

			return legend;
		}

		public static void GetMetaData_ForSave(XmlElement docData, XmlDocument docDictionary) 
		{
			TranslatePresentation(docData, docDictionary, true);
		}

        /// <summary>
        /// Only the Presentations dictionary section is used. Every element under Structure, at any
        /// depth, has its Name translated, whether or not it has one, and then ReportName on the
        /// root. The web.config switch and a missing section both skip translation.
        /// </summary>
        public static void TranslatePresentation(XmlElement docData, XmlDocument docDictionary, Boolean isSave)
        {
            Boolean doTranslate = Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true");
            if (doTranslate)
            {
                XmlNode nodeDictionary = MIVERIXDictionary.getTranslateNode(docDictionary, MIVERIXDictionary.TranslateType.Presentations);
                if (nodeDictionary != null)
                {
                    XmlNodeList xPNodes = docData.SelectNodes("Structure//*");
                    foreach (XmlElement xElem in xPNodes)
                    {
                        MIVERIXDictionary.TranslateNodeAtt(nodeDictionary, xElem, "Name", isSave);
                    }

                    MIVERIXDictionary.TranslateNodeAtt(nodeDictionary, docData, "ReportName", isSave);
                }
            }
        }
	}
}
