/*
 * Builds the XML document the OLAP viewer loads. It localizes a legend template, then appends the
 * data source list, chart templates and colour themes under its Legend. Under Data it puts either
 * blank criteria for a new report or a saved report that has been validated, filtered by
 * parameters and translated. Root attributes carry the title, mode, user type and UI settings.
 * TranslatePresentation is also applied, through GetMetaData_ForSave, to criteria that are about
 * to be saved.
 */
using System;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Entities.Dashboard;
using MIVERIX.Operational.Authorisation;

using System.Xml.Xsl;


namespace MIVERIX.Web
{
	public struct OlapviewerMetaData
	{
		public static XmlDocument GetMetaData(ReportParams reportParams)
		{
			string path = AppDomain.CurrentDomain.BaseDirectory + @"MIVERIXAnalysis\";
			int id = reportParams.ReportId;
			string mode = reportParams.ReportMode;
			string name = "Olap Editor";
			XmlDocument docData = new XmlDocument();
			docData.Load(path + @"Olap\XML\Legend_Olap.xml");
			XmlElement legend = (XmlElement)docData.SelectSingleNode("*/Legend");
			XmlElement dataRoot = (XmlElement)docData.SelectSingleNode("*/Data");
			// One XmlDocument is reloaded for each source file. Each ImportNode copies the loaded
			// root into docData before the next Load replaces it.
			XmlDocument xDoc = new XmlDocument();
			XmlDocument uLanguage = MIVERIXDictionary.GetULanguage(reportParams.UILang, reportParams.SessionKey);
			MIVERIXDictionary.LocalizeLegend(docData, uLanguage);
			MIVERIX.SYVELIN.Entities.DataSource.DataSource ds = new MIVERIX.SYVELIN.Entities.DataSource.DataSource(reportParams.SessionKey);
			xDoc.Load(ds.getEntity(reportParams.SessionKey));
			legend.AppendChild(docData.ImportNode(xDoc.DocumentElement, true));

			xDoc.Load(path + @"Assets\ChartTemplates.xml");
			legend.AppendChild(docData.ImportNode(xDoc.DocumentElement, true));

			xDoc.Load(path + @"Assets\ColorThemes.xml");
			legend.AppendChild(docData.ImportNode(xDoc.DocumentElement, true));
			// Id 0 means an unsaved report. It starts from the blank criteria file, stamped with
			// the current OLAP UI version.
			if (id == 0)
			{
				xDoc.Load(path + @"Olap\XML\Blank_Criteria_Data.xml");
				xDoc.DocumentElement.SetAttribute("Version", UIVersions.OlapVersion.ToString());
			}
			else
			{
				xDoc = null;
				MIVERIX.Web.MIVERIXAnalysis.OlapWebServer olapService = new MIVERIX.Web.MIVERIXAnalysis.OlapWebServer(reportParams.SessionKey, null, reportParams.UserInfo, reportParams.UseEnhancedSecurity);
				// Only the request mode "public" asks for the public copy of the report. Any other
				// mode, including "private", passes false.
				xDoc = olapService.GetReport(id.ToString(), mode == "public");
				OlapValidator.Validate(xDoc);
				// Parameters are applied before translation, so the slicers they add are
				// translated along with the rest of the criteria.
				if (reportParams.DocParams != null) generateCacheParameters(xDoc.DocumentElement, reportParams.DocParams);
				TranslatePresentation(xDoc.DocumentElement, uLanguage, false);
				name = xDoc.DocumentElement.GetAttribute("ReportName");
				// For a saved report, the report's own RMD replaces the request mode. The cube
				// check below and the root's RMD use that stored value.
				mode = xDoc.DocumentElement.GetAttribute("RMD");
			}

			XmlElement dataData = (XmlElement)dataRoot.AppendChild(docData.ImportNode(xDoc.DocumentElement, true));
			// In cube mode with a data source given, the title becomes the cube name, and the
			// criteria are bound to that source and cube. For example, DS "7" and Cube "Sales" set
			// Title="Sales", DataSourceId="7" and CubeName="Sales".
			if (mode == "cube")
			{
				string dsID = reportParams.DS;
				if (dsID != null && dsID != string.Empty)
				{
					string cubeName = reportParams.Cube;
					name = cubeName;
					dataData.SetAttribute("DataSourceId", dsID);
					dataData.SetAttribute("CubeName", cubeName);
				}
			}
			docData.DocumentElement.SetAttribute("Title", name);
			docData.DocumentElement.SetAttribute("UT", reportParams.UserType.ToString());
			// IA is "1" for every user type numbered below LocationManager and "0" for the rest.
			if (reportParams.UserType < (int)Account.enUserTypes.LocationManager) docData.DocumentElement.SetAttribute("IA", "1");
			else docData.DocumentElement.SetAttribute("IA", "0");
			docData.DocumentElement.SetAttribute("RID", id.ToString());
			docData.DocumentElement.SetAttribute("RMD", mode);
			docData.DocumentElement.SetAttribute("UIDir", reportParams.UIDir);
			docData.DocumentElement.SetAttribute("UIT", reportParams.UITheme);
			docData.DocumentElement.SetAttribute("UT", reportParams.UserType.ToString());
			return docData;
		}

		public static void GetMetaData_ForSave(XmlElement docData, XmlDocument docDictionary)
		{
			TranslatePresentation(docData, docDictionary, true);
		}

		public static void TranslatePresentation(XmlElement docData, XmlDocument docDictionary, bool isSave)
		{

			// A missing or unparsable setting counts as true.
			bool translatePresentations = MIVERIX.Web.Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true");


			if (translatePresentations)
			{
				XmlNode translator = MIVERIXDictionary.getTranslateNode(docDictionary, MIVERIXDictionary.TranslateType.Data);
				if (translator != null) MIVERIXDictionary.TranslateCriteria(translator, docData, isSave);
			}
		}

		/// <summary>
		/// Only parameters with a Selection, on the report's own data source and cube, are applied.
		/// They are taken in three passes: DParameters, DSDims, then FixedDimensionMembers, which
		/// also need at least one Member. When two passes name the same dimension, the later pass
		/// replaces the selection, so fixed members win.
		/// </summary>
		private static void generateCacheParameters(XmlElement dataRoot, XmlDocument xParams)
		{
			string dsID = dataRoot.GetAttribute("DataSourceId");
			string cubeName = dataRoot.GetAttribute("CubeName");
			XmlNodeList xList;

			xList = xParams.SelectNodes(string.Format(@"*/DParameters/*[Selection and @DS = ""{0}"" and @Cube = ""{1}""]", dsID, cubeName));
			foreach (XmlElement dEl in xList)
			{
				generateDimensionFilter(dataRoot, dEl.GetAttribute("DID"), dEl.GetAttribute("DName"), dEl.SelectSingleNode("Selection"));
			}
			xList = xParams.SelectNodes(string.Format(@"*/DSDims/*[Selection and @DS = ""{0}"" and @Cube = ""{1}""]", dsID, cubeName));
			foreach (XmlElement dEl in xList)
			{
				generateDimensionFilter(dataRoot, dEl.GetAttribute("DID"), dEl.GetAttribute("DName"), dEl.SelectSingleNode("Selection"));
			}
			xList = xParams.SelectNodes(string.Format(@"*/FixedDimensionMembers//Dimension[Selection/Member and @DS = ""{0}"" and @Cube = ""{1}""]", dsID, cubeName));
			foreach (XmlElement dEl in xList)
			{
				generateDimensionFilter(dataRoot, dEl.GetAttribute("UniqueName"), dEl.GetAttribute("Name"), dEl.SelectSingleNode("Selection"));
			}
		}

		private static void generateDimensionFilter(XmlNode dataRoot, string dId, string dName, XmlNode xSelection)
		{
			// The lookup covers Dimension elements one level below any child of the criteria root.
			// This includes the Slicers element, so a dimension added by an earlier call is found
			// again.
			XmlNode xDimField = dataRoot.SelectSingleNode(string.Format(@"*/Dimension[@UniqueName = ""{0}""]", dId));
			if (xDimField == null)
			{
				// A dimension that is not on the report is added as a slicer. The Slicers element
				// is created the first time one is needed.
				XmlNode slicers = dataRoot.SelectSingleNode("Slicers");
				if (slicers == null)
					slicers = dataRoot.AppendChild(dataRoot.OwnerDocument.CreateElement("Slicers"));
				xDimField = slicers.AppendChild(dataRoot.OwnerDocument.CreateElement("Dimension"));
				((XmlElement)xDimField).SetAttribute("Name", dName);
				((XmlElement)xDimField).SetAttribute("UniqueName", dId);
			}
			else
			{
				// An old Selection is dropped, so that each dimension keeps a single selection.
				XmlNode xOlap = xDimField.SelectSingleNode("Selection");
				if (xOlap != null)
					xDimField.RemoveChild(xOlap);
			}
			// The selection belongs to the parameter document, so an imported deep copy is
			// appended.
			xDimField.AppendChild(xDimField.OwnerDocument.ImportNode(xSelection, true));
		}
	}
}
