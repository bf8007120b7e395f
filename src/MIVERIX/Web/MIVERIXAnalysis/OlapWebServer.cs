/*
 * Serves the web analysis front end for one session. Each instance wraps an AnalysisServer bound
 * to the session key and the caller's UserInfo, and most methods pass a posted XML stream straight
 * to it and return its XML string. Around that it adds data-source and navigation listings,
 * optional dictionary translation of captions when the TranslatePresentations setting is on, and
 * replacement of <~=...~> placeholders in SQL before it runs. Reports, dashboards and cellsets are
 * stored through the PublicReport/PrivateReport entities or as XML files under Resources\Reports.
 * Dashboard SQL is rebuilt from the HttpRuntime cache, which CheckDashboardCache refills through
 * GetReport when an entry is missing.
 */
using System;
using System.IO;
using System.Web;
using System.Xml;
using MIVERIX.Operational.Data;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Analysis;
using MIVERIX.Operational.Authorisation;
using MIVERIX.SYVELIN.Entities.DataSource;

namespace MIVERIX.Web.MIVERIXAnalysis
{
	public class OlapWebServer
	{
		/// <summary>
		/// Session key passed to the AnalysisServer, the dictionary lookups and every entity
		/// constructed here.
		/// </summary>
		private Guid sessionKey;
		/// <summary>
		/// Created once per instance in the constructor; every analysis call of this object goes
		/// through it.
		/// </summary>
		private AnalysisServer analysisServer = null;
		/// <summary>
		/// Copied from UserInfo.UserType at construction and read only by GetReport's cube access
		/// check; the SQL checks read userInfo.UserType directly.
		/// </summary>
		private int userType;
		private UserInfo userInfo;
		/// <summary>
		/// When true, user types above DistrictManager may not run posted SQL, and SaveReport
		/// rebuilds dashboard SQL from the cache for non-admins instead of keeping the posted text.
		/// </summary>
		private bool useEnhancedSecurity;
		/// <summary>
		/// Current request, read for query-string values by SetQueryServerParams and
		/// GetNavigationData.
		/// </summary>
		private HttpRequest request;


		/// <summary>
		/// All fields are set here and never reassigned, so one instance serves one session and
		/// user.
		/// </summary>
		public OlapWebServer(Guid sk, HttpRequest _request, UserInfo _userInfo, bool _useEnhancedSecurity)
		{
			request = _request;
			sessionKey = sk;
			analysisServer = new AnalysisServer(sk);
			userInfo = _userInfo;
			userType = _userInfo.UserType;
			useEnhancedSecurity = _useEnhancedSecurity;
		}

		public string GetCubes()
		{
			// Missing setting defaults to "true", so translation is on unless the config turns it
			// off.
			bool TranslatePresentations = Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true");

			XmlNode translations = null;
			XmlDocument locale;
			if (TranslatePresentations)
			{
				locale = MIVERIXDictionary.GetULanguage(userInfo.Language, sessionKey);
				translations = MIVERIXDictionary.getTranslateNode(locale, MIVERIXDictionary.TranslateType.Data);
			}

			//Load the cubes sources
			XmlDocument doc = new XmlDocument();
			DataSource ds = new DataSource(sessionKey);

			doc.Load(ds.getEntity(sessionKey));

			// Selects the children of the root element whose Provider attribute equals '102';
			// every other data source is left out of the listing.
			XmlNodeList cubessources = doc.SelectNodes("*/*[@Provider = '102']");

			StringWriter swRet = null;
			XmlTextWriter xrw = null;

			swRet = new StringWriter();
			xrw = new XmlTextWriter(swRet);

			xrw.WriteStartElement("DataSources");

			string cubesSourceID, cubesXml;
			foreach (XmlElement cubessource in cubessources)
			{
				cubesSourceID = cubessource.GetAttribute("Id");
				// A source whose cube list cannot be fetched is skipped entirely, so no empty
				// DataSource element is written for it.
				try
				{
					cubesXml = analysisServer.getCubesString(cubesSourceID);
				}
				catch (Exception)
				{
					continue;
				}
				xrw.WriteStartElement("DataSource");
				xrw.WriteAttributeString("Id", cubessource.GetAttribute("Id"));

				// Caption is written only when translation is enabled and a translation node was
				// found; Name always carries the untranslated name.
				if (TranslatePresentations && translations != null)
				{
					xrw.WriteAttributeString("Caption", MIVERIXDictionary.getTranslateVal(translations, cubessource.GetAttribute("Name"), false));
				}

				xrw.WriteAttributeString("Name", cubessource.GetAttribute("Name"));
				// The cube XML is written unescaped as the content of the DataSource element, so
				// it must already be well-formed XML.
				xrw.WriteRaw(cubesXml);
				xrw.WriteEndElement();
			}


			xrw.WriteEndElement();
			return swRet.ToString();
		}

		/// <summary>
		/// Same listing as GetCubes but without calling the analysis server, so sources are listed
		/// even when their cubes cannot be read.
		/// </summary>
		public string GetCubesDS()
		{
			bool TranslatePresentations = Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true");

			XmlNode translations = null;
			XmlDocument locale;
			if (TranslatePresentations)
			{
				locale = MIVERIXDictionary.GetULanguage(userInfo.Language, sessionKey);
				translations = MIVERIXDictionary.getTranslateNode(locale, MIVERIXDictionary.TranslateType.Data);
			}

			//Load the cubes sources
			XmlDocument doc = new XmlDocument();
			DataSource ds = new DataSource(sessionKey);

			doc.Load(ds.getEntity(sessionKey));

			XmlNodeList cubessources = doc.SelectNodes("*/*[@Provider = '102']");

			StringWriter swRet = null;
			XmlTextWriter xrw = null;

			swRet = new StringWriter();
			xrw = new XmlTextWriter(swRet);

			xrw.WriteStartElement("DataSources");

			foreach (XmlElement cubessource in cubessources)
			{
				xrw.WriteStartElement("DataSource");
				xrw.WriteAttributeString("Id", cubessource.GetAttribute("Id"));
					
				if(TranslatePresentations && translations != null)
				{
					xrw.WriteAttributeString("Caption", MIVERIXDictionary.getTranslateVal(translations, cubessource.GetAttribute("Name"), false));
				}

				xrw.WriteAttributeString("Name", cubessource.GetAttribute("Name"));

				xrw.WriteEndElement();
			}


			xrw.WriteEndElement();
			return swRet.ToString();
		}

		public string GetDSCubes(string ds)
		{
			return analysisServer.getCubesString(ds);
		}

		
		public XmlDocument GetDSCubeDef(Stream stream)
		{
			return analysisServer.GetDataSourceSCubeDef(stream);
		}

		/// <summary>
		/// With translation on, the cube definition document is translated in place from its root
		/// before being serialised; otherwise the server's XML is returned as is.
		/// </summary>
		public string GetCubeDef(Stream stream)
		{
			
			bool TranslatePresentations = Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true");
			if(TranslatePresentations)
			{
				XmlDocument locale = MIVERIXDictionary.GetULanguage(userInfo.Language, sessionKey);
				XmlNode translations = MIVERIXDictionary.getTranslateNode(locale, MIVERIXDictionary.TranslateType.Data);
				XmlDocument xdRet = analysisServer.GetCubeDef(stream);
				MIVERIXDictionary.TranslateCriteria(translations, xdRet.DocumentElement, false);
				return xdRet.InnerXml;
			}
			else
				return analysisServer.GetCubeDef(stream).InnerXml;
		}

		public string GetDimDef(Stream stream)
		{
			return analysisServer.GetDimDef(stream);
		}

		public string FindMember(Stream stream)
		{
			return analysisServer.FindMember(stream);
		}

		public string GetMemberChildren(Stream stream)
		{
			return analysisServer.GetMemberChildren(stream);
		}

		public string GetMemberParent(Stream stream)
		{
			return analysisServer.GetMemberParent(stream);
		}

		public string GetMemberProps(Stream stream)
		{
			bool TranslatePresentations = Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true");
			if(TranslatePresentations)
			{
				XmlDocument locale = MIVERIXDictionary.GetULanguage(userInfo.Language, sessionKey);
				XmlNode translations = MIVERIXDictionary.getTranslateNode(locale, MIVERIXDictionary.TranslateType.Data);
				string xr = analysisServer.GetMemberProps(stream);  //Load the Member properties into XMLdocument
				XmlDocument xd = new XmlDocument();
				// The member properties arrive as a string and are parsed only so
				// TranslateCriteria can walk them; this throws if the string is not well-formed
				// XML.
				xd.LoadXml(xr);
				MIVERIXDictionary.TranslateCriteria(translations, xd.DocumentElement, false);
				return xd.InnerXml;
			}
			else
				return analysisServer.GetMemberProps(stream);
		}

		public string ExecCriteria(Stream stream)
		{
			return analysisServer.ExecCriteria(stream);
		}

		public string ExecCriteria(XmlDocument doc)
		{
			// A missing DataSource attribute yields an empty string from GetAttribute, which is
			// passed on as the data source.
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = "";
			return analysisServer.ExecCriteria(doc.InnerXml, ds);
		}

		public string ExecCriteriaRetScalar(Stream stream)
		{
			return analysisServer.ExecCriteriaretScalar(stream);
		}

		public string DrillThrough(Stream stream)
		{
			return analysisServer.DrillThrough(stream);
		}

		public string GetMatrixActions(Stream stream)
		{
			return analysisServer.GetMatrixActions(stream);
		}
		public string ExMatrixActions(Stream stream)
		{
			return analysisServer.ExMatrixActions(stream);
		}

		public string ExecMDX(Stream stream)
		{
			return analysisServer.ExecMDX(stream);
		}

		public string ExecMDXRetScalar(Stream stream)
		{
			return analysisServer.ExecMDXretScalar(stream);
		}

		public string ConvertXMDXLToMDX(Stream stream)
		{
			return analysisServer.ConvertXMDXLToMDX(stream);
		}

		public void ClearCache()
		{
			analysisServer.ClearCache();
		}
		
		public string ExecSQL(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			// With no resolver, the parser fetches no external DTDs or entities named in the
			// posted document.
			doc.XmlResolver = null;
			doc.Load(stream);

			return ExecSQL(doc.DocumentElement);

		}

		/// <summary>
		/// Runs a posted SQL statement after placeholder substitution and returns the record set as
		/// a string.
		/// </summary>
		public string ExecSQL(XmlElement dData)
		{
			string sKey = dData.GetAttribute("KEY");
			// A non-empty KEY sends the request to ExecCSQL, which takes its SQL from the
			// dashboard cache instead of the posted Source attribute.
			if(sKey != null && sKey != String.Empty)
				return ExecCSQL(dData);

			// Example: with enhanced security on, any user type numerically greater than
			// DistrictManager gets an exception before any SQL is read.
			if(userInfo.UserType > (int)Account.enUserTypes.DistrictManager && useEnhancedSecurity)
				throw new Exception("Direct SQL access violation!");

			string sDataSource = dData.GetAttribute("DataSource");
			if (sDataSource == null)
				sDataSource = "";        
			string strSQL = dData.GetAttribute("Source");
			// Placeholders are replaced before execution, so Source may hold tags such as
			// <~=Cyrefen_user_Id~>.
			strSQL = SetQueryServerParams(strSQL);

			return analysisServer.ExecSQLretRSString(strSQL, sDataSource);
		}

		/// <summary>
		/// Builds SQL from cached dashboard queries named by the R, D and PI attributes, where R is
		/// used as the report id, then substitutes placeholders and runs it.
		/// </summary>
		public string ExecCSQL(XmlElement dData)
		{
			string sDataSource = dData.GetAttribute("DataSource");
			if (sDataSource == null)
				sDataSource = "";        

			string DSId = dData.GetAttribute("R");
			string CID = dData.GetAttribute("D");
			string PreparedId = dData.GetAttribute("PI");
			string strSQL;
			// Example: R=12, D=3 with no PI checks key "DQuery_12_3"; with a PI it checks
			// "DParams_12" instead.
			CheckDashboardCache(DSId, PreparedId != string.Empty ? "DParams_" + DSId : "DQuery_" + DSId + "_" + CID);
			// Parameter values need the dashboard's parameter cache as well, so its key is checked
			// when any Parameters child is present.
			if(dData.SelectSingleNode("Parameters/*") != null)
				CheckDashboardCache(DSId, "DParams_" + DSId);
			// A prepared filter id takes precedence; otherwise the cached query for D is filled in
			// from the posted Parameters node.
			if(PreparedId != string.Empty)
				strSQL = DashboardMetaData.DashboardCaching.GetPreparedFilterSQLQuery(DSId, PreparedId);
			else
				strSQL = DashboardMetaData.DashboardCaching.GetPreparedCachedQuery(DSId, CID, dData.SelectSingleNode("Parameters"));
			strSQL = SetQueryServerParams(strSQL);

			return analysisServer.ExecSQLretRSString(strSQL, sDataSource);

		}

		// A dashboard's queries stay cached a day at most, and none outlive a restart: a missing entry is
		// cached again from the report, as opening the dashboard caches it.
		private void CheckDashboardCache(string reportId, string cacheKey)
		{
			// Only a missing key triggers a reload; the report id must parse as an Int32 or a
			// FormatException is thrown, and GetReport may run the cube access check while loading
			// it.
			if(HttpRuntime.Cache.Get(cacheKey) == null)
				DashboardMetaData.DashboardCaching.CheckDashboardCache(Int32.Parse(reportId), GetReport(reportId, true));
		}

		/// <summary>
		/// Replaces &lt;~=Name~&gt; tags in the SQL, first those listed in
		/// Configuration\QueryServerParams.xml, then three fixed user tags, and returns the result.
		/// </summary>
		public string SetQueryServerParams(string sSQL)
		{
			// The config file is optional; without it only the fixed tags below are replaced.
			string paramConfigFilepath = HttpRuntime.AppDomainAppPath + @"\Configuration\QueryServerParams.xml";
			if(File.Exists(paramConfigFilepath))//Set parameters if there is a set of parameters defined
			{
				string tagText, fieldval, nullVal, fieldFromConfig;
				XmlDocument docParamConfig = new XmlDocument();
				docParamConfig.Load(paramConfigFilepath);
				XmlNodeList nlConfigParams = docParamConfig.DocumentElement.ChildNodes;
				foreach(XmlElement nConfigParam in nlConfigParams)
				{
					// Example: a config entry with Id "Region" is looked for as the tag
					// "<~=Region~>".
					tagText = string.Format("<~={0}~>", nConfigParam.GetAttribute("Id"));
					if(sSQL.IndexOf(tagText) > -1)
					{
						fieldval = nConfigParam.GetAttribute("Value");
						nullVal = nConfigParam.GetAttribute("NullValue");
						// NullValue is the fallback, used as is for an unknown Type and whenever
						// the chosen value comes out null or empty.
						fieldFromConfig = nullVal;
                        switch (nConfigParam.GetAttribute("Type"))
						{
							case "QueryString":
								// Query-string values have their single quotes doubled before they
								// go into the SQL text, as do the user names below; the numeric
								// user id is inserted unescaped.
								fieldFromConfig = EscapeSqlLiteral(request.QueryString[fieldval]);
								if(fieldFromConfig == null || fieldFromConfig == string.Empty)
									fieldFromConfig = nullVal;
								break;
							case "CyrefenUserId":
								fieldFromConfig = userInfo.UserId.ToString();
								if(fieldFromConfig == null || fieldFromConfig == string.Empty)
									fieldFromConfig = nullVal;
								break;
							case "CyrefenUserName":
								fieldFromConfig = EscapeSqlLiteral(userInfo.UserName);
								if(fieldFromConfig == null || fieldFromConfig == string.Empty)
									fieldFromConfig = nullVal;
								break;
							case "WebSiteUserName":
								fieldFromConfig = EscapeSqlLiteral(System.Environment.UserName);
								if(fieldFromConfig == null || fieldFromConfig == string.Empty)
									fieldFromConfig = nullVal;
								break;
						}
						// Every occurrence of the tag is replaced, not just the first.
						sSQL = sSQL.Replace(tagText, fieldFromConfig);
					}
				}
			}
			// The fixed tags are handled after the config entries, so a config entry with the same
			// Id wins.
			if(sSQL.IndexOf("<~=Cyrefen_user_Id~>") > -1)
			{
				sSQL = sSQL.Replace("<~=Cyrefen_user_Id~>", userInfo.UserId.ToString());
			}
			if(sSQL.IndexOf("<~=Cyrefen_user_Name~>") > -1)
			{
				sSQL = sSQL.Replace("<~=Cyrefen_user_Name~>", EscapeSqlLiteral(userInfo.UserName));
			}
			if(sSQL.IndexOf("<~=WebSite_user_Name~>") > -1)
			{
				sSQL = sSQL.Replace("<~=WebSite_user_Name~>", EscapeSqlLiteral(System.Environment.UserName));
			}
			return sSQL;
		}

		/// <summary>
		/// Doubles every single quote so the value can sit inside a quoted SQL string, e.g. O'Neil
		/// becomes O''Neil; null stays null.
		/// </summary>
		private static string EscapeSqlLiteral(string value)
		{
			if (value == null)
				return null;
			return value.Replace("'", "''");
		}

		/// <summary>
		/// Applies the same user-type restriction as ExecSQL, then returns the scalar result
		/// document as XML text.
		/// </summary>
		public string execSQLRetScalar(Stream stream)
		{
			if(userInfo.UserType > (int)Account.enUserTypes.DistrictManager && useEnhancedSecurity)
				throw new Exception("Direct SQL access violation!");
			return analysisServer.ExecSQLretScalarasDom(stream).InnerXml;
		}

		/// <summary>
		/// Writes the criteria as a CSV or Excel file into output and reports the extension through
		/// sExt; when a Query child is present its rows are fetched and filtered first.
		/// </summary>
		public Stream ExportDataset(XmlDocument criteria, Stream output, out string sExt)
		{
			XmlElement query = (XmlElement)(criteria.DocumentElement.SelectSingleNode(@"Query"));
			if (query != null)
			{
				XmlDocument dsResults = new XmlDocument();
				// Goes through ExecSQL, so the query is subject to the KEY routing, user-type
				// check and placeholder substitution there.
				dsResults.LoadXml(this.ExecSQL(query));

				if (dsResults.DocumentElement != null)
				{
					XmlNode rows = dsResults.DocumentElement.SelectSingleNode(@"Rows");
					if (rows != null)
					{
						// Rows from the result are copied into the criteria document so the XSL
						// sees data and layout together.
						criteria.DocumentElement.AppendChild(criteria.ImportNode(rows, true));
					}
				}
				// Marks rows that fail the column filters with UI_Hidden before the transform
				// runs.
				FilterDatasetServer(criteria);

			}

			string sName = criteria.DocumentElement.GetAttribute("Name");
			if (sName == String.Empty)
				sName = "New Excel";
			Misc.LocalizeLegend(criteria, this.userInfo.Language, this.sessionKey);

			System.Xml.Xsl.XsltArgumentList xsltListArgs = new System.Xml.Xsl.XsltArgumentList();
			System.Xml.Xsl.XslTransform xTrans = new System.Xml.Xsl.XslTransform();
			string exportFormat = criteria.DocumentElement.GetAttribute("ExportFormat");
			// Row[5000] exists only when there are at least 5000 rows, so such large sets are
			// always exported as CSV whatever format was asked for.
			if (exportFormat != "CSV" && criteria.DocumentElement.SelectSingleNode(@"Rows/Row[5000]") != null)
				exportFormat = "CSV";

			// Any format other than CSV falls to the default branch and the Excel stylesheet.
			sExt = ".xls";
			switch (exportFormat)
			{
				case "CSV" :
					sExt = ".csv";
					xTrans.Load(System.AppDomain.CurrentDomain.BaseDirectory + @"MIVERIXAnalysis\Export\XSL\CSV_Dataset.xsl");
					xTrans.Transform(criteria.CreateNavigator(), xsltListArgs, output, null);
					break;
				default:
					xTrans.Load(System.AppDomain.CurrentDomain.BaseDirectory + @"MIVERIXAnalysis\Export\XSL\Excel_Dataset.xsl");
					xTrans.Transform(criteria.CreateNavigator(), xsltListArgs, output, null);
					break;
			}

			return output;
		}

		/// <summary>
		/// Sets or clears UI_Hidden on every row according to the column filters, unless filtering
		/// is flagged to happen on the server.
		/// </summary>
		public void FilterDatasetServer(XmlDocument criteria)
		{
			XmlElement cr = criteria.DocumentElement;
			// With ExecuteFiltersOnServerSide = '1' the rows are left untouched, including any
			// UI_Hidden they already carry.
			XmlNode xn = cr.SelectSingleNode(@"SetFilters[@ExecuteFiltersOnServerSide = '1']");
			if (xn != null)
				return;

			XmlNodeList rows = cr.SelectNodes(@"Rows/*");
			// Only columns with all three of IsFilter, FilterValue and FieldName count as filters.
			XmlNodeList filters = cr.SelectNodes(@"Columns/*[@IsFilter and @FilterValue and @FieldName]");
			bool isFiltering = filters.Count > 0;


			foreach (XmlElement r in rows)
			{
				if (isFiltering)
				{
					// A row stays visible only when it passes every filter; with no filters every
					// row is shown.
					if (FilterDatasetRow(r, filters))
						r.RemoveAttribute(@"UI_Hidden");
					else
						r.SetAttribute(@"UI_Hidden", @"1");
				}
				else
				{
					r.RemoveAttribute(@"UI_Hidden");
				}

			}
		}

		/// <summary>
		/// Returns true when the row passes all filters; the first failing filter returns false,
		/// and an unknown DataType or FilterOP never rejects.
		/// </summary>
		public bool FilterDatasetRow(XmlElement xRow, XmlNodeList xFilters)
		{
			string cellVal, fltVal, fltVal2;
			double cellValN, fltValN, fltValN2;
			foreach (XmlElement xFilter in xFilters)
			{
				fltVal = xFilter.GetAttribute(@"FilterValue");
				fltVal2 = xFilter.GetAttribute(@"FilterValueTo");
				// Without FilterValueTo the range collapses to the single FilterValue, so
				// "between" then acts like "=".
				if (fltVal2 == string.Empty)
					fltVal2 = fltVal;
				// The row attribute named by FieldName is compared; a missing attribute compares
				// as an empty string.
				cellVal = xRow.GetAttribute(xFilter.GetAttribute("FieldName"));
				switch (xFilter.GetAttribute(@"DataType"))
				{
					case @"DistinctSingle" :
						if (cellVal != fltVal)
							return false;
						break;
					case @"string" :
						switch (xFilter.GetAttribute(@"FilterOP"))
						{
							case @"=" :
								if (cellVal != fltVal)
									return false;
								break;
							case @"contains" :
								if (cellVal.IndexOf(fltVal) == -1)
									return false;
								break;
							case @"sw" :
								// "sw" passes only when the filter text occurs at position 0, i.e.
								// the cell starts with it.
								if (cellVal.IndexOf(fltVal) != 0)
									return false;
								break;
						}
						break;
					case @"number" :
						// Cell and filter values must parse as doubles; an empty or non-numeric
						// value throws FormatException, even for operators that ignore
						// FilterValueTo.
						cellValN = double.Parse(cellVal);
						fltValN= double.Parse(fltVal);
						fltValN2 = double.Parse(fltVal2);
						switch (xFilter.GetAttribute(@"FilterOP"))
						{
							case @"=" :
								if (cellValN != fltValN)
									return false;
								break;
							// Both ends are inclusive: with 10 and 20, cells 10 and 20 pass and
							// 20.5 fails.
							case @"between" :
								if (cellValN < fltValN || cellValN > fltValN2)
									return false;
								break;
							case @">" :
								if (cellValN <= fltValN)
									return false;
								break;
							case @"<" :
								if (cellValN >= fltValN)
									return false;
								break;
						}
						break;
					case @"enum" :
						// FilterValue must be a comma-wrapped list: ",A,B," passes a cell of B,
						// while "A,B" rejects A because there is no leading comma.
						if (fltVal.IndexOf("," + cellVal + ",") == -1)
							return false;
						break;
					case @"DistinctMulty" :
						if (fltVal.IndexOf("," + cellVal + ",") == -1)
							return false;
						break;
				}
			}
			return true;
		}

		/// <summary>
		/// Always exports an Excel file through the group-by stylesheet, after localising the
		/// legend.
		/// </summary>
		public Stream ExportGroupbySet(XmlDocument criteria, Stream output, out string sExt)
		{
			sExt = ".xls";
			string sName = criteria.DocumentElement.GetAttribute("Name");
			if (sName == String.Empty)
				sName = "New Excel";
			Misc.LocalizeLegend(criteria, this.userInfo.Language, this.sessionKey);
			System.Xml.Xsl.XsltArgumentList xsltListArgs = new System.Xml.Xsl.XsltArgumentList();
			System.Xml.Xsl.XslTransform xTrans = new System.Xml.Xsl.XslTransform();
			xTrans.Load(System.AppDomain.CurrentDomain.BaseDirectory + @"MIVERIXAnalysis\Export\XSL\Excel_GroupbySet.xsl");
			xTrans.Transform(criteria.CreateNavigator(), xsltListArgs, output, null);
			return output;
		}

		/// <summary>
		/// Saves the posted reports menu over ReportsMenu.xml after dropping elements flagged with
		/// Status 8 and clearing all other Status flags.
		/// </summary>
		public string SaveReportStructure(Stream stream)
		{
			XmlDocument xmlDoc = new XmlDocument();
			xmlDoc.XmlResolver = null;
			xmlDoc.Load(stream);

			// Only the first element carrying Selected is cleared.
			XmlElement xe = (XmlElement)xmlDoc.SelectSingleNode(@"//*[@Selected]");
			if (xe != null)
			{
				xe.RemoveAttribute(@"Selected");
			}

			string reportId, reportPath, Status;
			// Report elements with Status 8 are handled first so that their report files are
			// deleted before the nodes are removed.
			XmlNodeList nl = xmlDoc.SelectNodes("//Report[@Status = '8']");

			foreach (XmlElement xReport in nl)
			{
				reportId = xReport.GetAttribute(@"Id");
				reportPath = this.getReportPath(reportId);
				// File.Delete does nothing if the file is already gone; getReportPath throws for
				// an id whose path leaves the reports folder.
				File.Delete(reportPath);
				xReport.ParentNode.RemoveChild(xReport);
			}

			// Every remaining Status attribute is removed, and any other element still flagged 8
			// is dropped without touching files.
			nl = xmlDoc.SelectNodes("//*[@Status]");
			foreach (XmlElement xe1 in nl)
			{
				Status = xe1.GetAttribute(@"Status");
				xe1.RemoveAttribute("Status");
				if ("8" == Status)
				{
					xe1.ParentNode.RemoveChild(xe1);
				}
			}

			reportPath = System.AppDomain.CurrentDomain.BaseDirectory + @"Resources\Reports\ReportsMenu.xml";
			xmlDoc.Save(reportPath);
			return "<Cache Path='" + reportPath + "'/>";
		}

		/// <summary>
		/// Stores the posted document as the report file named by its root ReportId attribute and
		/// returns that path.
		/// </summary>
		public string SaveReportCache(Stream stream)
		{
			XmlDocument xmlDoc = new XmlDocument();
			xmlDoc.XmlResolver = null;
			xmlDoc.Load(stream);
			string sReportID = xmlDoc.DocumentElement.GetAttribute("ReportId");
			string sPath = getReportPath(sReportID);
			xmlDoc.Save(sPath);

			return "<Cache Path='" + sPath + "'/>";
		}

		/// <summary>
		/// Loads the stored report entity, puts the processed posted XML into it as text, wraps it
		/// in an Action element and saves it through the entity.
		/// </summary>
		public string SaveReport(string UID, bool isPublic, Stream strm, bool isAdmin)
		{
			XmlDocument xmlData = new XmlDocument();

			XmlDocument xmlPostData = new XmlDocument();
			xmlPostData.XmlResolver = null;
			xmlPostData.Load(strm);

			isPublic = true;

			if (isPublic)
			{
				MIVERIX.SYVELIN.Entities.PublicReport.PublicReport report = new MIVERIX.SYVELIN.Entities.PublicReport.PublicReport(sessionKey);
				xmlData.Load(report.getEntityExtended(Int32.Parse(UID)));
			}
			else
			{
				MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport report = new MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport(sessionKey);
				xmlData.Load(report.getEntityExtended(Int32.Parse(UID)));
			}

			// The stored entity's root is given Status 2 before being handed to save.
			xmlData.DocumentElement.SetAttribute("Status", "2");

			// Metadata processing runs before the cache restore below.
			this.GetPresentationForSave(xmlPostData.DocumentElement);
			
			if (!isAdmin && this.useEnhancedSecurity)
			{
				// Each SQL query that names a report R has its cache entry refreshed first, so
				// RestoreDashboardFromCache has something to restore from.
				foreach (XmlElement xQuery in xmlPostData.SelectNodes("*/DashboardDataSources/*[@DataSourceType = 'SQL']/Query[@R]"))
					CheckDashboardCache(xQuery.GetAttribute("R"), "DQuery_" + xQuery.GetAttribute("R") + "_" + xQuery.GetAttribute("D"));
				DashboardMetaData.DashboardCaching.RestoreDashboardFromCache(xmlPostData);
			}

			// The posted XML is stored as escaped text inside the entity root, which GetReport
			// later parses back out of InnerText.
			xmlData.DocumentElement.InnerText = xmlPostData.InnerXml;

			// Appending the existing root to Action detaches it from the document, which lets
			// Action become the only root element.
			XmlElement xActionElem = xmlData.CreateElement("Action");
			xActionElem.AppendChild(xmlData.DocumentElement);
			xmlData.AppendChild(xActionElem );

			object result;
			if (isPublic)
			{
				MIVERIX.SYVELIN.Entities.PublicReport.PublicReport report = new MIVERIX.SYVELIN.Entities.PublicReport.PublicReport(sessionKey);
				result = report.save(xmlData);
			}
			else
			{
				MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport report = new MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport(sessionKey);
				result = report.save(xmlData);
			}

			// The returned Id is included only when save returned a value other than null or
			// DBNull.
			if (result != null && result !=DBNull.Value)
			{
				Int64 resultId = Convert.ToInt64(result);
				return "<Message Description='Saved Successfully' Number='1' Id='" + resultId + "'/>";
			}
			else
			{
				return "<Message Description='Saved Successfully' Number='1'/>";

			}
		}


		/// <summary>
		/// Dispatches on the root element name to the matching metadata preparer; any other name is
		/// left unchanged.
		/// </summary>
		public void GetPresentationForSave(System.Xml.XmlElement xReport)
		{
			XmlDocument locale = MIVERIXDictionary.GetULanguage(userInfo.Language, sessionKey);
			switch (xReport.Name)
			{
				case "Presentation":
					PresentationviewerMetaData.GetMetaData_ForSave(xReport, locale);
					break;
				case "Dashboard":
					DashboardMetaData.GetMetaData_ForSave(xReport, locale);
					break;
				case "Criteria":
					OlapviewerMetaData.GetMetaData_ForSave(xReport, locale);
					break;
				default:
					break;
			}
		}


		/// <summary>
		/// Loads a report entity and parses the report XML held as text in its root, tagging it
		/// with RMD and ReportName.
		/// </summary>
		public XmlDocument GetReport(string UID, bool isPublic)
		{
			XmlDocument xmlData = new XmlDocument();
			isPublic = true;

			if (isPublic)
			{
				MIVERIX.SYVELIN.Entities.PublicReport.PublicReport report = new MIVERIX.SYVELIN.Entities.PublicReport.PublicReport(sessionKey);
				xmlData.Load(report.getEntityExtended(Int32.Parse(UID)));
			}
			else
			{
				MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport report = new MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport(sessionKey);
				xmlData.Load(report.getEntityExtended(Int32.Parse(UID)));
			}

			XmlDocument reportDoc = new XmlDocument();
			// The report document is the entity root's InnerText parsed as XML, as written by
			// SaveReport.
			reportDoc.LoadXml(xmlData.DocumentElement.InnerText);

			// RMD is "public" only when the entity root is named PublicReport.
			string RMD = xmlData.DocumentElement.Name == "PublicReport"?"public":"private";
			reportDoc.DocumentElement.SetAttribute("RMD", RMD);
			
			/*
			 * Cube Access Security 
			 */
			if (userType != (int)Account.enUserTypes.Administrator)									// not the admin
			{
				// For non-administrators, only a ReportType of "0" with a non-empty CubeId is sent
				// to ValidateReport; dashboards and cube-less reports are returned unchecked.
				string reportType = reportDoc.DocumentElement.GetAttribute("ReportType");
				if (reportType == "0")							// is a report not a dashboard
				{
					string cubeId = reportDoc.DocumentElement.GetAttribute("CubeId");
					if (cubeId != null && cubeId != String.Empty)
					{
						analysisServer.ValidateReport(reportDoc);
					}
				}
			}

			reportDoc.DocumentElement.SetAttribute("ReportName", xmlData.DocumentElement.GetAttribute("Name"));

			return reportDoc;
		}

		/// <summary>
		/// Returns the stored private report entity as loaded, without parsing the report text
		/// inside it.
		/// </summary>
		public XmlDocument GetPrivateReport(string UID)
		{
			XmlDocument xmlData = new XmlDocument();
			MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport report = new MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport(sessionKey);
			xmlData.Load(report.getEntityExtended(Int32.Parse(UID)));
			return xmlData;  
		}

		public string SaveCellset(Stream stream)
		{
			XmlDocument xmlDoc = new XmlDocument();
			xmlDoc.XmlResolver = null;
			xmlDoc.Load(stream);

			// User info is fetched again from the session key, and this local hides the field of
			// the same name.
			UserInfo userInfo = MIVERIX.Operational.Authorisation.Account.getUserInfo(sessionKey);
			// One cellset file per user id, e.g. cachCellset_42.xml; each save overwrites the
			// previous one.
			string sPath = System.AppDomain.CurrentDomain.BaseDirectory + @"Resources\Reports\cachCellset_" + userInfo.UserId.ToString() + ".xml";
			xmlDoc.Save(sPath);
			return "<Cache Path='" + sPath + "'/>";
		}

		/// <summary>
		/// This function will take the inputDocument that holds the data sources, then it will loop 
		/// on it and create a data node for each of them
		/// 
		/// it will return a DataCache document holding one DashData node per data source
		/// </summary>
		/// <param name="stream">it has the data of each widget that we want getdata of(dashboard structure + state only)</param>
		/// <returns></returns>
		public XmlDocument getDashboardDataSourcesData(Stream stream)
		{
			//load the inputdocument
			XmlDocument inputDoc = new XmlDocument();
			inputDoc.XmlResolver = null;
			inputDoc.Load(stream);
			
			//create the empty output document
			XmlDocument outputDoc = new XmlDocument();
			outputDoc.AppendChild(outputDoc.CreateElement("DataCache"));

			// A lone DashboardDataSource root yields one DashData node; any other root yields one
			// per child element.
			if (inputDoc.DocumentElement.Name == "DashboardDataSource") //single wig (we need to record its data regardless of its data sources)
			{ 
				outputDoc.DocumentElement.AppendChild(getDashboardDataSourceData(outputDoc, inputDoc.DocumentElement));
			}
			else //complexe wig (its childs holds data)
			{
				//loop for each child and check type
				XmlNodeList children = inputDoc.DocumentElement.SelectNodes("*");
				foreach (XmlElement child in children)
				{
					outputDoc.DocumentElement.AppendChild(getDashboardDataSourceData(outputDoc, child));
				}
			}

			//return the output document that hold all the datasources data
			return outputDoc;
		}

		/// <summary>
		/// This function creates the data node of a dashboard data source, carrying the Id of the input node
		/// </summary>
		/// <param name="docRet">the destination document of the needed data</param>
		/// <param name="nodeReff">the source document to get the data from</param>
		/// <returns></returns>
		public XmlNode getDashboardDataSourceData(XmlDocument docRet, XmlElement nodeReff)
		{
			//create the return node
			XmlElement retNode = docRet.CreateElement("DashData");
			// A missing Id attribute gives an empty Id on the output node.
			retNode.SetAttribute("Id", nodeReff.GetAttribute("Id"));
		
			string ValueType = nodeReff.GetAttribute("ValueType");
			string DataSourceType = nodeReff.GetAttribute("DataSourceType");
			switch (ValueType)
			{
				case "Single":
					switch (DataSourceType)
					{
						case "SQL":
						case "MDX":
						case "Link":
							break;
						default:
							break;
					}
					break;
				case "Set":
					switch (DataSourceType)
					{
						case "SQL":
						case "Link":
							break;
						default:
							break;
					}
					break;
				case "Matrix":
					switch (DataSourceType)
					{
						case "SQL":
						case "MDX":
							break;
						default:
							break;
					}
					break;
				default:
					break;
			}
			//return the popluted node
			return retNode;
		}

		/// <summary>
		/// Builds the navigation document from Legend.xml, the role menu, and the public and
		/// private report lists, then adds user and display attributes.
		/// </summary>
		public XmlDocument GetNavigationData(bool isExternal)
		{
			bool TranslatePresentations = Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true");

			//Load Locale
			XmlDocument locale = MIVERIXDictionary.GetULanguage(userInfo.Language, sessionKey);

			XmlNode translations = MIVERIXDictionary.getTranslateNode(locale, MIVERIXDictionary.TranslateType.Presentations);

			//Initialise document to return
			XmlDocument xReturnDoc = null;

			XmlNodeList xNL;
			string navigationPath;
			navigationPath = System.AppDomain.CurrentDomain.BaseDirectory + @"Main\Navigation\XML\";

			//Load Main_Nav
			xReturnDoc = new XmlDocument();
			xReturnDoc.Load(navigationPath + "Legend.xml");
			MIVERIXDictionary.LocalizeLegend(xReturnDoc, locale);
			XmlElement navelem = xReturnDoc.DocumentElement;
			// UserCaption is copied only when longer than two characters.
			if(userInfo.UserCaption != null && userInfo.UserCaption.Length > 2)
			{
				navelem.SetAttribute("UserCaption", userInfo.UserCaption);
			}

			//Load Role Specific Navigation
			XmlDocument xRoleSpecificNav = new XmlDocument();
			// The menu file is picked by user type, e.g. user type 3 loads Menu_3.xml, or
			// EMenu_3.xml with IE="1" when isExternal is set.
			if (isExternal)
			{
				xReturnDoc.DocumentElement.SetAttribute("IE", "1");
				xRoleSpecificNav.Load(navigationPath + string.Format("EMenu_{0}.xml", userInfo.UserType.ToString()));
			}
			else
				xRoleSpecificNav.Load(navigationPath + string.Format("Menu_{0}.xml", userInfo.UserType.ToString()));

			//add to planels
			xReturnDoc.DocumentElement.AppendChild(xReturnDoc.ImportNode(xRoleSpecificNav.DocumentElement, true));

			/*
			 * Current User
			 */
			{
				//Load Public_Reports_Nav
				MIVERIX.SYVELIN.Entities.PublicReport.PublicReport publicReports = new MIVERIX.SYVELIN.Entities.PublicReport.PublicReport(sessionKey);
				// The same XmlDocument is reused: Load replaces its contents, and ImportNode
				// copies each list into the result before the next Load.
				xRoleSpecificNav.Load(publicReports.getEntity(sessionKey));
				// Names and group names are translated only when a translation node exists and
				// TranslatePresentations is on.
				if(translations != null)
				{
					if(TranslatePresentations)
					{
						xNL = xRoleSpecificNav.SelectNodes("*/*");
						foreach (XmlElement xE in xNL)
						{
							MIVERIXDictionary.TranslateNodeAtt(translations, xE, "Name", false);
							MIVERIXDictionary.TranslateNodeAtt(translations, xE, "GroupName", false);
						}
					}
				}
				xReturnDoc.DocumentElement.AppendChild(xReturnDoc.ImportNode(xRoleSpecificNav.DocumentElement, true));
			}

			{
				//Load Private_Reports_Nav
				MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport privateReports = new MIVERIX.SYVELIN.Entities.PrivateReport.PrivateReport(sessionKey);
				xRoleSpecificNav.Load(privateReports.getEntity(sessionKey));
				if(translations != null)
				{
					if(TranslatePresentations)
					{
						xNL = xRoleSpecificNav.SelectNodes("*/*");
						foreach (XmlElement xE in xNL)
						{
							MIVERIXDictionary.TranslateNodeAtt(translations, xE, "Name", false);
							MIVERIXDictionary.TranslateNodeAtt(translations, xE, "GroupName", false);
						}
					}
				}
				xReturnDoc.DocumentElement.AppendChild(xReturnDoc.ImportNode(xRoleSpecificNav.DocumentElement, true));
			}

			// IA="1" is set only for user types numerically below LocationManager.
			if (userInfo.UserType < (int)Account.enUserTypes.LocationManager)
				xReturnDoc.DocumentElement.SetAttribute("IA", "1");

			xReturnDoc.DocumentElement.SetAttribute("UIDir", userInfo.UIDirection);
						
			/*
			 * check if the user has a default report and attach the address to the document
			 */
			if(userInfo.DefaultReportId > 0 && userInfo.ReportType > 0)
			{
				// HomeURL is added only when the user has both a positive default report id and a
				// positive report type.
				string Path = (Misc.GetReportURLFromId(userInfo.DefaultReportId, userInfo.ReportType, false));
				xReturnDoc.DocumentElement.SetAttribute("HomeURL", Path);
			}

			/***************************************/
			//Check The Query String for a report id then convert it to a report path 
			//to be loaded in the Default Dashboard region in the Menu.htm in Switch()
			string sDefaultReportIdQS = this.request.QueryString["RID"];
			// A non-empty RID query value is passed on unchanged as DRID.
			if (sDefaultReportIdQS != null && sDefaultReportIdQS != string.Empty) //check if the query string has a RID param with an ID of the report that needs to be loaded in the default dashboard
			{
				xReturnDoc.DocumentElement.SetAttribute("DRID", sDefaultReportIdQS);
			}
			/***************************************/

			//Initialise the theme depend on Presentations theme and Language direction
			string UIT = userInfo.UITheme;
			// Example: theme "Blue" with direction "rtl" gives UIT "Blue_rtl"; any other direction
			// keeps the plain theme.
			if (userInfo.UIDirection == "rtl")
				UIT += "_rtl";
			xReturnDoc.DocumentElement.SetAttribute("UIT", UIT);
			xReturnDoc.DocumentElement.SetAttribute("UT", userInfo.UserType.ToString());

			return xReturnDoc;
		}

		/// <summary>
		/// Builds the path Resources\Reports\Report_&lt;UID&gt;.rpt under the application base
		/// directory.
		/// </summary>
		private string getReportPath(string UID)
		{
			string reportsDir = System.AppDomain.CurrentDomain.BaseDirectory + @"Resources\Reports\";
			string reportPath = reportsDir + "Report_" + UID + ".rpt";
			// Both paths are made absolute so that ".." segments in the id are resolved before
			// comparison.
			string fullReportsDir = System.IO.Path.GetFullPath(reportsDir);
			string fullReportPath = System.IO.Path.GetFullPath(reportPath);
			// An id whose resolved path falls outside the reports folder, e.g. "..\x", throws
			// ArgumentException instead of returning a path.
			if (!fullReportPath.StartsWith(fullReportsDir, StringComparison.OrdinalIgnoreCase))
				throw new ArgumentException("Invalid report id.", "UID");
			return reportPath;
		}

	}
}
