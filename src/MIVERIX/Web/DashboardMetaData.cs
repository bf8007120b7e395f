/*
 * Builds the XML document that drives the dashboard page. A localized legend template receives the
 * data source, chart template and colour theme lists, plus query server parameters for users whose
 * type is below LocationManager. The dashboard definition is either a blank template or a stored
 * report from OlapWebServer, and it is imported under the legend's Data node and tagged with page
 * attributes. For a stored report the server may first run its queries into a DataCache, and for
 * enhanced-security users who are not T1 its SQL query text and Parameters node go into
 * HttpRuntime.Cache under "DParams_" and "DQuery_" keys. GetPreparedCachedQuery and
 * RestoreDashboardFromCache later read those entries back by the same keys.
 */
using System;
using System.IO;
using System.Web;
using System.Xml;
using MIVERIX.Operational.Authorisation;
using MIVERIX.Operational.Data;
using MIVERIX.SYVELIN.Analysis;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Entities.DataSource;
using MIVERIX.Web.MIVERIXAnalysis;

namespace MIVERIX.Web
{
	/// <summary>
	/// Only static members are used, so the struct is never instantiated by this code. The nested
	/// DashboardCaching and DashboardFilterParameters types are reached through it.
	/// </summary>
	public struct DashboardMetaData
	{
		/// <summary>
		/// Returns the legend document, not the dashboard document: every list and the dashboard
		/// itself end up as imported copies inside it. A reportId of 0 means a new dashboard, and
		/// that case throws for user types above DistrictManager. The FilterParams string is
		/// applied to the dashboard before it is imported. DocParams filters are written onto the
		/// imported copy afterwards, so only the returned legend carries them.
		/// </summary>
		public static XmlDocument GetMetaData(ReportParams reportParams) 
		{
			// This relies on the numeric order of Account.enUserTypes: every type numerically
			// below LocationManager counts as T1. That flag decides whether server parameters are
			// listed, whether caching runs, and the value of the IA attribute.
			bool isT1User = ( reportParams.UserType < (int)Account.enUserTypes.LocationManager );
			string rootPath = AppDomain.CurrentDomain.BaseDirectory;
			int reportId = reportParams.ReportId;
			string mode = reportParams.ReportMode;
			
			string title = "Dashboard";

			string xlRoot		= "*/Legend";
			string xlData		= "*/Data";

			XmlNodeList xrData;

			/* LOAD LEGEND */
			XmlDocument legend = new XmlDocument();
			// XmlDocument.Load throws if the template file is missing, so the whole method fails
			// rather than returning a partial legend.
			legend.Load(rootPath + "MIVERIXAnalysis\\Dashboard\\XML\\Legend_Dashboard.xml");
			XmlElement xlNodeRoot		= (XmlElement)legend.SelectSingleNode(xlRoot);
			XmlElement xlNodeData		= (XmlElement)legend.SelectSingleNode(xlData);

			/* LOAD DATA */
			XmlDocument data			= new XmlDocument();

			/* LOAD DICTIONARY */
			XmlDocument uLanguage = MIVERIXDictionary.GetULanguage(reportParams.UILang, reportParams.SessionKey);
			// This runs before any list or dashboard data is imported, so it sees only the
			// template's own content.
			MIVERIXDictionary.LocalizeLegend(legend, uLanguage);

			/* GET DATA SOURCE LIST */
			DataSource dataSource = new DataSource(reportParams.SessionKey);
			// The single data document is reused: each Load replaces its previous content.
			// ImportNode is needed because a node from one XmlDocument cannot be appended to
			// another, and the deep copy stays valid after data is reloaded.
			data.Load(dataSource.getEntity(reportParams.SessionKey));
			xlNodeRoot.AppendChild(legend.ImportNode(data.DocumentElement, true));

			/* GET CHART TEMPLATE LIST */
			data.Load(rootPath + "MIVERIXAnalysis\\Assets\\ChartTemplates.xml");
			xlNodeRoot.AppendChild(legend.ImportNode(data.DocumentElement, true));

			/* GET COLOR THEME LIST */
			data.Load(rootPath + "MIVERIXAnalysis\\Assets\\ColorThemes.xml");
			xlNodeRoot.AppendChild(legend.ImportNode(data.DocumentElement, true));
			
			/* GET INSTELLIGENCE ACCESS USER SERVER PARAMETERS LIST */
			if ( isT1User )
			{
				data.Load(rootPath + "MIVERIXAnalysis\\Assets\\QueryServerParams.xml");
				// qSPnode is the imported copy inside the legend, which is why the server
				// parameters below are appended to it rather than to data.
				XmlNode qSPnode = xlNodeRoot.AppendChild(legend.ImportNode(data.DocumentElement, true));
				
				// GET SERVER PARAMETERS IF ANY
				if ( File.Exists(HttpRuntime.AppDomainAppPath + "\\Configuration\\QueryServerParams.xml") )
				{
					// This is an optional per-site file under the application path, distinct from
					// the asset list loaded above. Every child of its root element is copied under
					// the imported list.
					data.Load(HttpRuntime.AppDomainAppPath + "\\Configuration\\QueryServerParams.xml");
					xrData = data.SelectNodes("*/*");
					foreach ( XmlElement iSPnode in xrData )
					{
						qSPnode.AppendChild(legend.ImportNode(iSPnode.CloneNode(true), true));
					}
				}
			}

			/* GET DASHBOARD REPORT DATA */
			if ( reportId == 0 )
			{
				// BLANK DASHBOARD - new report
				if ( reportParams.UserType > (int)Account.enUserTypes.DistrictManager )
				{
					// Only user types up to DistrictManager may open a blank dashboard. Any higher
					// type must supply a stored report id.
					throw new Exception("Missing Report Id");
				}
				data.Load(rootPath + "MIVERIXAnalysis\\Dashboard\\XML\\Blank_Dashboard_Data.xml");
				// A blank dashboard is always stamped as Version "1", whatever the template file
				// says.
				data.DocumentElement.SetAttribute("Version", "1");
			}
			else
			{
				XmlElement _cFixedDims;
				
				data = null;

				OlapWebServer ows = new OlapWebServer(reportParams.SessionKey, null, reportParams.UserInfo, reportParams.UseEnhancedSecurity);
				// The report is fetched in public mode only when the requested mode is exactly
				// "public". The result replaces the null assigned just above.
				data = ows.GetReport(reportId.ToString(),  mode == "public" );

				DashboardValidator.Validate(data);

				_cFixedDims		= (XmlElement)data.SelectSingleNode("*/Params");
				
				// Only a stored report whose Params element has IDLM="Server" gets its queries
				// executed now. A missing Params element skips this step.
				if ( _cFixedDims != null && _cFixedDims.GetAttribute("IDLM") == "Server" )
				{
					reGenerateDashboardData(data.DocumentElement, reportParams.SessionKey);
				}
				// Caching runs after regeneration, so any server-side query execution reads the
				// stored Query nodes before SetDashboardCache rewrites their text and adds key
				// attributes.
				if ( !isT1User && reportParams.UseEnhancedSecurity )
				{
					DashboardCaching.CheckDashboardCache(reportId, data);
				}

				// The false flag selects the display direction of translation. GetMetaData_ForSave
				// passes true for the reverse direction.
				TranslatePresentation(data.DocumentElement, uLanguage, false);

				title	= data.DocumentElement.GetAttribute("ReportName");
				// The mode stored in the report overrides the requested mode, and this value is
				// what the RMD attribute of the legend receives.
				mode	= data.DocumentElement.GetAttribute("RMD");
			}

			/* CREATE FILTERS NODE */
			string filterParams	= reportParams.FilterParams;
			// The expected format is "name|value" pairs joined by "~", for example
			// "Region|North~Year|2020".
			if ( filterParams != null && filterParams != "" )
			{
				generateParameterFilters(filterParams, data.DocumentElement);
			}

			/* INCLUDE DASHBOARD DATA IN ROOT */
			XmlNode xlpFirst = xlNodeData.AppendChild(legend.ImportNode(data.DocumentElement, true));
			legend.DocumentElement.SetAttribute("Title", title);

            if (isT1User)
            {
                // IA is "1" exactly when isT1User is true.
                legend.DocumentElement.SetAttribute("IA", "1");
            }
            else
            {
                legend.DocumentElement.SetAttribute("IA", "0");
            }
			legend.DocumentElement.SetAttribute("RID", reportId.ToString());
			legend.DocumentElement.SetAttribute("RMD", mode);
			// DM, UIDir, UIT and UT are copied from the request unchanged, and a null value would
			// be rejected by SetAttribute.
			legend.DocumentElement.SetAttribute("DM", reportParams.DisplayMethod);
			legend.DocumentElement.SetAttribute("UIDir", reportParams.UIDir);
			legend.DocumentElement.SetAttribute("UIT", reportParams.UITheme);
			legend.DocumentElement.SetAttribute("UT", reportParams.UserType.ToString());

            if (reportParams.DocParams != null)
            {
                // xlpFirst is the dashboard root inside the legend's Data node, so Filters is
                // created or reused directly under that root.
                generateCacheParameters(xlpFirst, reportParams.DocParams);
            }

			return legend;
		}

		/// <summary>
		/// Runs the reverse translation on an incoming document before it is stored, mirroring the
		/// display translation done in GetMetaData.
		/// </summary>
		public static void GetMetaData_ForSave(XmlElement docData, XmlDocument docDictionary) 
		{
			TranslatePresentation(docData, docDictionary, true);
		}

        /// <summary>
        /// Translation is skipped entirely when the "TranslatePresentations" web.config value is
        /// false; it defaults to "true". Three dictionary sections are used. PresentationsData
        /// covers item names, item criteria and layout names. Data covers dimension names and
        /// data-source criteria. Presentations covers the report name. If the PresentationsData
        /// section is missing, nothing is translated, including ReportName.
        /// </summary>
        public static void TranslatePresentation(XmlElement docData, XmlDocument docDictionary, Boolean isSave)
        {
            Boolean doTranslate = Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true");
            if (doTranslate)
            {
                XmlNode nodeDictionary = MIVERIXDictionary.getTranslateNode(docDictionary, MIVERIXDictionary.TranslateType.PresentationsData);
                if (nodeDictionary != null)
                {
                    XmlNode nodeDictionaryData = MIVERIXDictionary.getTranslateNode(docDictionary, MIVERIXDictionary.TranslateType.Data);

                    XmlNodeList xDItems = docData.SelectNodes("DashboardItems/DashboardItem");
                    foreach (XmlElement xDItem in xDItems)
                    {
                        MIVERIXDictionary.TranslateNodeAtt(nodeDictionary, xDItem, "Name", isSave);
                        if (nodeDictionaryData != null)
                        {
                            XmlNodeList xValues = xDItem.SelectNodes("Dimensions//*[@Name]");
                            foreach (XmlElement xElem in xValues)
                            {
                                MIVERIXDictionary.TranslateNodeAtt(nodeDictionaryData, xElem, "Name", isSave);
                            }
                        }

                        MIVERIXDictionary.TranslateCriteria(nodeDictionary, xDItem, isSave);
                    }

                    // Layout element names are looked up in the same PresentationsData section as
                    // item names.
                    XmlNodeList xPNodes = docData.SelectNodes("Layouts/Layout//*[@Name]");
                    foreach (XmlElement xElem in xPNodes)
                    {
                        MIVERIXDictionary.TranslateNodeAtt(nodeDictionary, xElem, "Name", isSave);
                    }

                    if (nodeDictionaryData != null)
                    {
                        xDItems = docData.SelectNodes("DashboardDataSources/DashboardDataSource/Criteria");
                        foreach (XmlElement xDItem in xDItems)
                        {
                            MIVERIXDictionary.TranslateCriteria(nodeDictionaryData, xDItem, isSave);
                        }
                    }

                    // nodeDictionary is reassigned here, so ReportName uses the Presentations
                    // section rather than PresentationsData.
                    nodeDictionary = MIVERIXDictionary.getTranslateNode(docDictionary, MIVERIXDictionary.TranslateType.Presentations);
                    MIVERIXDictionary.TranslateNodeAtt(nodeDictionary, docData, "ReportName", isSave);
                }
            }
        }

        /// <summary>
        /// Appends a DataCache element to the dashboard with one DashData wrapper per data source,
        /// each carrying the source's Id. Each wrapper holds the imported result of running that
        /// source's Q query attribute through AnalysisServer. A failure in one source is recorded
        /// on its wrapper, and the loop moves on to the next source.
        /// </summary>
        private static void reGenerateDashboardData(XmlElement xDashboard, Guid sk)
        {
            XmlNode xDashData = xDashboard.AppendChild(xDashboard.OwnerDocument.CreateElement("DataCache"));
            XmlNodeList xDataSources = xDashboard.SelectNodes("DashboardDataSources/*");
            XmlDocument xResult = new XmlDocument();
            AnalysisServer analysisServer = new AnalysisServer(sk);
            foreach (XmlElement xDataSource in xDataSources)
            {
                XmlElement xWrap = (XmlElement)xDashData.AppendChild(xDashboard.OwnerDocument.CreateElement("DashData"));
                xWrap.SetAttribute("Id", xDataSource.GetAttribute("Id"));
                try
                {
                    string _dataSourceId = xDataSource.GetAttribute("DataSourceId");
                    string _dataSourceType = xDataSource.GetAttribute("DataSourceType");

                    // SG is set before the query runs, so wrappers whose query fails still carry
                    // SG="1" next to the error attributes.
                    xWrap.SetAttribute("SG", "1");
                    XmlElement xCriteria;
                    string _query;
                    string _results;

                    switch (_dataSourceType)
                    {
						case "Olap":
							xCriteria = (XmlElement)xDataSource.SelectSingleNode("Criteria");
							_query = xCriteria.GetAttribute("Q");
							// The Q attribute is removed before execution, so it is gone from the
							// document even when the query then fails.
							xCriteria.RemoveAttribute("Q");
							// Olap reads its query from the Criteria child, while SQL and MDX read
							// it from a Query child. Olap and MDX both go through ExecMDX, and SQL
							// goes through ExecSQLretRSString.
							_results = analysisServer.ExecMDX(_query, _dataSourceId);
							// LoadXml throws on a result that is not well-formed XML, and the
							// catch below turns that into an error on this wrapper.
							xResult.LoadXml(_results);
							break;
						case "SQL":
							xCriteria = (XmlElement)xDataSource.SelectSingleNode("Query");
							_query = xCriteria.GetAttribute("Q");
							xCriteria.RemoveAttribute("Q");
							_results = analysisServer.ExecSQLretRSString(_query, _dataSourceId);
							xResult.LoadXml(_results);
							break;
						case "MDX":
							xCriteria = (XmlElement)xDataSource.SelectSingleNode("Query");
							_query = xCriteria.GetAttribute("Q");
							xCriteria.RemoveAttribute("Q");
							_results = analysisServer.ExecMDX(_query, _dataSourceId);
							xResult.LoadXml(_results);
							break;
						default:
							break;
                    }

                    if (xResult.DocumentElement != null)
                    {
                        xWrap.AppendChild(xWrap.OwnerDocument.ImportNode(xResult.DocumentElement, true));
                    }
                }
                catch (Exception e)
                {
                    xWrap.SetAttribute("Error", "1");
                    // Only the exception message is kept, as the ErrorDescription attribute.
                    xWrap.SetAttribute("ErrorDescription", e.Message);
                }
            }
        }

		/// <summary>
		/// Collects selections from three places in DocParams, in order: DParameters children,
		/// DSDims children, then any FixedDimensionMembers Dimension whose Selection has a Member.
		/// FixedDimensionMembers uses UniqueName and Name in place of DID and DName. Each selection
		/// becomes a dimension filter, and a later entry for the same data source, cube and
		/// dimension replaces an earlier one.
		/// </summary>
		private static void generateCacheParameters(XmlNode dataRoot, XmlDocument xParams)
		{
			XmlNodeList dParams = xParams.SelectNodes("*/DParameters/*[Selection]");
			foreach ( XmlElement dParam in dParams )
			{
				generateDimensionFilter(dataRoot, dParam.GetAttribute("DS"), dParam.GetAttribute("Cube"), dParam.GetAttribute("DID"), dParam.GetAttribute("DName"), dParam.SelectSingleNode("Selection"));
			}

			dParams = xParams.SelectNodes("*/DSDims/*[Selection]");
			foreach ( XmlElement dParam in dParams )
			{
				generateDimensionFilter(dataRoot, dParam.GetAttribute("DS"), dParam.GetAttribute("Cube"), dParam.GetAttribute("DID"), dParam.GetAttribute("DName"), dParam.SelectSingleNode("Selection"));
			}

			dParams = xParams.SelectNodes("*/FixedDimensionMembers//Dimension[Selection/Member]");
			foreach ( XmlElement dParam in dParams )
			{
				generateDimensionFilter(dataRoot, dParam.GetAttribute("DS"), dParam.GetAttribute("Cube"), dParam.GetAttribute("UniqueName"), dParam.GetAttribute("Name"), dParam.SelectSingleNode("Selection"));
			}
		}

		/// <summary>
		/// Finds or creates each level in the chain Filters, Filter by DataSourceId, Cubes by
		/// DataSource, Cube by Name, and Dimension by UniqueName. The Dimension is then filled with
		/// a copy of the selection. For example, two calls for data source "5", cube "Sales" and
		/// dimension "[Time]" share one Filter, and the second selection replaces the first.
		/// </summary>
		private static void generateDimensionFilter(XmlNode dataRoot, string dsId, string cubeName, string dId, string dName, XmlNode xSelection)
		{
			XmlNode xFilters = dataRoot.SelectSingleNode("Filters");
			if ( xFilters == null ) xFilters = dataRoot.AppendChild(dataRoot.OwnerDocument.CreateElement("Filters"));

			// dsId is placed between double quotes in the XPath, so an id containing a double
			// quote produces an invalid expression and SelectSingleNode throws.
			XmlElement xFilter	= (XmlElement)xFilters.SelectSingleNode(string.Format("Filter[@DataSourceId = \"{0}\"]", dsId));
			if ( xFilter == null )
			{
				xFilter = (XmlElement)xFilters.AppendChild(dataRoot.OwnerDocument.CreateElement("Filter"));
				// The Id is unique among all children of Filters, so the Parameters filter and
				// analysis filters share one numbering.
				xFilter.SetAttribute("Id", getUniqueId(xFilters, "*[@Id = \"%\"]"));
				xFilter.SetAttribute("FilterType", "Analisys");
				xFilter.SetAttribute("DataSourceId", dsId);
			}

			XmlElement xCubes	= (XmlElement)xFilter.SelectSingleNode(string.Format("Cubes[@DataSource = \"{0}\"]", dsId));
			if ( xCubes == null )
			{
				xCubes = (XmlElement)xFilter.AppendChild(dataRoot.OwnerDocument.CreateElement("Cubes"));
				xCubes.SetAttribute("DataSource", dsId);
			}

			XmlElement xCube	= (XmlElement)xCubes.SelectSingleNode(string.Format("Cube[@Name = \"{0}\"]", cubeName));
			if ( xCube == null )
			{
				xCube = (XmlElement)xCubes.AppendChild(dataRoot.OwnerDocument.CreateElement("Cube"));
				xCube.SetAttribute("Name", cubeName);
				// A new cube's Id is simply its name.
				xCube.SetAttribute("Id", cubeName);
			}

			XmlElement xDim	= (XmlElement)xCube.SelectSingleNode(string.Format("Dimension[@UniqueName = \"{0}\"]", dId));
			if ( xDim == null )
			{
				xDim = (XmlElement)xCube.AppendChild(dataRoot.OwnerDocument.CreateElement("Dimension"));
				xDim.SetAttribute("UniqueName", dId);
				xDim.SetAttribute("Name", dName);
			}
			else
			{
				// Only the children are cleared. The Name from the first call is kept even if a
				// later call passes a different dName.
				while ( xDim.FirstChild != null )
				{
					xDim.RemoveChild(xDim.FirstChild);
				}
			}

			// With a null selection the dimension is left empty.
			if ( xSelection != null )
			{
				xDim.AppendChild(xDim.OwnerDocument.ImportNode(xSelection, true));
			}
		}

		/// <summary>
		/// Each "~"-separated atom must contain "|": with no "|", pArray[1] throws
		/// IndexOutOfRangeException. Anything after a second "|" is dropped. Parameters are matched
		/// by UniqueId and updated in place, and new ones are created with DataType "String". For
		/// example, "Year|2020" creates Parameter Name="Year" UniqueId="Year" Value="2020".
		/// </summary>
		private static void generateParameterFilters(string fParams, XmlElement xData)
		{
			if ( fParams == "" ) return;

			XmlNode	xFilters = xData.SelectSingleNode("Filters");
			if ( xFilters == null ) xFilters = xData.AppendChild(xData.OwnerDocument.CreateElement("Filters"));

			// Only one Parameters-type filter is kept, and it is reused when present.
			XmlElement xFilter = (XmlElement)xFilters.SelectSingleNode("Filter[@FilterType=\"Parameters\"]");
			if ( xFilter == null )
			{
				xFilter = (XmlElement)xFilters.AppendChild(xData.OwnerDocument.CreateElement("Filter"));
				xFilter.SetAttribute("Id", getUniqueId(xFilters, "*[@Id = \"%\"]"));
				xFilter.SetAttribute("FilterType", "Parameters");
				xFilter.SetAttribute("Name", "Parameters");
			}

			XmlNode	xParams = xFilter.SelectSingleNode("Parameters");
			if ( xParams == null ) xParams = xFilter.AppendChild(xData.OwnerDocument.CreateElement("Parameters"));

			foreach ( string pAtom in fParams.Split(new char[] { '~' }) )
			{
				string[]	pArray = pAtom.Split(new char[] { '|' });
				string		pName = pArray[0];
				string		pValue = pArray[1];

				XmlElement xParam	= (XmlElement)xParams.SelectSingleNode("Parameter[@UniqueId = \"" + pName + "\"]");
				if ( xParam == null )
				{
					xParam = (XmlElement)xParams.AppendChild(xData.OwnerDocument.CreateElement("Parameter"));
					xParam.SetAttribute("Id", getUniqueId(xParams, "*[@Id = \"%\"]"));
					xParam.SetAttribute("Name", pName);
					xParam.SetAttribute("UniqueId", pName);
					xParam.SetAttribute("DataType", "String");
				}

				// Every parameter named in the string is flagged as passed on, including ones that
				// already existed.
				xParam.SetAttribute("TmpPassOnParam", "1");
				// Date parameters keep their stored DefaultValue. Only their Value is overwritten.
				if ( xParam.GetAttribute("DataType") != "Date" )
				{
					xParam.SetAttribute("DefaultValue", pValue);
				}
				xParam.SetAttribute("Value", pValue);
			}
		}

		/// <summary>
		/// Replaces "%" in the XPath template with 1, 2, 3 and so on, and returns the first number
		/// with no matching node. For example, with existing Ids "1" and "3" it returns "2", so
		/// gaps are refilled.
		/// </summary>
		private static string getUniqueId(XmlNode xSource, string xPath)
		{
			int		count	= 1;
			string	test	= xPath.Replace("%", count.ToString());

			while ( xSource.SelectSingleNode(test) != null )
			{
				count++;
				test = xPath.Replace("%", count.ToString());
			}
			return count.ToString();
		}

		private static void fixLegacyCriteria(XmlDocument doc)
		{
			XmlElement xDoc = doc.DocumentElement;

			string _Layout = xDoc.GetAttribute("Layout");
			xDoc.RemoveAttribute("Layout");

			int iC = 0;
			XmlNode xDashboardItems = xDoc.SelectSingleNode("DashboardItems");
			XmlNode xLayouts = doc.CreateElement("Layouts");
			
			XmlElement xLayout = (XmlElement)xLayouts.AppendChild(doc.CreateElement("Layout"));
			xLayout.SetAttribute("Id", (++iC).ToString());
			
			XmlElement xRegion = (XmlElement)xLayout.AppendChild(doc.CreateElement("Region"));
			xRegion.SetAttribute("Flow", _Layout);
			
			XmlNodeList xContainerItems = xDashboardItems.SelectNodes("Container");
			foreach ( XmlElement xContainerItem in xContainerItems )
			{
				XmlElement xContainer	= (XmlElement)xRegion.AppendChild(xContainerItem.CloneNode(false));
				xContainer.SetAttribute("Id", (++iC).ToString());

				XmlNodeList xItems = xContainerItem.SelectNodes("DashboardItem");
				foreach ( XmlElement xItem in xItems )
				{
					XmlElement xCell = (XmlElement)xContainer.AppendChild(doc.CreateElement("Cell"));
					xCell.SetAttribute("Id", (++iC).ToString());
					xCell.SetAttribute("ModuleId", xItem.GetAttribute("Id"));

					string _width	= xItem.GetAttribute("Width");
					string _height	= xItem.GetAttribute("Height");

					if ( _width != null && _width != "" )
					{
						xCell.SetAttribute("Width", _width);
					}
					if ( _height != null && _height != "" )
					{
						xCell.SetAttribute("Height", _height);
					}
				}
			}

			XmlNode xNewItems = doc.CreateElement("DashboardItems");

			XmlNodeList xItems2 = xDashboardItems.SelectNodes("Container/*");
			foreach ( XmlElement xItem in xItems2 )
			{
				xNewItems.AppendChild(xItem);
			}
			
			xDoc.ReplaceChild(xNewItems, xDashboardItems);
			xDoc.AppendChild(xLayouts);
		}

		/// <summary>
		/// Works with HttpRuntime.Cache under two key forms: "DParams_{reportId}" for a Parameters
		/// node and "DQuery_{reportId}_{dataSourceId}" for a SQL query string. Both use an absolute
		/// expiry one day after they are set, with no sliding expiry.
		/// </summary>
		public struct DashboardCaching
		{
			/// <summary>
			/// Always rebuilds the cache entries. There is no check for an existing entry first.
			/// </summary>
			public static void CheckDashboardCache(int reportId, XmlDocument docData)
			{
				SetDashboardCache(reportId, docData);				
			}

			public static void CheckQueryCache(string reportId, XmlElement dashDs)
			{
			}

			/// <summary>
			/// Parameters are cached first, then each SQL data source's query. The same Parameters
			/// node is passed on so each query can record which parameter tags it uses.
			/// </summary>
			public static void SetDashboardCache(int reportId, XmlDocument docData)
			{
				XmlNode xParamsNode = docData.DocumentElement.SelectSingleNode("Filters/Filter[@FilterType = 'Parameters']/Parameters");
				SetDashboardParametersCache(reportId, xParamsNode);

				XmlNodeList xQueryDSNodes = docData.DocumentElement.SelectNodes(
					"DashboardDataSources/*[@DataSourceType = 'SQL']");
				if ( xQueryDSNodes.Count > 0 )
				{
					foreach ( XmlElement xQueryDSNode in xQueryDSNodes )
					{
						SetDashboardQueryCache(reportId, xQueryDSNode, xParamsNode);
					}
				}
			}

			public static void SetDashboardParametersCache(int reportId, XmlDocument docData)
			{
				// A dashboard with no Parameters filter passes null, which clears the "DParams_"
				// entry without adding a new one.
				XmlNode xParamsNode = docData.DocumentElement.SelectSingleNode("Filters/Filter[@FilterType = 'Parameters']/Parameters");
				SetDashboardParametersCache(reportId, xParamsNode);
			}

			public static void SetDashboardParametersCache(int reportId, XmlNode xParams)
			{
				DateTime spanTimeKey = DateTime.Now;
				spanTimeKey = spanTimeKey.AddDays(1);

				string xtid = "DParams_" + reportId.ToString();
				// Cache.Add does not overwrite an existing key, so the old entry is removed first.
				HttpRuntime.Cache.Remove(xtid);
				if ( xParams != null )
				{
					HttpRuntime.Cache.Add(
						xtid, xParams, null,
						spanTimeKey, System.Web.Caching.Cache.NoSlidingExpiration,
						System.Web.Caching.CacheItemPriority.Normal, null
					);

					// Each QuerySQL parameter must have a Query child, or SetAttribute throws on
					// null. KEY holds the millisecond part of the expiry time (0 to 999). R and PI
					// let GetPreparedFilterSQLQuery and RestoreDashboardFromCache find the entry
					// again.
					XmlNodeList xQueryParams = xParams.SelectNodes(@"Parameter[@DataType = 'QuerySQL']");
					foreach ( XmlElement xQueryParam in xQueryParams )
					{
						XmlElement xQueryNode = (XmlElement)xQueryParam.SelectSingleNode("Query");
						xQueryNode.SetAttribute("KEY", spanTimeKey.Millisecond.ToString());
						xQueryNode.SetAttribute("R", reportId.ToString());
						xQueryNode.SetAttribute("PI", xQueryParam.GetAttribute("Id"));
					}
				}
			}

			/// <summary>
			/// Caches the full query text under the "DQuery_" key. In the document, the text is
			/// replaced by the tags of the parameters it uses, and R and D name the cache entry.
			/// For example, a query containing "&lt;%=Region%&gt;" with parameters Region and Year
			/// is left holding only "&lt;%=Region%&gt;". Tags follow the order of the parameters.
			/// </summary>
			public static void SetDashboardQueryCache(int reportId, XmlElement dashDs, XmlNode xParams)
			{
				DateTime spanTimeKey = DateTime.Now;
				spanTimeKey = spanTimeKey.AddDays(1);

				string _dashId = dashDs.GetAttribute("Id");

				string xtid = "DQuery_" + reportId.ToString() + "_" + _dashId;

				// A SQL data source without a Query child throws a NullReferenceException here.
				XmlElement xQueryNode = (XmlElement)dashDs.SelectSingleNode("Query");
				xQueryNode.SetAttribute("KEY", spanTimeKey.Millisecond.ToString());
				xQueryNode.SetAttribute("R", reportId.ToString());
				xQueryNode.SetAttribute("D", _dashId);

				string _query = xQueryNode.InnerText;
				string _finalCache = "";
				if ( xParams != null )
				{
					foreach ( XmlElement _param in xParams )
					{
						string _id = _param.GetAttribute("UniqueId");
						string _paramTag = "<%=" + _id + "%>";
						if ( _query.IndexOf(_paramTag) > -1 )
						{
							_finalCache += _paramTag;
						}
					}
				}
				xQueryNode.InnerText = _finalCache;

				// Removed first for the same reason as in SetDashboardParametersCache.
				HttpRuntime.Cache.Remove(xtid);
				HttpRuntime.Cache.Add(
							xtid, _query, null,
							spanTimeKey, System.Web.Caching.Cache.NoSlidingExpiration,
							System.Web.Caching.CacheItemPriority.Normal, null
						);
			}

			/// <summary>
			/// Returns the Query text of the cached parameter whose Id is pId. If the "DParams_"
			/// entry has expired, xParams is null and the select throws.
			/// </summary>
			public static string GetPreparedFilterSQLQuery(string reportId, string pId)
			{
				string xtid = "DParams_" + reportId;
				XmlNode xParams = (XmlNode)HttpRuntime.Cache.Get(xtid);
				XmlNode qNode = xParams.SelectSingleNode("*[@Id = \"" + pId + "\"]/Query");

				return qNode.InnerText;
			}

			/// <summary>
			/// Fills the cached query with incoming values. Each element of xParams gives a unique
			/// id in U and a value in V. Only tags that appear in the query are processed, and each
			/// one must have a matching definition in the cached "DParams_" node, or the method
			/// throws. With a null xParams the cached text is returned with its tags unfilled.
			/// </summary>
			public static string GetPreparedCachedQuery(string reportId, string dashId, XmlNode xParams)
			{
				string xtid = "DQuery_" + reportId + "_" + dashId;
				string _finalCache = (string)HttpRuntime.Cache.Get(xtid);

				if ( xParams != null )
				{
					string _id;
					int _maxLen;
					string _dataType;
					XmlDocument xtester;
					string _value;
					string _paramTag;
					XmlElement xParam;

					string xtid2 = "DParams_" + reportId;
					XmlNode xParamsCache = (XmlNode)HttpRuntime.Cache.Get(xtid2);

					foreach ( XmlElement xParamDash in xParams )
					{
						_id = xParamDash.GetAttribute("U");
						_value = xParamDash.GetAttribute("V");
						_paramTag = "<%=" + _id + "%>";

						// If the "DQuery_" entry has expired, _finalCache is null and this call
						// throws.
						if ( _finalCache.IndexOf(_paramTag) > -1 )
						{
							xParam = (XmlElement)xParamsCache.SelectSingleNode("*[@UniqueId = \"" + _id + "\"]");
							if ( xParam == null ) throw new Exception("Missing Server Parameter");

							_dataType = xParam.GetAttribute("DataType");
							// An XML-typed value is kept only if it parses to a document with a
							// root element. Otherwise it becomes an empty string, and no other
							// rule applies to it.
							if ( _dataType == "XML" )
							{
								try
								{
									xtester = new XmlDocument();
									xtester.LoadXml(_value);
									if ( xtester.DocumentElement == null )
									{
										_value = "";
									}
								}
								catch ( Exception )
								{
									_value = "";
								}
							}
							else
							{
								// SV_ML - MAX LENGTH - INTEGER
								if ( xParam.GetAttribute("SV_ML") != "" )
								{
									// Int32.Parse throws on a non-numeric SV_ML.
									_maxLen = Int32.Parse(xParam.GetAttribute("SV_ML"));
									if ( _value.Length > _maxLen )
									{
										throw new Exception("Parameter length violation");
									}
								}

								// SV_EWP - Enable without paddings - BOOLEAN
								if ( xParam.GetAttribute("SV_EWP") != "1" )
								{
									// Rules apply in order. Unless SV_EWP is "1", all spaces go.
									// If SV_DQ is "1", quotes go. Unless SV_RE is "1", "--", "#",
									// "'" and "%27" go. For example, "O'Brien Co" with no flags
									// becomes "O'BrienCo" and then "OBrienCo".
									_value = _value.Replace(" ", "");
								}

								// SV_DQ - DANGER QUIET - BOOLEAN 
								if ( xParam.GetAttribute("SV_DQ") == "1" )
								{
									_value = _value.Replace("'", "");
									_value = _value.Replace("\"", "");
								}

								// SV_RE - RESTRICT - BOOLEAN
								if ( xParam.GetAttribute("SV_RE") != "1" )
								{
									_value = _value.Replace("--", "");
									_value = _value.Replace("#", "");
									_value = _value.Replace("'", "");
									_value = _value.Replace("%27", "");
								}
							}

							_finalCache = MIVERIX.SYVELIN.Analysis.Dashboard.replaceQueryParameter(_finalCache, _paramTag, _value);
						}
					}
				}

				return _finalCache;
			}

			/// <summary>
			/// Reverses SetDashboardQueryCache for each SQL data source: its R and D attributes
			/// rebuild the "DQuery_" key, the cached text is put back, and the three key attributes
			/// are removed.
			/// </summary>
			public static void RestoreDashboardFromCache(XmlDocument docData)
			{
				XmlNodeList _queryDss = docData.DocumentElement.SelectNodes(
					"DashboardDataSources/*[@DataSourceType = 'SQL']");
				foreach ( XmlElement _queryDs in _queryDss )
				{
					XmlElement _queryDsNode = (XmlElement)_queryDs.SelectSingleNode("Query");
					string xtid = "DQuery_" + _queryDsNode.GetAttribute("R") + "_" + _queryDsNode.GetAttribute("D");
					string _query = (string)HttpRuntime.Cache.Get(xtid);
					_queryDsNode.InnerText = _query;
					_queryDsNode.RemoveAttribute("KEY");
					_queryDsNode.RemoveAttribute("R");
					_queryDsNode.RemoveAttribute("D");
				}

				XmlNode xPr = docData.DocumentElement.SelectSingleNode("Filters/Filter[@FilterType = 'Parameters']/Parameters");
				if ( xPr != null  )
				{
					// Only the first QuerySQL query carrying both KEY and R decides which
					// "DParams_" entry is restored.
					XmlElement _matchingQuery = (XmlElement)xPr.SelectSingleNode("Parameter[@DataType = 'QuerySQL']/Query[@KEY and @R]");
					if ( _matchingQuery != null )
					{
						string xtid = "DParams_" + _matchingQuery.GetAttribute("R");
						XmlNode _params = (XmlNode)HttpRuntime.Cache.Get(xtid);
						if ( _params != null  )
						{
							// The whole Parameters node is swapped for an imported copy of the
							// cached one, so parameter edits made in the document since caching
							// are replaced.
							XmlNode xP = xPr.ParentNode;
							xP.RemoveChild(xPr);
							xP.AppendChild(docData.ImportNode(_params, true));
						}
					}
				}
			}
		}

		public class DashboardFilterParameters
		{
			private XmlNode xParams;

			public DashboardFilterParameters(XmlNode _xParams)
			{
				this.xParams = _xParams;
			}

			public bool ValidateQueryParameters(XmlNode _qParams)
			{
				return true;
			}
		}
	}
}
