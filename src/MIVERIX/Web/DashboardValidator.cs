/*
 * Upgrades a dashboard XML document in place to the current dashboard version. Validate reads the
 * stored version and runs each upgrade step from there. The single step, genrate_V1, makes four
 * ordered passes: filters switch to dimension unique names, matrix settings are renamed and moved,
 * filter attributes move into their definitions, and set-item grid settings move into GridParams.
 * The step ends by writing Version="1".
 */
using System;
using System.Xml;

namespace MIVERIX.Web
{
	public struct UIVersions
	{
		/// <summary>
		/// Target version for each document kind; each Validate loop stops once a document reaches
		/// its constant.
		/// </summary>
		public const int PresentationVersion = 1;
		public const int DashboardVersion = 1;
		public const int OlapVersion = 1;
		/// <summary>
		/// A missing or empty root Version counts as 0, the shape before any upgrade. Non-numeric
		/// text makes int.Parse throw, and Validate calls this outside its try.
		/// </summary>
		public static int getReportVersion(XmlDocument doc)
		{
			string ver = doc.DocumentElement.GetAttribute("Version");
			if (ver == null || ver == string.Empty) return 0;
			return int.Parse(ver);
		}
	}

	public struct DashboardValidator
	{
		private static readonly string[] gridAttributes = { "EnablePaging", "PageSize", "FitColumnsWidth", "WrapColumnCaption", "HideCols" };

		public static void Validate(XmlDocument docData)
		{
			int dashVersion = UIVersions.getReportVersion(docData);
			try
			{
				// A document at version 0 runs case 0 once and ends at 1; a document at 1 or above
				// runs nothing. An exception ends the loop and is discarded, and any changes
				// already made are kept.
				for (; dashVersion < UIVersions.DashboardVersion; dashVersion++)
				{
					switch (dashVersion)
					{
						case 0: genrate_V1(docData); break;
					}
				}
			}
			catch (Exception) { }
		}

		public static void genrate_V1(XmlDocument docData)
		{
			string filterId, cubeName, dimensionId, uniqueName, attrValue;
			XmlNodeList lst;
			XmlNode filterDef, attributesNode;
			XmlElement gridParams, itemElement, axisAction;

			// Pass 1: display filters that name an 'Analisys' dimension by its Id are rewritten to
			// use its UniqueName. Pass 3 relies on this, because it matches definitions by
			// UniqueName.
			XmlNodeList cubesList = docData.DocumentElement.SelectNodes("Filters/Filter[@FilterType = 'Analisys']/Cubes");
			foreach (XmlElement cubesElement in cubesList)
			{
				filterId = ((XmlElement)cubesElement.ParentNode).GetAttribute("Id");
				foreach (XmlElement cubeElement in cubesElement.SelectNodes("Cube"))
				{
					cubeName = cubeElement.GetAttribute("Name");
					foreach (XmlElement dimElement in cubeElement.SelectNodes("Dimension"))
					{
						dimensionId = dimElement.GetAttribute("Id");
						uniqueName = dimElement.GetAttribute("UniqueName");
						lst = docData.DocumentElement.SelectNodes(string.Format(@"FiltersDisplay/*/Filter[@FilterId = ""{0}"" and @CubeId = ""{1}"" and @DimensionId = ""{2}""]", filterId, cubeName, dimensionId));
						foreach (XmlElement displayFilter in lst)
						{
							displayFilter.SetAttribute("DimensionId", uniqueName);
						}
						lst = docData.DocumentElement.SelectNodes(string.Format(@"DashboardItems/DashboardItem[@Type = ""FilterDisplay""]/Filters/Filter[@FilterId = ""{0}"" and @CubeId = ""{1}""  and @DimensionId = ""{2}""]", filterId, cubeName, dimensionId));
						foreach (XmlElement itemFilter in lst)
						{
							itemFilter.SetAttribute("DimensionId", uniqueName);
						}
					}
				}
			}

			lst = docData.DocumentElement.SelectNodes(@"DashboardItems/DashboardItem[@Type = ""Matrix""]/MatrixParams");
			foreach (XmlElement matrixParams in lst)
			{
				// Pass 2: the drill and zoom flags are renamed only when they are present.
				attrValue = matrixParams.GetAttribute("EnableDrill");
				if (attrValue != string.Empty)
				{
					matrixParams.RemoveAttribute("EnableDrill");
					matrixParams.SetAttribute("EnableMemberAction", attrValue);
				}
				attrValue = matrixParams.GetAttribute("EnableZoom");
				if (attrValue != string.Empty)
				{
					matrixParams.RemoveAttribute("EnableZoom");
					matrixParams.SetAttribute("EnableMemberOptions", attrValue);
				}
				// DefaultAction is always removed. Its value, or "None" if it is missing, fills
				// each axis action that is empty or "Default". Example: with no DefaultAction and
				// xAxisAction="Default", the result is xAxisAction="None".
				attrValue = matrixParams.GetAttribute("DefaultAction");
				if (attrValue == string.Empty) attrValue = "None";
				matrixParams.RemoveAttribute("DefaultAction");

				itemElement = (XmlElement)matrixParams.ParentNode;
				axisAction = (XmlElement)itemElement.SelectSingleNode("AxisAction");
				if (axisAction == null)
					axisAction = (XmlElement)itemElement.AppendChild(itemElement.OwnerDocument.CreateElement("AxisAction"));
				if (axisAction.GetAttribute("xAxisAction") == string.Empty || axisAction.GetAttribute("xAxisAction") == "Default")
					axisAction.SetAttribute("xAxisAction", attrValue);
				if (axisAction.GetAttribute("yAxisAction") == string.Empty || axisAction.GetAttribute("yAxisAction") == "Default")
					axisAction.SetAttribute("yAxisAction", attrValue);
			}

			// Pass 3: Attributes move from each display filter to its Analisys dimension
			// definition or its Parameters parameter definition. Other filter types are skipped.
			lst = docData.DocumentElement.SelectNodes("FiltersDisplay/*/Filter[Attributes/Attribute]");
			foreach (XmlElement displayFilter in lst)
			{
				filterId = displayFilter.GetAttribute("FilterId");
				switch (displayFilter.GetAttribute("FilterType"))
				{
					case "Analisys":
						filterDef = docData.DocumentElement.SelectSingleNode(string.Format(@"Filters/Filter[@FilterType = 'Analisys' and @Id = ""{0}""]/Cubes/Cube[@Name = ""{1}""]/Dimension[@UniqueName = ""{2}""]", filterId, displayFilter.GetAttribute("CubeId"), displayFilter.GetAttribute("DimensionId")));
						break;
					case "Parameters":
						filterDef = docData.DocumentElement.SelectSingleNode(string.Format(@"Filters/Filter[@FilterType='Parameters' and @Id = ""{0}""]/Parameters/Parameter[@Id = ""{1}""]", filterId, displayFilter.GetAttribute("ParameterId")));
						break;
					default:
						continue;
				}
				if (filterDef != null)
				{
					attributesNode = displayFilter.SelectSingleNode("Attributes");
					// AppendChild moves a node that is already in the document, so the Attributes
					// element leaves the display filter.
					if (attributesNode != null) filterDef.AppendChild(attributesNode);
				}
			}

			// Pass 4: non-empty grid attributes move from each Set item onto its GridParams child,
			// which is created if absent.
			lst = docData.DocumentElement.SelectNodes(@"DashboardItems/DashboardItem[@Type = ""Set""]");
			foreach (XmlElement setItem in lst)
			{
				gridParams = (XmlElement)setItem.SelectSingleNode("GridParams");
				if (gridParams == null)
					gridParams = (XmlElement)setItem.AppendChild(setItem.OwnerDocument.CreateElement("GridParams"));
				foreach (string attrName in gridAttributes)
				{
					attrValue = setItem.GetAttribute(attrName);
					if (attrValue != string.Empty)
					{
						gridParams.SetAttribute(attrName, attrValue);
						setItem.RemoveAttribute(attrName);
					}
				}
			}
			docData.DocumentElement.SetAttribute("Version", "1");
		}
	}
}
