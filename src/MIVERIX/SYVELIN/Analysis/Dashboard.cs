/*
 * Resolves the live values behind a dashboard's XML definition and writes them back into that same
 * XML. The constructor loads the data-source catalogue and, when a filter element is given, fills
 * each query-driven parameter with its option list. PrepareDashboardData then sends each report to
 * a handler chosen by its Type. The handler sends every element marked ValueType 'Dynamic' through
 * GenerateDashboardValue, which picks an executor by the source's Provider code. Executors
 * substitute parameter values into the query, run it, and store the result as ParsedValue;
 * failures are written onto the element rather than thrown.
 */
using System;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Xml;
using System.Configuration;
using System.Globalization;
using System.Text.RegularExpressions;

using MIVERIX.Data;
using MIVERIX.Data.Sources;
using EntityDataSource = MIVERIX.SYVELIN.Entities.DataSource.DataSource;

namespace MIVERIX.SYVELIN.Analysis
{
	public class Dashboard
	{
        /// <summary>
        /// Session passed to every catalogue and analysis-server object this class creates.
        /// </summary>
        Guid sessionKey;
        int reportId;
        /// <summary>
        /// Filter definitions from the caller; may be null, in which case queries run with their
        /// parameter tags left unreplaced and no filter metadata is built.
        /// </summary>
        XmlElement xeFiters;
        /// <summary>
        /// Catalogue of data sources, loaded once in the constructor; GenerateDashboardValue looks
        /// up entries by their Id attribute among the root's children.
        /// </summary>
        XmlDocument xdDataSources;

        public Dashboard(Guid _sessionKey, int _reportId, XmlElement _xeFiters)
        {
            this.sessionKey = _sessionKey;
            this.reportId = _reportId;
            this.xeFiters = _xeFiters;

            EntityDataSource ds = new EntityDataSource(sessionKey);
            xdDataSources = new XmlDocument();
            xdDataSources.Load(ds.getEntity(sessionKey));

            // Parameter option lists must exist before any value is generated, because query
            // parameters read their chosen Value from these same filter elements.
            if (xeFiters != null)
            {
                prepareFilters();
            }
        }

        public void PrepareDashboardData(XmlDocument docDashboard)
        {
            XmlNodeList reports;
            // Matches Report elements at any depth under the root's Reports child, so reports
            // nested inside groups are included.
            reports = docDashboard.SelectNodes("*/Reports//Report");
            foreach (XmlElement report in reports)
            {
                PrepareDashboardReport(report);
            }

        }

        public void PrepareDashboardReport(XmlElement xeReport)
        {
            // A Type not listed here leaves the report untouched, with no error attribute.
            switch (xeReport.GetAttribute("Type"))
            {
                case "Criteria":
                    fixDashboardItem_Criteria(xeReport);
                    break;
                case "MDX":
                    fixDashboardItem_MDX(xeReport);
                    break;
                case "KPI":
                    fixDashboardItem_KPI(xeReport);
                    break;
                case "GIS":
                    fixDashboardItem_GIS(xeReport);
                    break;
                case "SQL":
                    fixDashboardItem_SQL(xeReport);
                    break;
            }

        }
        public void fixDashboardItem_Criteria(XmlElement xeReport)
        {
            string dataSource = xeReport.GetAttribute("DataSource");
            string cubeName = xeReport.GetAttribute("Cube");
            // Criteria is rewritten from the dashboard's filter selections first, so the report
            // runs with the current filter choices.
            fixOlapCriteriaFilters(xeReport.SelectSingleNode("xmlCriteria"), dataSource, cubeName);
            XmlNodeList attributes = xeReport.SelectNodes("Trends/Trend/Attributes/Attribute[@ValueType = 'Dynamic']");
            foreach (XmlElement att in attributes)
            {
                GenerateDashboardValue(att);
            }
        }

        public void fixDashboardItem_MDX(XmlElement xeReport)
        {
            XmlNodeList attributes = xeReport.SelectNodes("Trends/Trend/Attributes/Attribute[@ValueType = 'Dynamic']");
            foreach (XmlElement att in attributes)
            {
                GenerateDashboardValue(att);
            }
        }

        public void fixDashboardItem_KPI(XmlElement xeReport)
        {
            // Values, then range bounds, then trend attributes are resolved in that order; each
            // group is independent, so one failure only marks its own element.
            XmlNodeList values = xeReport.SelectNodes("Values/Value[@ValueType = 'Dynamic']");
            foreach (XmlElement val in values)
            {
                GenerateDashboardValue(val);
            }

            XmlNodeList attributes = xeReport.SelectNodes("Ranges/Range/Attributes/Attribute[@ValueType = 'Dynamic']");
            foreach (XmlElement at in attributes)
            {
                GenerateDashboardValue(at);
            }

            attributes = xeReport.SelectNodes("Trends/Trend/Attributes/Attribute[@ValueType = 'Dynamic']");
            foreach (XmlElement att in attributes)
            {
                GenerateDashboardValue(att);
            }
        }

        public void fixDashboardItem_GIS(XmlElement xeReport)
        {
            XmlNodeList attributes = xeReport.SelectNodes("Locations/Location/Attributes/Attribute[@ValueType = 'Dynamic']");
            foreach (XmlElement att in attributes)
            {
                GenerateDashboardValue(att);
            }

            attributes = xeReport.SelectNodes("Ranges/Range/Attributes/Attribute[@ValueType = 'Dynamic']");
            foreach (XmlElement range in attributes)
            {
                GenerateDashboardValue(range);
            }
        }

        public void fixDashboardItem_SQL(XmlElement xeReport)
        {
        }

        public void GenerateDashboardReportsValues(XmlElement xeData)
        {
            // Each child element of xeData is treated as a report; only its Values/Value entries
            // are resolved, not ranges or trends.
            XmlNodeList reports = xeData.SelectNodes("*");
            foreach (XmlElement report in reports)
            {
                GenerateDashboardReportValues(report);
            }

        }

        public void GenerateDashboardReportValues(XmlElement xeReport)
        {
            XmlNodeList elements = xeReport.SelectNodes("Values/Value[@ValueType = 'Dynamic']");
            foreach (XmlElement val in elements)
            {
                GenerateDashboardValue(val);
            }
        }

        public void GenerateDashboardValue(XmlElement xeValue)
        {
            string sDataSourceId = xeValue.GetAttribute("DataSource");
            // An element with no DataSource is skipped silently, keeping whatever Value it had and
            // getting no ParsedValue.
            if (sDataSourceId == null || sDataSourceId == String.Empty)
            {
                return;
            }
            XmlElement xeMetaDS = (XmlElement)xdDataSources.SelectSingleNode("*/*[@Id = '" + sDataSourceId + "']");
            if (xeMetaDS == null)
            {
                generateValueError(xeValue,"DataSource not found");
                return;
            }

            // Provider codes are matched as strings; three of them share the scalar SQL executor.
            string provider = xeMetaDS.GetAttribute("Provider");
            try
            {
                string qMethod;
                XmlElement xeCriteria;
                switch (provider)
                {
                    case "101":
                        ExecDashboardMSSQLValue(xeValue, xeMetaDS);
                        break;
                    case "102":
                        qMethod = xeValue.GetAttribute("QueryMethod");
                        if (qMethod == "mdx")
                        {
                            ExecDashboardMSMDXValue(xeValue, xeMetaDS);
                        }
                        else if (qMethod == "xmlmdx" || qMethod == "xmlmdxdesign")
                        {
                            xeCriteria = (XmlElement)xeValue.SelectSingleNode("xmlCriteria");
                            if (xeCriteria != null)
                            {
                                // The embedded criteria is merged with filter selections before
                                // execution because the executor sends the element's whole inner
                                // XML, criteria included.
                                fixOlapCriteriaFilters(xeCriteria, sDataSourceId, xeCriteria.GetAttribute("Cube"));
                            }
                            ExecDashboardMSXMLMDXValue(xeValue, xeMetaDS);
                        }
                        break;
                    case "103":
                        ExecDashboardMSSQLValue(xeValue, xeMetaDS);
                        break;
                    case "104":
                        ExecDashboardMSSQLValue(xeValue, xeMetaDS);
                        break;
                    default:
                        generateValueError(xeValue, String.Format("DataSource provider {0} not implemented", provider));
                        break;
                }
            }
            catch (Exception ex1)
            {
                generateValueError(xeValue, ex1.Message, ex1.Source);
            }
        }

        public void ExecDashboardMSSQLValue(XmlElement xeValue, XmlElement xeDS)
        {
            string sQuery = xeValue.GetAttribute("Value");
            fixParametersFilters(ref sQuery);
            string provider = xeDS.GetAttribute("Provider");
            string connectionString = xeDS.GetAttribute("ConnectionString");

            // The Id attribute must be an integer; otherwise Int32.Parse throws and the caller
            // records the error.
            double cell_value =  DataSource.execFSQL( Int32.Parse(xeDS.GetAttribute("Id")), sQuery,"");

            // The cast throws OverflowException for NaN, infinity or out-of-range doubles.
            // Math.Round on decimal rounds halves to even: 3.14159 gives 3.1, 2.25 gives 2.2, 2.35
            // gives 2.4.
            decimal parsedValue = System.Math.Round( (decimal)cell_value, 1);
            // Convert.ToString uses the current culture, so the decimal separator follows the
            // server's locale.
            xeValue.SetAttribute("ParsedValue", Convert.ToString(parsedValue));
        }

        public void ExecDashboardMSMDXValue(XmlElement xeValue, XmlElement xeDS)
        {
            AnalysisServer a = new AnalysisServer(sessionKey);
            string sQuery = xeValue.GetAttribute("Value");
            fixParametersFilters(ref sQuery);
            // AllowNull is true only when the attribute is exactly "1".
            string parsedValue = a.ExecMDXretScalar(sQuery, xeValue.GetAttribute("DataSource"),xeValue.GetAttribute("AllowNull") == "1");
            xeValue.SetAttribute("ParsedValue", parsedValue);
        }
        public void ExecDashboardMSXMLMDXValue(XmlElement xeValue, XmlElement xeDS)
        {
            AnalysisServer a = new AnalysisServer(sessionKey);
            // The element's whole inner XML is sent, so any child criteria must already be merged
            // with the filters.
            string parsedValue = a.ExecCriteriaretScalar(xeValue.InnerXml, xeValue.GetAttribute("DataSource"),xeValue.GetAttribute("AllowNull") == "1");
            xeValue.SetAttribute("ParsedValue", parsedValue);
        }


        public void fixParametersFilters(ref string query)
        {
            if (xeFiters == null)
            {
                return;
            }
            // Only the Parameters filter supplies substitutions; each parameter's tag is
            // <%=UniqueId%> and is replaced with that parameter's current Value.
            XmlNode xn = xeFiters.SelectSingleNode("Filter[@FilterType = 'Parameters']");
            if (xn != null)
            {
                string pPattern;
                XmlNodeList parameters;
                parameters = xn.SelectNodes("Parameters/Parameter");
                foreach (XmlElement parameter in parameters)
                {
                    pPattern = String.Format("<%={0}%>", parameter.GetAttribute("UniqueId"));
                    // Parameters are applied in document order, so a value containing another
                    // parameter's tag would be replaced again by a later parameter.
                    if (query.IndexOf(pPattern) != -1)
                    {
                        query = replaceQueryParameter(query, pPattern, parameter.GetAttribute("Value"));
                    }
                }
            }
        }

        /// <summary>
        /// The SQL or MDX query with each tag replaced by the value as data, never as query text: inside the query's
        /// quotes or brackets the value has their closing character doubled; elsewhere a number stands as it is and
        /// any other value as a quoted string. Tags in comments are left.
        /// </summary>
        public static string replaceQueryParameter(string query, string tag, string value)
        {
            decimal number;
            // One pass tokenises the query: quoted strings, bracketed identifiers, line comments,
            // block comments, or the bare tag. Alternatives are tried left to right, so a tag
            // inside a literal is consumed as part of that literal's match.
            return Regex.Replace(query, @"'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[(?:[^\]]|\]\])*\]|(?:--|//).*|/\*[\s\S]*?\*/|" + Regex.Escape(tag), delegate(Match m)
            {
                if (m.Value == tag)
                    return decimal.TryParse(value, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out number) ? value : "'" + value.Replace("'", "''") + "'";
                // Bracket tokens close with ]; other tokens take their first character, one of ',
                // ", - or /.
                string close = m.Value.StartsWith("[") ? "]" : m.Value.Substring(0, 1);
                // Comment tokens are returned unchanged. Inside 'x<%=P1%>' the value O'Brien gives
                // 'xO''Brien'; inside [<%=P1%>] the value a]b gives [a]]b].
                return close == "-" || close == "/" ? m.Value : m.Value.Replace(tag, value.Replace(close, close + close));
            });
        }
        public void fixOlapCriteriaFilters(XmlNode xnCriteria, String ds, String sCube)
        {
            // Filter selections are read from the document that owns the criteria, so the criteria
            // must belong to the dashboard document that also holds the Filters section.
            XmlDocument xdm = xnCriteria.OwnerDocument;
            XmlNode xnCube;
            xnCube = xdm.SelectSingleNode("*/Filters/Filter[@DataSource = '" + ds + "']/Cubes/Cube[@Name = '" + sCube + "']");
            if (xnCube == null)
            {
                return;
            }

            string dimensionName;
            XmlNode xnDimension;
            XmlElement xeMemember;
            bool isNotCalcMember;
            XmlElement xeDimension;
            XmlNodeList xnlMembers;
            XmlNode xnSlicers;
            XmlElement xeSlicer;

            // Only dimensions with at least one selected child are applied; unselected dimensions
            // leave the criteria as is.
            XmlNodeList xnlFilters = xnCube.SelectNodes("Dimension[Selection/*]");
            foreach (XmlElement xeFilter in xnlFilters)
            {
                xnlMembers = xeFilter.SelectNodes("Selection/Member");
                dimensionName = xeFilter.GetAttribute("UniqueName");
                // The first element below the criteria's children whose Dimension attribute
                // matches receives the selection; later matches are ignored.
                xnDimension = xnCriteria.SelectSingleNode("*//*[@Dimension = '" + dimensionName + "']");
                if (xnDimension != null)
                {
                    isNotCalcMember = (xnDimension.Name != "CalcMem");
                    // Existing members are removed first, so the filter selection replaces the
                    // report's own members rather than adding to them.
                    while (xnDimension.SelectSingleNode("Member") != null)
                    {
                        xnDimension.RemoveChild(xnDimension.SelectSingleNode("Member"));
                    }
                    foreach (XmlElement xeMember in xnlMembers)
                    {
                        xeMemember = (XmlElement)xnDimension.AppendChild(xeMember.CloneNode(true));
                        // For ordinary axis dimensions, members with Status "4" are widened to
                        // their children, e.g. [Geo].[Europe] becomes [Geo].[Europe].children;
                        // CalcMem targets keep their names.
                        if (isNotCalcMember && xeMemember.GetAttribute("Status") == "4")
                        {
                            xeMemember.SetAttribute("UniqueName", xeMemember.GetAttribute("UniqueName") + ".children");
                        }
                    }
                }
                else
                {
                    // A filtered dimension absent from the criteria is added as a CalcMem slicer,
                    // creating the Slicers element on first need, so the filter still restricts
                    // the query.
                    xnSlicers = xnCriteria.SelectSingleNode("Slicers");
                    if (xnSlicers == null)
                    {
                        xnSlicers = xnCriteria.AppendChild(xnCriteria.OwnerDocument.CreateElement("Slicers"));
                    }
                    xeSlicer = (XmlElement)xnSlicers.AppendChild(xnCriteria.OwnerDocument.CreateElement("CalcMem"));
                    xeSlicer.SetAttribute("Dimension", dimensionName);
                    xeSlicer.SetAttribute("Name", xeFilter.GetAttribute("Name"));

                    foreach (XmlNode xn in xnlMembers)
                    {
                        xeSlicer.AppendChild(xn.CloneNode(true));
                    }
                }
            }

        }

        void prepareFilters()
        {
            string qSql, rowsXml, qValue, qText, DS, defaultValue, rowValue, rowText;
            XmlDocument xmlFilterList;
            XmlNodeList filterRows;
            XmlElement paramOption;
            XmlNode xn;
            int iRowIndex;

            // Only parameters with DataType QuerySQL are filled from a database; other parameter
            // types keep their stored options.
            XmlNode xnParams = xeFiters.SelectSingleNode("Filter[@FilterType = 'Parameters']");
            if (xnParams != null)
            {
                XmlNodeList queryParameters = xnParams.SelectNodes("Parameters/Parameter[@DataType = 'QuerySQL']");
                foreach (XmlElement parameter in queryParameters)
                {
                    try
                    {
                        // Old Member options are cleared so options from earlier loads are
                        // replaced, not duplicated.
                        xn = parameter.SelectSingleNode("Member");
                        while (xn != null)
                        {
                            parameter.RemoveChild(xn);
                            xn = parameter.SelectSingleNode("Member");
                        }
                        qValue = parameter.GetAttribute("ValueField");
                        qText = parameter.GetAttribute("TextField");
                        // A missing QueryStr throws here and a non-integer DataSource throws
                        // below; both are caught and hide the parameter.
                        qSql = parameter.SelectSingleNode("QueryStr").InnerText;
                        DS = parameter.GetAttribute("DataSource");

                        rowsXml = DataSource.execSQLRetRecsAsXml( Int32.Parse(DS), qSql);

                        xmlFilterList = new XmlDocument();
                        xmlFilterList.LoadXml(rowsXml);



                        filterRows = xmlFilterList.SelectNodes("*/Rows/Row");
                        if (filterRows.Count == 0)
                        {
                            // An empty result is treated like a failure, so a parameter with no
                            // options is hidden with this message.
                            throw new Exception("No rows found");
                        }

                        defaultValue = parameter.GetAttribute("DefaultValue");
                        iRowIndex = 0;
                        foreach (XmlElement filterRow in filterRows)
                        {
                            rowValue = filterRow.GetAttribute(qValue);
                            rowText = filterRow.GetAttribute(qText);
                            if (iRowIndex == 0)
                            {
                                // Without a DefaultValue, the first row becomes the parameter's
                                // Value, overwriting any Value already present.
                                if (defaultValue == null || defaultValue == String.Empty)
                                {
                                    parameter.SetAttribute("Value", rowValue);
                                }
                            }
                            paramOption = (XmlElement)parameter.AppendChild(parameter.OwnerDocument.CreateElement("Member"));
                            paramOption.SetAttribute("Value", rowValue);
                            paramOption.SetAttribute("Text", rowText);
                            iRowIndex++;
                        }
                    }
                    catch (Exception e)
                    {
                        // The failing parameter stays in the XML, flagged Hidden with the error
                        // text, and other parameters are still processed.
                        parameter.SetAttribute("Hidden", "1");
                        parameter.SetAttribute("Error", e.Message);
                    }

                }
            }
        }

        void generateValueError(XmlElement xeValue, String ErrorDescription)
        {
            generateValueError(xeValue, ErrorDescription, null);
        }

        void generateValueError(XmlElement xeValue, String ErrorDescription, String errorSource)
        {
            // The query text is moved to ErrorMeta and Value is overwritten with the message, so
            // the original query survives only in ErrorMeta.
            xeValue.SetAttribute("Error", "1");
            xeValue.SetAttribute("ErrorDescription", ErrorDescription);
            xeValue.SetAttribute("ErrorMeta", xeValue.GetAttribute("Value"));
            if (errorSource != null)
            {
                xeValue.SetAttribute("ErrorSorce", errorSource);
            }
            xeValue.SetAttribute("Value", ErrorDescription);

        }






        /// <summary>
        /// Read once when the type is initialised; used only by the non-Oracle branch of
        /// getHierarchy.
        /// </summary>
        private static String m_warehouseConnectionString = ConfigurationSettings.AppSettings["ConnectionStringWH"];

        /// <summary>
        /// Builds an SQL fragment from all Member elements two levels below the document root.
        /// Paths starting with / search from the root of xeFiters' document, not from xeFiters
        /// itself.
        /// </summary>
        string generateSQLFilterString()
        {
            String sqlSegment = "";
            if (xeFiters != null)
            {
                bool notFirst;
                XmlNodeList filterselections;
                // A member with Id 0, the "All" root produced by getHierarchy, means no
                // restriction, so an empty string is returned.
                if (xeFiters.SelectNodes("/*/*/Member[@Id=0]").Count == 0)
                {
                    filterselections = xeFiters.SelectNodes("/*/*/Member");

                    if (filterselections.Count > 0)
                    {
                        sqlSegment += @" and TC_CYCLE_ID  in (";
                        notFirst = false;
                        foreach (XmlElement xeitem in filterselections)
                        {
                            if (notFirst)
                            {
                                sqlSegment += ","; ;
                            }
                            else
                            {
                                notFirst = true;
                            }
                            // Values are joined as written: members 3 and 7 give " and TC_CYCLE_ID
                            // in (3,7)".
                            sqlSegment += xeitem.GetAttribute("Value");
                        }
                        sqlSegment += ")";
                    }
                }

            }
            return sqlSegment;
        }

        /// <summary>
        /// Builds a standalone document whose root Error element carries the number, source,
        /// message and failing SQL as attributes.
        /// </summary>
        public static XmlDocument getErrorDom(String ErrorNumber, String ErrorSource, String ErrorDescription, String sql)
        {
            XmlDocument xdoc = new XmlDocument();
            XmlElement xeError = xdoc.CreateElement("Error");
            xeError.SetAttribute("Number", ErrorNumber);
            xeError.SetAttribute("Source", ErrorSource);
            xeError.SetAttribute("Description", ErrorDescription);
            xeError.SetAttribute("SQL", sql);
            xdoc.AppendChild(xeError);
            return xdoc;
        }

        public void GenerateFiltersMetadata()
        {
            if (xeFiters == null)
            {
                return;
            }

            // Only the filter with Id 'Categories' gets metadata, built from its own SQL
            // attribute.
            XmlElement cat_filter = (XmlElement)xeFiters.SelectSingleNode("Filter[@Id = 'Categories']");
            if (cat_filter == null)
            {
                return;
            }
            String sql = cat_filter.GetAttribute("SQL");
            bool isOracle = (cat_filter.GetAttribute("Source") == "oracle");
            XmlNode metaData = cat_filter.SelectSingleNode("Metadata");
            XmlElement rootHierarchy = getHierarchy(sql, isOracle);
            // The hierarchy belongs to another document and must be imported before appending.
            // When the query fails, the Error element from getHierarchy is appended instead.
            metaData.AppendChild(metaData.OwnerDocument.ImportNode(rootHierarchy, true));
        }

        public XmlElement getHierarchy(String sql, bool isOracle)
        {
            XmlDocument retVal;
            XmlDocument recordset;
            XmlElement rootMember;
            try
            {
                // Source "oracle" selects the Oracle reader; any other value runs against the
                // warehouse connection string.
                recordset = isOracle ? OracleDal.execSQLRetXML(sql) : SQLDal.execSQLRetXML2(m_warehouseConnectionString, sql);

                retVal = new XmlDocument();
                // A root "All" member with Id 0 and Leaf 0 heads a flat two-level tree.
                rootMember = (XmlElement)retVal.AppendChild(retVal.CreateElement("Member"));
                rootMember.SetAttribute("Id", "0");
                rootMember.SetAttribute("Name", "All");
                rootMember.SetAttribute("Id", "0");
                rootMember.SetAttribute("Leaf", "0");
                XmlNodeList rows = recordset.SelectNodes("*/Member");
                foreach (XmlElement row in rows)
                {
                    // Shallow import copies the row's attributes but not its child nodes.
                    XmlElement xm = (XmlElement)rootMember.AppendChild(retVal.ImportNode(row, false));
                    // Uppercase ID, VALUE and NAME are copied to the mixed-case names the filter
                    // uses; the uppercase originals remain.
                    xm.SetAttribute("Id", xm.GetAttribute("ID"));
                    xm.SetAttribute("Value", xm.GetAttribute("VALUE"));
                    xm.SetAttribute("Name", xm.GetAttribute("NAME"));
                    // Each row becomes a leaf directly under the "All" root.
                    xm.SetAttribute("ParentId", "0");
                    xm.SetAttribute("Leaf", "1");
                }
                
                return rootMember;
            }
            catch (Exception exm)
            {
                // Errors are returned as an Error element, not thrown, so callers receive an
                // element either way.
                XmlDocument xmlErrorDom = getErrorDom("-9999", exm.Source, exm.Message, sql);
                return xmlErrorDom.DocumentElement;
            }
        }


	}
}
