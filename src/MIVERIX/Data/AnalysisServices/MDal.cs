/*
 * Reads cube metadata from Analysis Services through ADOMD.NET and turns it, or the results of MDX
 * queries, into XML for a client grid. Each public operation opens its own connection through
 * getConnection and disposes it before returning. The connection string comes from a stored
 * procedure chosen by the UseRolesSec setting. Query results pass through execMDXRetXMLElem, which
 * nests axis tuples into Member and Set trees and hangs Cell elements under row members. Grid
 * definitions in XML are flattened by fixXMDXL and translated by recursive create*MDX helpers,
 * which append their WITH definitions to one shared string. _connection and _cube are filled only
 * while execXMDXLRetXML converts, so getPath can resolve member ancestry.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;
using System.Data.SqlClient;
using System.Data;
using Microsoft.AnalysisServices.AdomdClient;
using MIVERIX.Data.SqlClient;
using MIVERIX.Data.OleDb;
using PropertyCollection = Microsoft.AnalysisServices.AdomdClient.PropertyCollection;

namespace MIVERIX.Data.AnalysisServices {
    /// <summary>
    /// Provides Data Access functionality for Microsoft Server Analysis Services 2000 and 2005
    /// </summary>
    public class MDal : IDisposable {
        const int SQLDal2000Provider = 1020;
        const int SQLDal2005Provider = 102;
        /// <summary>
        /// Action type codes are distinct powers of two, so callers can combine several of them
        /// with a bitwise OR into one value.
        /// </summary>
        public const int actionTypeUrl = 1;
        public const int actionTypeHtml = 2;
        public const int actionTypeStatement = 4;
        public const int actionTypeDataset = 8;
        public const int actionTypeRowset = 16;
        public const int actionTypeCommandline = 32;
        public const int actionTypeReport = 128;
        public const int actionTypeDrillThrough = 256;
        /// <summary>
        /// Coordinate type codes are consecutive values, not flags. getActions(xmdxl) and
        /// executeDrillThroughAction always send actionCoordinateCell as the COORDINATE_TYPE
        /// restriction.
        /// </summary>
        public const int actionCoordinateCube = 1;
        public const int actionCoordinateDimension = 2;
        public const int actionCoordinateLevel = 3;
        public const int actionCoordinateMember = 4;
        public const int actionCoordinateSet = 5;
        public const int actionCoordinateCell = 6;
        /// <summary>
        /// Invocation codes are powers of two. The convenience overloads of getActions and
        /// executeDrillThroughAction pass 0 in the INVOCATION restriction instead of one of these.
        /// </summary>
        public const int actionInvocationInteractive = 1;
        public const int actionInvocationOpen = 2;
        public const int actionInvocationBatch = 4;

        #region constructor and destructor
        /// <summary>
        /// Static members do most of the work. An instance is needed only for the MDX-building
        /// methods, which read _connection and _cube.
        /// </summary>
        public MDal() {
        }

        /// <summary>
        /// Holds nothing to release: every operation wraps its AdomdConnection in a using block,
        /// and _connection is cleared after each conversion.
        /// </summary>
        public void Dispose() {
        }
        #endregion

        /// <summary>
        /// Element names written into cellset XML and read back from it. COLS_TAGNAME and
        /// ROWS_TAGNAME must stay equal to the "xAxis" and "yAxis" names that drillMemberRetXML and
        /// the converters look for.
        /// </summary>
        private const string MEMBER_TAGNAME = "Member"; 
        private const string COLSCOL_TAGNAME = "xAxis";
        private const string ROWSCOL_TAGNAME = "yAxis";
        private const string COLS_TAGNAME = "xAxis";
        private const string ROWS_TAGNAME = "yAxis";
        /// <summary>
        /// MDX fragments are joined by plain concatenation, so their leading and trailing spaces
        /// are what keep keywords apart. For example, SELECT + axis + ON_COLUMNS yields "select
        /// {...}  on columns, ".
        /// </summary>
        private const string WITH = "with ";
        private const string MEMBER = " member ";
        private const string PLUS = " +  ";
        private const string AS = " as ";
        private const string SELECT = "select ";
        private const string ON_COLUMNS = " on columns, ";
        private const string ON_ROWS = " on rows ";
        private const string FROM = " from ";
        private const string WHERE = " where ";
        private const string COMMA = ", ";
        private const string END_MDX = ")";
        private const string CROSSJOIN = " crossjoin(";
        private const string NON_EMPTY = " non empty ";
        private const string nonEmptyFunc = "NONEMPTY(";
        /// <summary>
        /// Attribute and element names shared by the XML writers and the XMDXL readers.
        /// FUNCTION_ATTR also serves as the element name for function nodes.
        /// </summary>
        private const string UNIQUE_NAME_ATTR = "UniqueName";
        private const string FUNCTION_ATTR = "Function";
        private const string PARAMS_ATTR = "Params";
        /// <summary>
        /// Written as Value and FV when a cell has no value or reading it throws.
        /// </summary>
        private const string NAN  = "NaN";
        /// <summary>
        /// Cube resolved by convertXmdxl2Mdx when _connection is open. While it is null, getPath
        /// returns null and the member comparisons in createSetMDX fall back to raw unique names.
        /// </summary>
        private CubeDef _cube = null;
        /// <summary>
        /// Set only inside execXMDXLRetXML, for the duration of the convertXmdxl2Mdx call, and
        /// reset to null afterwards.
        /// </summary>
        private AdomdConnection _connection = null;

        /// <summary>
        /// Lists the visible cubes as a Cubes element carrying ServerVersion, with one Cube element
        /// per cube holding its Name, Caption and Description.
        /// </summary>
        public static String getCubes(Guid sessionKey, int sourceId) {
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                xmlWriter.WriteStartElement("Cubes");
                xmlWriter.WriteAttributeString("ServerVersion", conn.ServerVersion);
                CubeCollection cubes = conn.Cubes;
                for (int i = 0; i < cubes.Count; i++) {
                    CubeDef cube = cubes[i];
                    if (cube.Name[0] == '$') {
                        continue; //Ignore "hidden" cubes
                    }
                    xmlWriter.WriteStartElement("Cube");
                    xmlWriter.WriteAttributeString("Name", cube.Name);
                    xmlWriter.WriteAttributeString("Caption", cube.Caption);
                    xmlWriter.WriteAttributeString("Description", cube.Description);
                    xmlWriter.WriteEndElement();
                }
                xmlWriter.WriteEndElement();
                // Closing the XmlTextWriter flushes its buffered output into the StringWriter.
                // Reading sw before this could return truncated XML.
                xmlWriter.Close();
                conn.Close();
                return sw.ToString();
            }
        }

        /// <summary>
        /// Produces the whole cube tree in one pass: Dimensions, each with Hierarchies, each with
        /// Levels, then NamedSets, all inside one Cube element. Only the first level of each
        /// hierarchy also gets a Members list, so output size grows with the number of top-level
        /// members rather than with every member of the cube.
        /// </summary>
        public static string getCubeSchema(Guid sessionKey, int sourceId, string cubeName) {
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                CubeDef cube = conn.Cubes[cubeName];
                xmlWriter.WriteStartElement("Cube");
                xmlWriter.WriteAttributeString("Name", cube.Name);
                DimensionCollection dimensions = cube.Dimensions;
                xmlWriter.WriteStartElement("Dimensions");
                for (int i = 0; i < dimensions.Count; i++) {
                    Dimension dim = dimensions[i];

                    xmlWriter.WriteStartElement("Dimension");
                    // Id is the name with spaces turned into underscores, so "Sales Territory"
                    // becomes "Sales_Territory". Other characters are kept.
                    xmlWriter.WriteAttributeString("Id", dim.Name.Replace(" ", "_"));
                    xmlWriter.WriteAttributeString("Name", dim.Name);
                    xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, dim.UniqueName);
                    // The DimensionType enum is written as its integer value rather than its name.
                    xmlWriter.WriteAttributeString("DimensionType", Convert.ToInt32(dim.DimensionType).ToString());
                    xmlWriter.WriteAttributeString("Caption", dim.Caption);

                    HierarchyCollection hierarchies = dim.Hierarchies;
                    xmlWriter.WriteStartElement("Hierarchies");
                    for (int j = 0; j < hierarchies.Count; j++) {
                        Hierarchy hierarchy = hierarchies[j];
                        xmlWriter.WriteStartElement("Hierarchy");
                        xmlWriter.WriteAttributeString("Id", hierarchy.Name.Replace(" ", "_"));
                        xmlWriter.WriteAttributeString("Name", hierarchy.Name);
                        xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, hierarchy.UniqueName);
                        xmlWriter.WriteAttributeString("ParentDimension", hierarchy.ParentDimension.UniqueName);
                        // HIERARCHY_ORDINAL is read from the provider's property bag.
                        // Convert.ToString turns a null value into an empty string.
                        xmlWriter.WriteAttributeString("Ordinal", Convert.ToString(hierarchy.Properties["HIERARCHY_ORDINAL"].Value));
                        xmlWriter.WriteAttributeString("DefaultMember", hierarchy.DefaultMember);
                        xmlWriter.WriteStartElement("Levels");
                        for (int k = 0; k < hierarchy.Levels.Count; k++) {
                            Level l = hierarchy.Levels[k];
                            xmlWriter.WriteStartElement("Level");
                            xmlWriter.WriteAttributeString("Name", l.Name);
                            xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, l.UniqueName);
                            xmlWriter.WriteAttributeString("Caption", l.Caption);
                            xmlWriter.WriteAttributeString("LevelNumber", Convert.ToString(l.LevelNumber));
                            // Here Level repeats LevelNumber, whereas writeDimensionSchemaXml
                            // writes the zero-based loop index into the same attribute.
                            xmlWriter.WriteAttributeString("Level", Convert.ToString(l.LevelNumber));
                            xmlWriter.WriteAttributeString("LevelType", Convert.ToString(l.LevelType));
                            if (l.LevelProperties.Count > 0) {
                                xmlWriter.WriteStartElement("Properties");
                                foreach (LevelProperty lp in l.LevelProperties) {
                                    xmlWriter.WriteStartElement("Property");
                                    xmlWriter.WriteAttributeString("Name", lp.Caption);
                                    xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, lp.UniqueName);
                                    xmlWriter.WriteEndElement();
                                }
                                xmlWriter.WriteEndElement();
                            }
                            // Only the first level (k == 0) lists its members, which keeps this
                            // call from fetching every member of deep hierarchies.
                            if (k == 0) {
                                xmlWriter.WriteStartElement("Members");
                                MemberCollection members = l.GetMembers();
                                for (int m = 0; m < members.Count; m++) {
                                    Member member = members[m];

                                    // Measures are looked up in cube.Measures by name so
                                    // writeMeasureXml can add the measure's description and
                                    // measure group. Formula members and ordinary members both go
                                    // through writeMemberXml.
                                    if (member.Type == MemberTypeEnum.Measure) {
                                        writeMeasureXml(ref xmlWriter, member, cube.Measures[member.Name]);
                                    }
                                    else if (member.Type == MemberTypeEnum.Formula) {
                                        writeMemberXml(ref xmlWriter, members[m]);
                                    }
                                    else {
                                        writeMemberXml(ref xmlWriter, members[m]);
                                    }
                                }
                                xmlWriter.WriteEndElement();
                            }

                            xmlWriter.WriteEndElement();
                        }

                        // Closes Levels, then Hierarchy. These end calls must balance the starts
                        // above, because XmlTextWriter nests purely by call order.
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteEndElement();
                    }
                    // Closes Hierarchies, then Dimension.
                    xmlWriter.WriteEndElement();
                    xmlWriter.WriteEndElement();
                }


                xmlWriter.WriteEndElement();//</Dimensions>
                NamedSetCollection namedSetCollection;
                NamedSet ns;
                namedSetCollection = cube.NamedSets;
                xmlWriter.WriteStartElement("NamedSets");
                // Unlike writeNamedSetsXml, this loop also writes each set's Expression.
                for (int i = 0; i < namedSetCollection.Count; i++) {
                    ns = namedSetCollection[i];
                    xmlWriter.WriteStartElement("NamedSet");
                    xmlWriter.WriteAttributeString("Name", ns.Name);
                    xmlWriter.WriteAttributeString("Expression", ns.Expression);
                    xmlWriter.WriteAttributeString("Cube", ns.ParentCube.Name);
                    // DIMENSIONS comes from the named set's property collection and is written as
                    // text.
                    xmlWriter.WriteAttributeString("Dimension", ns.Properties["DIMENSIONS"].Value.ToString());
                    xmlWriter.WriteEndElement();
                }
                xmlWriter.WriteEndElement();
                xmlWriter.WriteEndElement();//</Cube>
                xmlWriter.Close();
                conn.Close();
                return sw.ToString();
            }
        }

         /// <summary>
        /// Retruns the XML conforming OLAP cube schema data 
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <returns></returns>
        public static string getDimSchema(Guid sessionKey, int sourceId, string cubeName, string dimName) {
            // Looks up dimName as a hierarchy unique name, not a dimension name, and writes that
            // one hierarchy inside a Cube element, followed by the cube's named sets. The
            // Dimension element's attributes come from the hierarchy, and Attributed is always
            // written as 0.
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                CubeDef cube = conn.Cubes[cubeName];
                Hierarchy hierarchy = (Hierarchy)cube.GetSchemaObject(SchemaObjectType.ObjectTypeHierarchy, dimName);

                xmlWriter.WriteStartElement("Cube");    
                xmlWriter.WriteStartElement("Dimension");
                xmlWriter.WriteAttributeString("Id", hierarchy.Name.Replace(" ", "_"));
                xmlWriter.WriteAttributeString("Name", captionAsName ? hierarchy.Caption : hierarchy.Name);
                xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, hierarchy.UniqueName);
                xmlWriter.WriteAttributeString("Caption", hierarchy.Caption);
                // Must run while the Dimension start tag is still open: writeDimensionSchemaXml
                // first adds attributes to it and only then starts child elements.
                writeDimensionSchemaXml(ref xmlWriter, cube, hierarchy.ParentDimension, hierarchy, false);
                xmlWriter.WriteEndElement();
                // NamedSets is written as a sibling of Dimension inside Cube, after the Dimension
                // element is closed.
                writeNamedSetsXml(ref xmlWriter, cube.NamedSets);
                xmlWriter.WriteEndElement();
                xmlWriter.Close();
                conn.Close();
                return sw.ToString();
            }
        }

        
        /// <summary>
        /// Retruns the XML conforming OLAP cube schema data 
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <returns></returns>
        public static string getCubeSchemaOld(Guid sessionKey, int sourceId, string cubeName) {
            // Flattens the cube into one Dimension element per hierarchy. It adds LastProcessed
            // and LastUpdated stamps to the Cube element and finishes with NamedSets.
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                CubeDef cube = conn.Cubes[cubeName];
                xmlWriter.WriteStartElement("Cube");
                xmlWriter.WriteAttributeString("Name", cube.Name);
                // Both timestamps use the current culture's short date and short time formats,
                // joined by a space.
                xmlWriter.WriteAttributeString("LastProcessed", cube.LastProcessed.ToShortDateString() + " " + cube.LastProcessed.ToShortTimeString());
                xmlWriter.WriteAttributeString("LastUpdated", cube.LastUpdated.ToShortDateString() + " " + cube.LastUpdated.ToShortTimeString());
                DimensionCollection dimensions = cube.Dimensions;
                for (int i = 0; i < dimensions.Count; i++) {
                    Dimension dim = dimensions[i];
                    HierarchyCollection hierarchies = dim.Hierarchies;
                    for (int j = 0; j < hierarchies.Count; j++) {
                        Hierarchy hierarchy = hierarchies[j];
                        // A hierarchy counts as attributed when its unique name matches one of the
                        // dimension's attribute hierarchies. Any exception while reading
                        // AttributeHierarchies leaves it false.
                        Boolean attributed = false;
                        try {
                            foreach (Hierarchy attributeHierarchy in dim.AttributeHierarchies) {
                                if (attributeHierarchy.UniqueName == hierarchy.UniqueName) {
                                    attributed = true;
                                    break;
                                }
                            }
                        }
                        catch (Exception) {
                        }
                        xmlWriter.WriteStartElement("Dimension");
                        // With a single hierarchy, the element takes the dimension's Id, name and
                        // caption, and attributed is forced off. With several hierarchies, each
                        // gets its own element, so a dimension with hierarchies "Category" and
                        // "Brand" yields two Dimension elements with those Ids.
                        if (hierarchies.Count == 1) {
                            attributed = false;
                            xmlWriter.WriteAttributeString("Id", dim.Name.Replace(" ", "_"));
                            xmlWriter.WriteAttributeString("Name", captionAsName ? dim.Caption : dim.Name);
                            xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, hierarchy.UniqueName);
                            xmlWriter.WriteAttributeString("Caption", dim.Caption);
                        }
                        else {
                            xmlWriter.WriteAttributeString("Id", hierarchy.Name.Replace(" ", "_"));
                            xmlWriter.WriteAttributeString("Name", captionAsName ? hierarchy.Caption : hierarchy.Name);
                            xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, hierarchy.UniqueName);
                            xmlWriter.WriteAttributeString("Caption", hierarchy.Caption);
                        }
                        // Called before the Dimension end tag so that its attributes land on that
                        // element.
                        writeDimensionSchemaXml(ref xmlWriter, cube, dim, hierarchy, attributed);
                        xmlWriter.WriteEndElement();
                    }
                }

                writeNamedSetsXml(ref xmlWriter, cube.NamedSets);
                xmlWriter.WriteEndElement();//</Cube>
                xmlWriter.Close();
                conn.Close();
                return sw.ToString();

            }
        }

        /// <summary>
        /// Writes a NamedSets element with Name, Cube and Dimension for each set. Unlike
        /// getCubeSchema, it leaves out the set's Expression.
        /// </summary>
        private static void writeNamedSetsXml(ref XmlTextWriter xmlWriter, NamedSetCollection namedSets) {
            xmlWriter.WriteStartElement("NamedSets");
            for (int i = 0; i < namedSets.Count; i++) {
                NamedSet ns = namedSets[i];
                xmlWriter.WriteStartElement("NamedSet");
                xmlWriter.WriteAttributeString("Name", ns.Name);
                xmlWriter.WriteAttributeString("Cube", ns.ParentCube.Name);
                xmlWriter.WriteAttributeString("Dimension", ns.Properties["DIMENSIONS"].Value.ToString());
                xmlWriter.WriteEndElement();
            }
            xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Writes DimensionType, ParentDimension and Attributed onto the caller's open element. It
        /// then appends a Hierarchy child holding the default member, the first level's members and
        /// a Levels list.
        /// </summary>
        private static void writeDimensionSchemaXml(ref XmlTextWriter xmlWriter, CubeDef cube,
            Dimension dimension, Hierarchy hierarchy, bool attributed) {
            xmlWriter.WriteAttributeString("DimensionType", Convert.ToInt32(dimension.DimensionType).ToString());
            xmlWriter.WriteAttributeString("ParentDimension", dimension.UniqueName);
            // Attributed is written here on the caller's element and again later on the Hierarchy
            // element.
            xmlWriter.WriteAttributeString("Attributed", attributed ? "1" : "0");
            xmlWriter.WriteStartElement("Hierarchy");
            xmlWriter.WriteAttributeString("Id", hierarchy.Name.Replace(" ", "_"));
            xmlWriter.WriteAttributeString("Name", captionAsName ? hierarchy.Caption : hierarchy.Name);
            xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, hierarchy.UniqueName);
            xmlWriter.WriteAttributeString("ParentDimension", hierarchy.ParentDimension.UniqueName);
            xmlWriter.WriteAttributeString("Ordinal", Convert.ToString(hierarchy.Properties["HIERARCHY_ORDINAL"].Value));
            // The default member is resolved to get its caption. If the lookup throws, neither
            // DefMember nor DefMemberName is written, and an empty DefaultMember skips the lookup
            // entirely.
            String defMemberName = hierarchy.DefaultMember;
            if (defMemberName != null && defMemberName != string.Empty) {
                try {
                    Member defMember = (Member)cube.GetSchemaObject(SchemaObjectType.ObjectTypeMember, defMemberName);
                    xmlWriter.WriteAttributeString("DefMember", defMemberName);
                    xmlWriter.WriteAttributeString("DefMemberName", defMember.Caption);
                }
                catch (Exception e) {
                    //Ignored.
                }
            }
            xmlWriter.WriteAttributeString("Attributed", attributed ? "1" : "0");
            // Members of the first level are listed, as in getCubeSchema. This must come after all
            // Hierarchy attributes, since starting a child element ends the attribute list.
            Level lev = hierarchy.Levels[0];
            if (lev != null) {
                xmlWriter.WriteStartElement("Members");
                Boolean foundMeasure = false;
                MemberCollection members = lev.GetMembers();
                for (int m = 0; m < members.Count; m++) {
                    Member member = members[m];
                    // foundMeasure is sticky: once one measure appears, every later member of the
                    // level goes through writeMeasureXml and a cube.Measures lookup by name. For
                    // members [Sales (measure), Margin (formula)], Margin is also written as a
                    // measure.
                    if (member.Type == MemberTypeEnum.Measure || foundMeasure) {
                        foundMeasure = true;
                        writeMeasureXml(ref xmlWriter, member, cube.Measures[member.Name]);
                    }
                    else if (member.Type == MemberTypeEnum.Formula) {
                        writeMemberXml(ref xmlWriter, member);
                    }
                    else {
                        writeMemberXml(ref xmlWriter, member);
                    }
                }
                xmlWriter.WriteEndElement();
            }
            xmlWriter.WriteStartElement("Levels");
            for (int k = 0; k < hierarchy.Levels.Count; k++) {
                Level l = hierarchy.Levels[k];
                xmlWriter.WriteStartElement("Level");
                xmlWriter.WriteAttributeString("Name", captionAsName ? l.Caption : l.Name);
                xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, l.UniqueName);
                xmlWriter.WriteAttributeString("Caption", l.Caption);
                xmlWriter.WriteAttributeString("LevelNumber", Convert.ToString(l.LevelNumber));
                // Level is the zero-based position k within the hierarchy, which can differ from
                // the provider's LevelNumber.
                xmlWriter.WriteAttributeString("Level", Convert.ToString(k));
                xmlWriter.WriteAttributeString("LevelType", Convert.ToString(l.LevelType));
                if (l.LevelProperties.Count > 0) {
                    xmlWriter.WriteStartElement("Properties");
                    foreach (LevelProperty lp in l.LevelProperties) {
                        xmlWriter.WriteStartElement("Property");
                        xmlWriter.WriteAttributeString("Name", lp.Caption);
                        xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, lp.UniqueName);
                        xmlWriter.WriteEndElement();
                    }
                    xmlWriter.WriteEndElement();
                }

                xmlWriter.WriteEndElement();
            }
            xmlWriter.WriteEndElement();//</levels>
            xmlWriter.WriteEndElement();//</Hierarchy>
        }

        /// <summary>
        /// Retruns the children of the specified member
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <returns></returns>
        public static String getMemberChildren(Guid sessionKey, int sourceId, String cubeName, String uniqueName) {
            // Writes the requested member's attributes on a root Member element and nests up to
            // 500 child Member elements inside it.
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                CubeDef cube = conn.Cubes[cubeName];
                xmlWriter.WriteStartElement(MEMBER_TAGNAME);
                Member mem = (Member)cube.GetSchemaObject(SchemaObjectType.ObjectTypeMember, uniqueName);
                writeMemberAttrbXml(ref xmlWriter, mem);
                int i = 0;
                MemberCollection members = mem.GetChildren();
                foreach (Member member in members) {
                    xmlWriter.WriteStartElement(MEMBER_TAGNAME);
                    writeMemberAttrbXml(ref xmlWriter, member);
                    xmlWriter.WriteEndElement();
                    // The pre-increment stops the loop after the 500th child is written, so a
                    // member with 1200 children yields 500.
                    if (++i == 500) {
                        break;
                    }
                }
                xmlWriter.WriteEndElement();
                conn.Close();
                return sw.ToString();
            }
        }

        /// <summary>
        /// Retruns the parent member(if any) of the specified member
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <returns></returns>
        public static String getMemberParent(Guid sessionKey, int sourceId, String cubeName, String uniqueName) {
            // Returns one Member element for the parent, or an empty string when the member has no
            // parent, because nothing is written.
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                CubeDef cube = conn.Cubes[cubeName];
                Member member = (Member)cube.GetSchemaObject(SchemaObjectType.ObjectTypeMember, uniqueName);
                if (member.Parent != null) {
                    writeMemberXml(ref xmlWriter, member.Parent);
                }
                conn.Close();
                return sw.ToString();
            }
        }

        /// <summary>
        /// Retruns the properties of the specified member
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <returns></returns>
        public static String GetMemberProps(Guid sessionKey, int sourceId, String cubeName, String uniqueName) {
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                CubeDef cube = conn.Cubes[cubeName];
                Member member = (Member)cube.GetSchemaObject(SchemaObjectType.ObjectTypeMember, uniqueName);
                // FetchAllProperties loads the full property set first, so member.Properties holds
                // every property the provider reports when writePropertiesXml reads it.
                member.FetchAllProperties();
                writePropertiesXml(ref xmlWriter, member.Properties);
                conn.Close();
                return sw.ToString();
            }
        }

        /// <summary>
        /// Retruns the actions for the specified cube
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <returns></returns>
        public static String getActions(Guid sessionKey, int sourceId, String cubeName, String coordinate, int coordinateType, int invocation) {
            // Queries the MDSCHEMA_ACTIONS schema rowset with catalog, cube, coordinate,
            // coordinate type and invocation restrictions. It writes one Action element per row
            // with its name, type, coordinate type, caption, description and content.
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                if (conn.ServerVersion[0] == '8') {  //Not supported in Analysis 2000
                    // Returns an empty Actions element without querying the server.
                    return "<Actions />";
                }
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                xmlWriter.WriteStartElement("Actions");
                AdomdRestrictionCollection restrictions = new AdomdRestrictionCollection();
                // CATALOG_NAME is the connection's current database, so only actions of the cube
                // in that catalog come back.
                restrictions.Add("CATALOG_NAME", conn.Database);
                restrictions.Add("CUBE_NAME", cubeName);
                restrictions.Add("COORDINATE", coordinate);
                restrictions.Add("COORDINATE_TYPE", coordinateType);
                restrictions.Add("INVOCATION", invocation);
                DataSet ds = conn.GetSchemaDataSet("MDSCHEMA_ACTIONS", restrictions);
                foreach (DataRow dr in ds.Tables[0].Rows) {
                    xmlWriter.WriteStartElement("Action");
                    xmlWriter.WriteAttributeString("Name", dr["ACTION_NAME"].ToString());
                    xmlWriter.WriteAttributeString("Type", dr["ACTION_TYPE"].ToString());
                    xmlWriter.WriteAttributeString("CType", dr["COORDINATE_TYPE"].ToString());
                    xmlWriter.WriteAttributeString("Caption", dr["ACTION_CAPTION"].ToString());
                    xmlWriter.WriteAttributeString("Description", dr["DESCRIPTION"].ToString());
                    xmlWriter.WriteAttributeString("Content", dr["CONTENT"].ToString());
                    xmlWriter.WriteEndElement();
                }
                xmlWriter.WriteEndElement();
                xmlWriter.Close();
                conn.Close();
                return sw.ToString();
            }
        }


        public static String getActions(Guid sessionKey, int sourceId, String cubeName, String coordinate, int coordinateType) {
            // Invocation 0 is passed as the INVOCATION restriction.
            return getActions(sessionKey, sourceId, cubeName, coordinate, coordinateType, 0);
        }

        /// <summary>
        /// Builds the coordinate from every Member element below the grid definition's root and
        /// asks for cell-level actions of the cube named by the root's Cube attribute. For members
        /// [Product].[Bikes] and [Measures].[Sales], the coordinate is
        /// "([Product].[Bikes],[Measures].[Sales])".
        /// </summary>
        public static String getActions(Guid sessionKey, int sourceId, String xmdxl) {
            XmlDocument xdoc = new XmlDocument();
            xdoc.LoadXml(xmdxl);
            XmlElement xEl = xdoc.DocumentElement;
            String tuple = getTupleFromXmdxl(xEl);
            return getActions(sessionKey, sourceId, xEl.GetAttribute("Cube"), tuple, MDal.actionCoordinateCell, 0);
        }

        /// <summary>
        /// Execute a drill-through action
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="xmdxl"></param>
        /// <returns></returns>
        public static String executeDrillThroughAction(Guid sessionKey, int sourceId, String xmdxl) {
            // A maxrows of -1 leaves the action's MDX without a maxrows clause.
            return executeDrillThroughAction(sessionKey, sourceId, xmdxl, -1);
        }

        /// <summary>
        /// Parses the grid definition only to derive the cell tuple and the cube name, then
        /// delegates.
        /// </summary>
        public static String executeDrillThroughAction(Guid sessionKey, int sourceId, String xmdxl, int maxrows) {
            XmlDocument xdoc = new XmlDocument();
            xdoc.LoadXml(xmdxl);
            XmlElement xEl = xdoc.DocumentElement;
            String tuple = getTupleFromXmdxl(xEl);
            return executeDrillThroughAction(sessionKey, sourceId, xEl.GetAttribute("Cube"), tuple, maxrows);
        }

        public static String executeDrillThroughAction(Guid sessionKey, int sourceId, String cubeName, String coordinate) {
            return executeDrillThroughAction(sessionKey, sourceId, cubeName, coordinate, -1);
        }

        /// <summary>
        /// Execute a drill-through action
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="xmdxl"></param>
        /// <returns></returns>
        public static String executeDrillThroughAction(Guid sessionKey, int sourceId, String cubeName, String coordinate, int maxrows) {
            // Fetches the cell's actions and takes the first row's CONTENT as the drill-through
            // statement. It optionally caps the row count, runs the statement and converts the
            // rows to Table XML.
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                if (conn.ServerVersion[0] == '8') {  //Not supported in Analysis 2000
                    // Returns null, not XML, for such servers.
                    return null;
                }
                AdomdRestrictionCollection restrictions = new AdomdRestrictionCollection();
                restrictions.Add("CATALOG_NAME", conn.Database);
                restrictions.Add("CUBE_NAME", cubeName);
                restrictions.Add("COORDINATE", coordinate);
                restrictions.Add("COORDINATE_TYPE", MDal.actionCoordinateCell);
                restrictions.Add("INVOCATION", 0);
                DataSet ds = conn.GetSchemaDataSet("MDSCHEMA_ACTIONS", restrictions);
                // Only the first action row is used. If the rowset is empty, Rows[0] throws.
                DataRow dr = ds.Tables[0].Rows[0];
                String dtMdx = dr["CONTENT"].ToString();
                // Every upper-case "DRILLTHROUGH" gets a maxrows clause: with maxrows 100,
                // "DRILLTHROUGH SELECT ..." becomes "DRILLTHROUGH maxrows 100 SELECT ...". A
                // lower-case keyword is left unchanged.
                if (maxrows > 0) {
                    dtMdx = dtMdx.Replace("DRILLTHROUGH", "DRILLTHROUGH maxrows " + maxrows.ToString());
                }
                AdomdCommand cmd = new AdomdCommand(dtMdx, conn);
                AdomdDataReader adr = cmd.ExecuteReader();
                // The generator reads the reader to its end before it is closed here. Closing it
                // first would leave no rows to read.
                String result = MDal.generateXMLDatasetFromDrillThrough(adr, maxrows);
                adr.Close();
                conn.Close();
                return result;
            }
        }


        /// <summary>
        /// Execute a drill-through action generating MDX inline
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="xmdxl"></param>
        /// <returns></returns>

        public static String executeDrillThroughActionFromMDX(Guid sessionKey, int sourceId, String mdx, int maxrows) {
            // Runs caller-supplied drill-through MDX directly, applying the same upper-case
            // DRILLTHROUGH maxrows rewrite as the action-based overload.
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                // Returns null, not XML, for such servers.
                if (conn.ServerVersion[0] == '8') {  //Not supported in Analysis 2000
                    return null;
                }
                if (maxrows > 0) {
                    mdx = mdx.Replace("DRILLTHROUGH", "DRILLTHROUGH maxrows " + maxrows.ToString());
                }
                AdomdCommand cmd = new AdomdCommand(mdx, conn);
                AdomdDataReader adr = cmd.ExecuteReader();
                String result = MDal.generateXMLDatasetFromDrillThrough(adr, maxrows);
                adr.Close();
                conn.Close();
                return result;                
            }
        }

        /// <summary>
        /// Converts an ADO.NET DataReader to an XML table compatible with Tabular Charting System
        /// </summary>
        /// <param name="dataReader"></param>
        /// <returns></returns>
        public static String generateXMLDatasetFromDrillThrough(AdomdDataReader dataReader, int maxrows) {
            // Writes a Table with a Columns list (Id, Name, provider type name) and a Rows list.
            // Each Row carries one attribute per column, named by the sanitized column name, so
            // the attribute names match the Column Ids.
            StringWriter sw = new StringWriter();
            XmlTextWriter xmlWriter = new XmlTextWriter(sw);
            xmlWriter.WriteStartElement("Table");
            int fieldCount = dataReader.FieldCount;
            // With no fields, the Columns element is omitted and each Row element has no
            // attributes.
            if (fieldCount > 0) {
                xmlWriter.WriteStartElement("Columns");
                for (int i = 0; i < fieldCount; i++) {
                    xmlWriter.WriteStartElement("Column");
                    xmlWriter.WriteAttributeString("Id", getFieldXMLFieldName(dataReader.GetName(i)));
                    xmlWriter.WriteAttributeString("Name", dataReader.GetName(i));
                    xmlWriter.WriteAttributeString("DataType", dataReader.GetDataTypeName(i));
                    xmlWriter.WriteEndElement();
                }
                xmlWriter.WriteEndElement();
            }
            xmlWriter.WriteStartElement("Rows");
            while (dataReader.Read()) {
                xmlWriter.WriteStartElement("Row");
                for (int i = 0; i < fieldCount; i++) {
                    // Convert.ToString turns a DBNull value into an empty string, so null cells
                    // appear as empty attributes.
                    xmlWriter.WriteAttributeString(getFieldXMLFieldName(dataReader.GetName(i)), Convert.ToString(dataReader[i]));
                }
                xmlWriter.WriteEndElement(); //</Row>
            }
            xmlWriter.WriteEndElement(); //</Rows>
            xmlWriter.WriteEndElement(); //</Table>
            xmlWriter.Close();
            return sw.ToString();
        }

        /// <summary>
        /// Makes a column name usable as an XML attribute name. Spaces, brackets and dollar signs
        /// become underscores, and an underscore is prefixed when the result starts with a digit.
        /// "[Measures].[Sales Amount]" becomes "_Measures_._Sales_Amount_" and "1st Qtr" becomes
        /// "_1st_Qtr". Periods and other characters are kept.
        /// </summary>
        private static String getFieldXMLFieldName(String strColName) {
            String s = strColName.Replace(' ', '_');
            s = s.Replace('[', '_');
            s = s.Replace(']', '_');
            s = s.Replace('$', '_');
            if (s[0] <= '9' && s[0] >= '0') {
                return "_" + s;
            }
            else {
                return s;
            }
        }




        /// <summary>
        /// Executes the supplied MDX and return a document in CellsetXML format 
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="mdx"></param>
        /// <returns></returns>
        public static XmlElement execMDXRetXMLElem(Guid sessionKey, int sourceId, string mdx) {
            // Runs the MDX and builds a Cellset document holding the MDX text, an empty fAxis
            // element, an xAxis and a yAxis. Each axis holds a Levels summary and a Set tree in
            // which consecutive tuples that share leading members share XML ancestors. Cell
            // elements hang under the last member element of each row tuple, one per column, and
            // record in M the unique name of the measure they belong to.
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                AdomdCommand cmd = new AdomdCommand(mdx, conn);
                CellSet cs = cmd.ExecuteCellSet();
                XmlDocument xmlDoc = new XmlDocument();
                XmlElement cellSet = (XmlElement)xmlDoc.AppendChild(xmlDoc.CreateElement("Cellset"));
                XmlElement mdxDoc = (XmlElement)cellSet.AppendChild(xmlDoc.CreateElement("MDX"));
                mdxDoc.InnerText = mdx;
                XmlElement filterAxis = (XmlElement)cellSet.AppendChild(xmlDoc.CreateElement("fAxis"));
                // Scans the slicer for a top-level leaf member of [Measures]. When one is found,
                // byMeasures makes ix the measure name for every cell, and the column tuples are
                // no longer searched for measures.
                Boolean byMeasures = false;
                String ix = "";
                Microsoft.AnalysisServices.AdomdClient.Axis fAxis = cs.FilterAxis;
                if (fAxis != null) {
                    for (int pos = 0; pos < fAxis.Positions.Count; pos++) {
                        for (int mem = 0; mem < fAxis.Positions[pos].Members.Count && !byMeasures; mem++) {
                            Member m = fAxis.Positions[pos].Members[mem];
                            // Together with the next test, a member qualifies only if it is at
                            // LevelDepth 0, has no children and has a unique name containing
                            // "[Measures]".
                            if (m.LevelDepth > 0 || m.ChildCount == 0) {
                                if (m.LevelDepth == 0 && !byMeasures && m.UniqueName.Contains("[Measures]")) {
                                    byMeasures = true;
                                    ix = m.UniqueName;
                                    break;
                                }
                            }
                        }
                    }
                }
                XmlElement cAxis = xmlDoc.CreateElement(COLS_TAGNAME);
                XmlElement currentEl = (XmlElement)cellSet.AppendChild(cAxis);
                Microsoft.AnalysisServices.AdomdClient.Axis axis = cs.Axes[0];
                // For each member position in the column tuples, records a chain of members of
                // strictly increasing depth. The chain is used only to emit one Level element per
                // distinct depth. For a position whose members sit at depths 0, 1, 1, 2 across the
                // tuples, three members are kept and three Level elements are written.
                List<List<Member>> dimensionHierarchies = new List<List<Member>>();
                int ct = axis.Positions.Count;
                for (int i = 0; i < ct; i++) {
                    Microsoft.AnalysisServices.AdomdClient.Position p = axis.Positions[i];
                    for (int j = 0, jt = p.Members.Count; j < jt; j++) {
                        if (dimensionHierarchies.Count < j + 1) {
                            dimensionHierarchies.Add(new List<Member>());
                        }
                        Member cm = p.Members[j];
                        if (dimensionHierarchies[j].Count == 0 || dimensionHierarchies[j][dimensionHierarchies[j].Count - 1].LevelDepth < cm.LevelDepth) {
                            dimensionHierarchies[j].Add(cm);
                        }
                    }
                }
                XmlElement hStrucEl = (XmlElement)currentEl.AppendChild(xmlDoc.CreateElement("Levels"));

                //Dimensions
                foreach (List<Member> dimHierarchy in dimensionHierarchies) {
                    XmlElement dimEl = (XmlElement)hStrucEl.AppendChild(xmlDoc.CreateElement("Dimension"));

                    //Levels
                    foreach (Member level in dimHierarchy) {
                        XmlElement levelEl = (XmlElement)dimEl.AppendChild(xmlDoc.CreateElement("Level"));
                        // A member on an All level is labelled with its hierarchy's caption; other
                        // members use their level caption.
                        if (level.ParentLevel.LevelType == LevelTypeEnum.All) {
                            levelEl.SetAttribute("Name", level.ParentLevel.ParentHierarchy.Caption);
                        }
                        else {
                            levelEl.SetAttribute("Name", level.ParentLevel.Caption);
                        }
                    }
                }
                // Cleared so the rows axis can rebuild the list from scratch.
                dimensionHierarchies.Clear();
                String[] measures = null;
                Member preMember, currentMember = null;
                // deltaOrdinal numbers every Member element across both axes. drillMemberRetXML
                // finds a member by this ix value, so the counter must keep running through the
                // rows axis rather than restart.
                int deltaOrdinal = 0;
                currentEl = (XmlElement)currentEl.AppendChild(xmlDoc.CreateElement("Set"));
                XmlElement xmlMember = currentEl;
                // When the slicer holds no measure, measures[j] records the measure found in
                // column tuple j, and each cell in column j later takes it as M.
                measures = byMeasures ? null : new string[ct];
                Boolean firstTupleFound = false;
                for (int i = 0; i < ct; i++) {
                    // needMeasure is reset for each tuple, so each column records at most one
                    // measure: the first one found.
                    Boolean needMeasure = !byMeasures;
                    Microsoft.AnalysisServices.AdomdClient.Position position = axis.Positions[i];
                    int memberCount = position.Members.Count;
                    // The first tuple becomes a chain: its first member, then a nested Set and
                    // Member for each further member. For tuple (A, B, C) the tree is Member A >
                    // Set > Member B > Set > Member C, and xmlMember ends at C.
                    if (i == 0) {
                        xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement(MEMBER_TAGNAME));
                        // With i equal to 0 here, this is the tuple's first member.
                        currentMember = axis.Positions[i].Members[i];
                        createMemberAttributes(currentMember, xmlMember, deltaOrdinal++, i);
                        if (needMeasure && currentMember.UniqueName.Contains("[Measures]")) {
                            measures[i] = currentMember.UniqueName;
                            needMeasure = false;
                            // firstTupleFound is set only from the first column tuple. If that
                            // tuple has no measure, setForNext later makes the row tuples supply
                            // the measure instead.
                            firstTupleFound = true;
                        }
                        for (int j = 1; j < memberCount; j++) {
                            xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement("Set"));
                            xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement(MEMBER_TAGNAME));
                            currentMember = axis.Positions[i].Members[j];
                            createMemberAttributes(currentMember, xmlMember, deltaOrdinal++, j);
                            if (needMeasure && currentMember.UniqueName.Contains("[Measures]")) {
                                measures[i] = currentMember.UniqueName;
                                needMeasure = false;
                                firstTupleFound = true;
                            }
                        }
                    }
                    else {
                        // Each later tuple is compared with the previous one, member by member,
                        // until the unique names differ. Inside the loop, preMember comes from the
                        // new tuple and currentMember from the old one. For previous (A, B, C) and
                        // new (A, B, D), the loop stops at index 2 with preMember D and
                        // currentMember C.
                        Microsoft.AnalysisServices.AdomdClient.Position oldPosition = axis.Positions[i - 1];
                        int intSameLvl = Math.Min(position.Members.Count, oldPosition.Members.Count);
                        preMember = null;
                        currentMember = null;

                        int intSameLvlCt = 0;
                        for (intSameLvlCt = 0; intSameLvlCt < intSameLvl; intSameLvlCt++) {
                            preMember = position.Members[intSameLvlCt];
                            if (needMeasure && preMember.UniqueName.Contains("[Measures]")) {
                                measures[i] = preMember.UniqueName;
                                needMeasure = false;
                            }
                            currentMember = oldPosition.Members[intSameLvlCt];
                            if (preMember.UniqueName != currentMember.UniqueName) {
                                break;
                            }
                        }
                        // Climbs from the last written element, skipping Set wrappers, to the
                        // Member element of the old tuple's diverging member. The new branch is
                        // attached there.
                        while (xmlMember.Name == "Set" || xmlMember.GetAttribute(UNIQUE_NAME_ATTR) != currentMember.UniqueName) {
                            xmlMember = (XmlElement)xmlMember.ParentNode;
                        }
                        // The arguments cross over: createMemberXML's preMember parameter receives
                        // the old tuple's member and its currentMember parameter receives the new
                        // tuple's. The call may move xmlMember to a sibling, child or ancestor
                        // position.
                        createMemberXML(ref currentMember, ref xmlMember, ref preMember, deltaOrdinal++, intSameLvlCt);
                        if (needMeasure && preMember.UniqueName.Contains("[Measures]")) {
                            measures[i] = preMember.UniqueName;
                            needMeasure = false;
                        }

                        // Members after the diverging one are always new, so they get fresh nested
                        // Set and Member chains, as in the first tuple.
                        for (int j = intSameLvlCt + 1; j < memberCount; j++) {
                            xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement("Set"));
                            xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement(MEMBER_TAGNAME));
                            currentMember = axis.Positions[i].Members[j];
                            createMemberAttributes(currentMember, xmlMember, deltaOrdinal++, j);
                            if (needMeasure && currentMember.UniqueName.Contains("[Measures]")) {
                                measures[i] = currentMember.UniqueName;
                                needMeasure = false;
                            }
                        }
                    }
                }


                // The rows tree is built the same way. When the query has only one axis, the
                // filter axis is used as the row axis.
                cAxis = xmlDoc.CreateElement(ROWS_TAGNAME);
                currentEl = (XmlElement)cellSet.AppendChild(cAxis);
                axis = cs.Axes.Count > 1 ? cs.Axes[1] : fAxis;
                int rowCt = axis.Positions.Count;
                for (int i = 0; i < rowCt; i++) {
                    Microsoft.AnalysisServices.AdomdClient.Position p = axis.Positions[i];
                    for (int j = 0, jt = p.Members.Count; j < jt; j++) {
                        if (dimensionHierarchies.Count < j + 1) {
                            dimensionHierarchies.Add(new List<Member>());
                        }
                        Member cm = p.Members[j];
                        if (dimensionHierarchies[j].Count == 0 || dimensionHierarchies[j][dimensionHierarchies[j].Count - 1].LevelDepth < cm.LevelDepth) {
                            dimensionHierarchies[j].Add(cm);
                        }
                    }
                }
                hStrucEl = (XmlElement)currentEl.AppendChild(xmlDoc.CreateElement("Levels"));

                //Dimensions
                foreach (List<Member> dimHierarchy in dimensionHierarchies) {
                    XmlElement dimEl = (XmlElement)hStrucEl.AppendChild(xmlDoc.CreateElement("Dimension"));

                    //Levels
                    foreach (Member level in dimHierarchy) {
                        XmlElement levelEl = (XmlElement)dimEl.AppendChild(xmlDoc.CreateElement("Level"));
                        if (level.ParentLevel.LevelType == LevelTypeEnum.All) {
                            levelEl.SetAttribute("Name", level.ParentLevel.ParentHierarchy.Caption);
                        }
                        else {
                            levelEl.SetAttribute("Name", level.ParentLevel.Caption);
                        }
                    }
                }
                dimensionHierarchies.Clear();
                currentMember = null;
                currentEl = (XmlElement)currentEl.AppendChild(xmlDoc.CreateElement("Set"));
                xmlMember = currentEl;
                int cellOrdinal = 0;
                // setForNext is true when the first column tuple held no measure. Each row tuple
                // is then searched, and ix keeps the latest row measure found, carrying it over to
                // following rows that have none.
                Boolean setForNext = !firstTupleFound;
                for (int i = 0; i < rowCt; i++) {
                    Boolean needMeasure = setForNext;
                    Microsoft.AnalysisServices.AdomdClient.Position position = axis.Positions[i];
                    int memberCount = position.Members.Count;
                    if (i == 0) {
                        xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement(MEMBER_TAGNAME));
                        currentMember = axis.Positions[i].Members[i];
                        createMemberAttributes(currentMember, xmlMember, deltaOrdinal++, i);
                        if (needMeasure && currentMember.UniqueName.Contains("[Measures]")) {
                            ix = currentMember.UniqueName;
                            needMeasure = false;
                        }
                        for (int j = 1; j < memberCount; j++) {
                            xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement("Set"));
                            xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement(MEMBER_TAGNAME));
                            currentMember = axis.Positions[i].Members[j];
                            createMemberAttributes(currentMember, xmlMember, deltaOrdinal++, j);
                            if (needMeasure && currentMember.UniqueName.Contains("[Measures]")) {
                                ix = currentMember.UniqueName;
                                needMeasure = false;
                            }
                        }
                    }
                    else {
                        Microsoft.AnalysisServices.AdomdClient.Position oldPosition = axis.Positions[i - 1];
                        int intSameLvl = Math.Min(position.Members.Count, oldPosition.Members.Count);
                        preMember = null;
                        currentMember = null;
                        int intSameLvlCt = 0;
                        for (intSameLvlCt = 0; intSameLvlCt < intSameLvl; intSameLvlCt++) {
                            preMember = position.Members[intSameLvlCt];
                            currentMember = oldPosition.Members[intSameLvlCt];
                            if (preMember.UniqueName != currentMember.UniqueName) {
                                break;
                            }
                        }
                        // Unlike the column loop, this climb also stops at a non-Set element that
                        // has no UniqueName, which keeps it from going past the yAxis element.
                        while (xmlMember.Name == "Set" || (xmlMember.GetAttribute(UNIQUE_NAME_ATTR) != null && xmlMember.GetAttribute(UNIQUE_NAME_ATTR) != "" && xmlMember.GetAttribute(UNIQUE_NAME_ATTR) != currentMember.UniqueName)) {
                            xmlMember = (XmlElement)xmlMember.ParentNode;
                        }
                        createMemberXML(ref currentMember, ref xmlMember, ref preMember, deltaOrdinal++, intSameLvlCt);
                        if (needMeasure && preMember.UniqueName.Contains("[Measures]")) {
                            ix = preMember.UniqueName;
                            needMeasure = false;
                        }

                        for (int j = intSameLvlCt + 1; j < memberCount; j++) {
                            xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement("Set"));
                            xmlMember = (XmlElement)xmlMember.AppendChild(xmlDoc.CreateElement(MEMBER_TAGNAME));
                            currentMember = axis.Positions[i].Members[j];
                            createMemberAttributes(currentMember, xmlMember, deltaOrdinal++, j);
                            if (needMeasure && currentMember.UniqueName.Contains("[Measures]")) {
                                ix = currentMember.UniqueName;
                                needMeasure = false;
                            }
                        }
                    }
                    // Cells are read by a running ordinal equal to row index times column count
                    // plus column index. With 3 columns, the second row (index 1) reads ordinals
                    // 3, 4 and 5. Each Cell is appended under the row's current member element.
                    for (int j = 0; j < ct; j++) {
                        Cell cell = cs[cellOrdinal];
                        XmlElement xmlCell = xmlDoc.CreateElement("Cell");
                        try {
                            // A null value makes GetType throw, so null cells end in the catch
                            // block, which writes NaN, "null" and NaN. The type name is the CLR
                            // name, such as Double or String.
                            String typeName = cell.Value.GetType().Name;
                            String sv;

                            if (typeName == "Double") {
                                Double dv = Convert.ToDouble(cell.Value);
                                // Doubles are rounded to four decimals before formatting with the
                                // current culture, so 12.345678 becomes "12.3457" under a culture
                                // that uses a period.
                                sv = Convert.ToString(Math.Round(dv, 4));
                            }
                            else {
                                sv = Convert.ToString(cell.Value);
                            }
                            xmlCell.SetAttribute("Value", (cell.Value == null ? NAN : sv));
                            xmlCell.SetAttribute("Type", (cell.Value == null ? "null" : typeName));
                            xmlCell.SetAttribute("Ordinal", Convert.ToString(cellOrdinal));
                            xmlCell.SetAttribute("FV", (cell.Value == null ? NAN : cell.FormattedValue));
                        }
                        catch (Exception) {
                            xmlCell.SetAttribute("Value", NAN);
                            xmlCell.SetAttribute("Type", "null");
                            xmlCell.SetAttribute("Ordinal", Convert.ToString(cellOrdinal));
                            xmlCell.SetAttribute("FV", NAN);
                        }
                        // M is the slicer or row measure held in ix when either of those decided
                        // the measure; otherwise it is the measure recorded for this column.
                        if (byMeasures || setForNext) {
                            xmlCell.SetAttribute("M", ix);
                        }
                        else {
                            xmlCell.SetAttribute("M", measures[j]);
                        }
                        xmlMember.AppendChild(xmlCell);
                        cellOrdinal++;
                    }
                }
                conn.Close();
                // Returns the Cellset root element, which stays attached to the XmlDocument
                // created above.
                return xmlDoc.DocumentElement;
            }
        }

        /// <summary>
        /// Lays the cellset out as a plain grid of Row elements: a top-left block of Spacer cells,
        /// column headers to its right, row headers below it and data Cells elsewhere. Header block
        /// sizes come from the member counts of the first tuple on each axis. With 4 column tuples
        /// of 2 members and 3 row tuples of 1 member, the grid is 5 by 5. The query must return at
        /// least two axes.
        /// </summary>
        public String ExecMDXRetXTBL(Guid sessionKey, int sourceId, string mdx) {
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                AdomdCommand cmd = new AdomdCommand(mdx, conn);
                CellSet cs = cmd.ExecuteCellSet();
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                int i;
                int j;
                int closestBoundCols;
                int closestBoundRows;
                int totalRows;
                int totalCols;

                closestBoundCols = cs.Axes[0].Positions[0].Members.Count;
                closestBoundRows = cs.Axes[1].Positions[0].Members.Count;
                totalRows = cs.Axes[1].Positions.Count + closestBoundCols;
                totalCols = cs.Axes[0].Positions.Count + closestBoundRows;

                xmlWriter.WriteStartElement("Rows");

                for (i = 0; i < totalRows; i++) {
                    xmlWriter.WriteStartElement("Row");
                    for (j = 0; j < totalCols; j++) {
                        if (i < closestBoundCols) {
                            if (j < closestBoundRows) {
                                xmlWriter.WriteStartElement("Spacer");
                                xmlWriter.WriteEndElement();
                            }
                            else {
                                // Header row i shows the i-th member of each column tuple, so
                                // stacked column members appear one row per member.
                                Member member = cs.Axes[0].Positions[j - closestBoundRows].Members[i];
                                xmlWriter.WriteStartElement("ColHead");
                                xmlWriter.WriteAttributeString("DD", member.DrilledDown ? "1" : "0");
                                xmlWriter.WriteAttributeString("PS", member.ParentSameAsPrevious ? "1" : "0");
                                xmlWriter.WriteAttributeString("L", member.LevelDepth.ToString());
                                xmlWriter.WriteAttributeString("V", member.Caption);
                                xmlWriter.WriteEndElement();
                            }
                        }
                        else if (j < closestBoundRows) {
                            // Header column j shows the j-th member of each row tuple.
                            Member member = cs.Axes[1].Positions[i - closestBoundCols].Members[j];
                            xmlWriter.WriteStartElement("RowHead");
                            xmlWriter.WriteAttributeString("DD", member.DrilledDown ? "1" : "0");
                            xmlWriter.WriteAttributeString("PS", member.ParentSameAsPrevious ? "1" : "0");
                            xmlWriter.WriteAttributeString("L", member.LevelDepth.ToString());
                            xmlWriter.WriteAttributeString("V", member.Caption);
                            xmlWriter.WriteEndElement();
                        }
                        else {
                            // The cell indexer takes the column position first, then the row
                            // position.
                            Cell c = cs[j - closestBoundRows, i - closestBoundCols];
                            xmlWriter.WriteStartElement("Cell");
                            try {
                                // As in execMDXRetXMLElem, a null value throws here, and the catch
                                // block writes NaN, NaN and "null".
                                string typeName = c.Value.GetType().Name;
                                string sv;

                                if (typeName == "Double") {
                                    Double dv = Convert.ToDouble(c.Value);
                                    sv = Convert.ToString(Math.Round(dv, 4));
                                }
                                else {
                                    sv = Convert.ToString(c.Value);
                                }
                                xmlWriter.WriteAttributeString("V", (c.Value == null ? NAN : sv));
                                xmlWriter.WriteAttributeString("FV", (c.Value == null ? NAN : c.FormattedValue));
                                xmlWriter.WriteAttributeString("T", (c.Value == null ? "null" : typeName));
                            }
                            catch (Exception e) {
                                xmlWriter.WriteAttributeString("V", NAN);
                                xmlWriter.WriteAttributeString("FV", NAN);
                                xmlWriter.WriteAttributeString("T", "null");
                            }
                            xmlWriter.WriteEndElement();
                        }
                    }
                    xmlWriter.WriteEndElement();
                }
                xmlWriter.WriteEndElement();
                xmlWriter.Close();
                conn.Close();
                return sw.ToString();
            }
        }

        /// <summary>
        /// Executes the supplied MDX and return a document in CellsetXML format
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="mdx"></param>
        /// <returns></returns>
        public String execMDXRetXML(Guid sessionKey, int sourceId, string mdx) {
            // Serializes the Cellset element returned by execMDXRetXMLElem to a string.
            return execMDXRetXMLElem(sessionKey, sourceId, mdx).OuterXml;
        }

        /// <summary>
        /// Executes the supplied XMDX and return a document in CellsetXML format 
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="mdx"></param>
        /// <returns></returns>
        public String execXMDXLRetXML(Guid sessionKey, int sourceId, string xmdxl) {
            // Opens one connection only to detect the server version and to give convertXmdxl2Mdx
            // a live cube for ancestry lookups. It then runs the resulting MDX on a second
            // connection through execMDXRetXML.
            Boolean ver8 = false;
            string mdx;
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                // A version string starting with '8' makes the converter use CROSSJOIN functions
                // instead of the '*' operator.
                if (conn.ServerVersion[0] == '8') {
                    ver8 = true;
                }
                // _connection must be set before the conversion, because convertXmdxl2Mdx reads it
                // to fill _cube.
                _connection = conn;
                mdx = convertXmdxl2Mdx(xmdxl, ver8);
            }
            // Cleared after the using block has disposed the connection, so later conversions on
            // this instance run without cube lookups.
            _connection = null;
            return execMDXRetXML(sessionKey, sourceId, mdx);
        }


        /// <summary>
        /// Intermediate method to fix weird OLAP structures
        /// </summary>
        /// <param name="xmdxl"></param>
        /// <returns></returns>
        private static void fixXMDXL(XmlElement xmdxl, Boolean ver8) {
            // Repeats until no Set element anywhere in the definition directly contains another
            // Set. Each pass hands the parent of one nested Set to fixAxis, which removes that
            // nesting.
            XmlElement child = null;
            while ((child = (XmlElement)xmdxl.SelectSingleNode(".//Set[Set]")) != null) {
                fixAxis((XmlElement)child.ParentNode, ver8);
            }
        }
        /// <summary>
        /// Corrects an axis.
        /// </summary>
        /// <param name="xmdxl"></param>
        /// <param name="ver8">if server is 8</param>
        /// <returns></returns>
        private static void fixAxis(XmlElement axis, Boolean ver8) {
            // Flattens the first Set that contains Sets within one parent element. For servers
            // reporting '8', the Set and its chain of nested Sets move into a new Function
            // Name="CROSSJOIN" element placed where the Set was. Otherwise each nested Set moves
            // out after the Set, separated by an Operand " * ". So <Set A><Set B/></Set> becomes
            // Set A, Operand, Set B, which createAxisMDX renders as " {a}  *  {b} " without
            // commas.
            XmlElement startEl = (XmlElement)axis.SelectSingleNode("Set[Set]");
            if (startEl == null) {
                return;
            }
            XmlElement childNode = null;
            while ((childNode = (XmlElement)startEl.SelectSingleNode("Set")) != null) {
                if (ver8) {
                    XmlElement newEl = (XmlElement)axis.InsertBefore(axis.OwnerDocument.CreateElement(FUNCTION_ATTR), startEl);
                    newEl.SetAttribute("Name", "CROSSJOIN");
                    newEl.AppendChild(startEl);
                    // Each step moves the current nested Set into the function and then looks for
                    // the next Set inside it, so a chain A > B > C becomes three arguments of one
                    // CROSSJOIN.
                    while (childNode != null) {
                        newEl.AppendChild(childNode);
                        childNode = (XmlElement)childNode.SelectSingleNode("Set");
                    }
                    // One CROSSJOIN is built per call; fixXMDXL calls again while other nestings
                    // remain.
                    return;
                }
                else {
                    XmlElement opEl = (XmlElement)axis.InsertAfter(axis.OwnerDocument.CreateElement("Operand"), startEl);
                    opEl.SetAttribute("Value", " * ");
                    // The moved Set becomes the next start, so any Set nested inside it is
                    // flattened after it in the same loop.
                    startEl = (XmlElement)axis.InsertAfter(childNode, opEl);
                }
            }
        }

        /// <summary>
        /// Converts an XML structure representing a grid definition to a native MDX string
        /// </summary>
        /// <param name="xmdxl"></param>
        /// <returns></returns>
        public String convertXmdxl2Mdx(String xmdxl) {
            // Converts with ver8 false, so nested Sets become '*' joins.
            return convertXmdxl2Mdx(xmdxl, false);
        }

        /// <summary>
        /// Unique name trimmed.
        /// </summary>
        /// <param name="uniqueName"></param>
        /// <returns></returns>
        private string getPath(string uniqueName) {
            // Builds the member's ancestry as unique names joined by '>', root first, for example
            // "[P].[All]>[P].[Bikes]>[P].[Bikes].[Road]". Returns null when no cube is loaded, the
            // name is empty, or the lookup returns null or throws. Callers then fall back to the
            // raw unique name.
            if (_cube == null || uniqueName == "") {
                return null;
            }
            Member member;
            try {
                member = (Member)_cube.GetSchemaObject(SchemaObjectType.ObjectTypeMember, uniqueName);
                if (member == null) {
                    return null;
                }
                string path = member.UniqueName;
                while ((member = member.Parent) != null) {
                    path = member.UniqueName + ">" + path;
                }
                return path;
            }
            catch (Exception e) {
                return null;
            }
            
        }

        /// <summary>
        /// Converts an XML structure representing a grid definition to a native MDX string
        /// </summary>
        /// <param name="xmdxl"></param>
        /// <param name="ver8"></param>
        /// <returns></returns>
        public String convertXmdxl2Mdx_old(String xmdxl, Boolean ver8) {
            // Older form of convertXmdxl2Mdx. It builds each axis with createAxisMDX and a leading
            // "non empty" instead of generateMDXAxis paging, marks every timeSet on the columns
            // axis as grouped, and always writes " on columns, ".
            XmlDocument xmdxlDoc = new XmlDocument();
            xmdxlDoc.LoadXml(xmdxl);
            XmlElement xmdxlEl = xmdxlDoc.DocumentElement;
            fixXMDXL(xmdxlEl, ver8);
            string cube = xmdxlEl.GetAttribute("Cube");
            if (_connection != null && _connection.State == System.Data.ConnectionState.Open) {
                _cube = _connection.Cubes[cube];
            }
            else {
                _cube = null;
            }
            string source = xmdxlEl.GetAttribute("source");
            if (!isNull(ref source)) {
                return source;
            }

            string colAxis, rowAxis;
            string mdxCalcMem = "", mdxSelect = SELECT;

            int lastSolveOrder = 0;
            XmlElement calcs = (XmlElement)xmdxlEl.SelectSingleNode("Formulas");
            if (calcs != null) {
                XmlNodeList calculatedMembers = calcs.ChildNodes;
                foreach (XmlElement calc in calculatedMembers) {
                    createFormulaMDX(calc, ref mdxCalcMem, ver8);
                    // check for solve order
                    string solveOrder = calc.GetAttribute("SolveOrder");
                    // Same solve-order numbering as in convertXmdxl2Mdx.
                    mdxCalcMem += ", SOLVE_ORDER = " + (isNull(ref solveOrder) ? Convert.ToString(++lastSolveOrder) : solveOrder);
                }
            }
            XmlElement sets = (XmlElement)xmdxlEl.SelectSingleNode("NamedSets");
            if (sets != null) {
                XmlNodeList namedSets = sets.ChildNodes;
                foreach (XmlElement namedSet in namedSets) {
                    createNamedSet(namedSet, ref mdxCalcMem, ver8);
                }
            }
            string measureList = xmdxlEl.GetAttribute("Measures");
            measureList = measureList.Replace("||", ",");

            XmlElement ce = (XmlElement)xmdxlEl.SelectSingleNode("xAxis");
            string axisNonEmpty = ce.GetAttribute("NonEmpty");
            Boolean nonEmpty = false;
            if (!isNull(ref axisNonEmpty) && axisNonEmpty == "1") {
                mdxSelect += NON_EMPTY;
                nonEmpty = true;
            }

            // Marking timeSets as grouped makes createTimeMDX return the Dimension.[Name] member
            // reference in place of each member range.
            XmlNodeList tsc = ce.GetElementsByTagName("timeSet");
            foreach (XmlElement te in tsc) {
                te.SetAttribute("grouped", "1");
            }
            XmlNodeList xElements = ce.ChildNodes;
            // NON EMPTY is already in the select text ahead of the axis, and this axis is never
            // paged.
            colAxis = createAxisMDX(xElements, ref mdxCalcMem, nonEmpty, ver8);
            mdxSelect += colAxis + ON_COLUMNS;
            // nonEmpty is reset so the rows axis depends only on its own NonEmpty flag.
            nonEmpty = false;
            // The rows axis is optional. If it is present but has no children, only the NON EMPTY
            // keyword is added.
            if ((ce = (XmlElement)xmdxlEl.SelectSingleNode("yAxis")) != null) {
                axisNonEmpty = ce.GetAttribute("NonEmpty");
                if (!isNull(ref axisNonEmpty) && axisNonEmpty == "1") {
                    mdxSelect += NON_EMPTY;
                    nonEmpty = true;
                }
                if (ce.HasChildNodes) {
                    rowAxis = createAxisMDX(ce.ChildNodes, ref mdxCalcMem, nonEmpty, ver8);
                    mdxSelect += rowAxis + ON_ROWS;
                }
            }
            if (!cube.Contains("[")) {
                cube = "[" + cube + "]";
            }
            mdxSelect += FROM + cube;

            XmlNodeList slicers = xmdxlEl.SelectNodes(".//Slicers/*");
            XmlNodeList filters = xmdxlEl.SelectNodes("//Filters/*");
            if (slicers.Count > 0 || filters.Count > 0) {
                mdxSelect += WHERE + " ( ";

                if (filters.Count > 0) {
                    for (int i = 0; i < filters.Count; i++) {
                        XmlElement filterMember = (XmlElement)filters.Item(i);
                        mdxSelect += filterMember.GetAttribute("Value");
                        if (i < filters.Count - 1) {
                            mdxSelect += " , ";
                        }
                    }
                    if (slicers.Count > 0) {
                        mdxSelect += " , ";
                    }
                }
                if (slicers.Count > 0) {
                    mdxSelect += createSlicersMDX(slicers, ref mdxCalcMem);
                }
                mdxSelect += " ) ";
            }

            string mdx = mdxCalcMem + " " + mdxSelect;
            String logMdxStr = System.Configuration.ConfigurationSettings.AppSettings["LogMdx"];
            if (logMdxStr != null && Convert.ToBoolean(logMdxStr)) {
                logMdx(ref mdx);
            }

            return mdx;
        }


        /// <summary>
        /// Converts an XML structure representing a grid definition to a native MDX string
        /// </summary>
        /// <param name="xmdxl"></param>
        /// <param name="ver8"></param>
        /// <returns></returns>
        public String convertXmdxl2Mdx(String xmdxl, Boolean ver8) {
            // Turns a grid definition into one MDX statement. It flattens nested Sets and returns
            // the source attribute verbatim if present. Otherwise it collects formula and
            // named-set definitions into a WITH clause, builds the column and row axes, adds the
            // cube, then adds a WHERE tuple from filters and slicers. All helpers append to the
            // same mdxCalcMem string, so definitions appear in the order elements are visited.
            XmlDocument xmdxlDoc = new XmlDocument();
            xmdxlDoc.LoadXml(xmdxl);
            XmlElement xmdxlEl = xmdxlDoc.DocumentElement;
            // Runs first so that no later builder sees a Set nested directly inside another Set.
            fixXMDXL(xmdxlEl, ver8);
            string cube = xmdxlEl.GetAttribute("Cube");
            
            // _cube is refreshed on each call and left null without an open connection, which
            // turns off ancestry checks in getPath.
            if (_connection != null && _connection.State == System.Data.ConnectionState.Open) {
                _cube = _connection.Cubes[cube];
            }
            else {
                _cube = null;
            }
            // A non-empty source attribute is treated as finished MDX and returned without reading
            // any other part of the definition.
            string source = xmdxlEl.GetAttribute("source");
            if (!isNull(ref source)) {
                return source;
            }
            string mdxSelect = SELECT;
            string mdxCalcMem = "";
            // Formulas without an explicit SolveOrder are numbered 1, 2, 3 in order. For
            // SolveOrder values "", "10" and "", the clauses get 1, 10 and 2.
            int lastSolveOrder = 0;
            XmlElement calcs = (XmlElement)xmdxlEl.SelectSingleNode("Formulas");
            if (calcs != null) {
                XmlNodeList calculatedMembers = calcs.ChildNodes;
                foreach (XmlElement calc in calculatedMembers) {
                    // createFormulaMDX appends " member name as '...'" (with FORMAT_STRING if set)
                    // to mdxCalcMem, adding "with " first when it is empty. SOLVE_ORDER is then
                    // appended to that same definition. Formulas nested in the body are written
                    // before the outer one and get no SOLVE_ORDER.
                    createFormulaMDX(calc, ref mdxCalcMem, ver8);
                    // check for solve order
                    string solveOrder = calc.GetAttribute("SolveOrder");
                    mdxCalcMem += ", SOLVE_ORDER = " + (isNull(ref solveOrder) ? Convert.ToString(++lastSolveOrder) : solveOrder);
                }
            }
            XmlElement sets = (XmlElement)xmdxlEl.SelectSingleNode("NamedSets");
            if (sets != null) {
                XmlNodeList namedSets = sets.ChildNodes;
                foreach (XmlElement namedSet in namedSets) {
                    // Each named set adds " set [name] as '{...}'" to the same WITH text.
                    createNamedSet(namedSet, ref mdxCalcMem, ver8);
                }
            }
            string measureList = xmdxlEl.GetAttribute("Measures");
            measureList = measureList.Replace("||", ",");

            XmlElement xAxis = (XmlElement)xmdxlEl.SelectSingleNode("xAxis");
            if (xAxis != null) {
                if (xAxis.HasChildNodes) {
                    // generateMDXAxis handles NonEmpty and paging. An axis element with no
                    // children contributes only its "on" keyword.
                    mdxSelect += generateMDXAxis(xAxis, ref mdxCalcMem, ver8);
                }
                // Without a yAxis, the columns clause ends with no comma, so the text goes
                // straight on to " from [Cube]".
                mdxSelect += xmdxlEl.SelectSingleNode("yAxis") == null ? " on columns " : ON_COLUMNS;
            }

            XmlElement yAxis = (XmlElement)xmdxlEl.SelectSingleNode("yAxis");
            if (yAxis != null) {
                if (yAxis.HasChildNodes) {
                    mdxSelect += generateMDXAxis(yAxis, ref mdxCalcMem, ver8);
                }
                mdxSelect += ON_ROWS;
            }
            
            // A cube name without brackets is wrapped: "Sales" becomes "[Sales]", while "[Sales]"
            // is kept as is.
            if (!cube.Contains("[")) {
                cube = "[" + cube + "]";
            }
            mdxSelect += FROM + cube;

            // Filters contribute their Value text verbatim, then slicers follow, all inside one
            // parenthesized WHERE tuple. Two filters [A], [B] and one slicer member [C] give "
            // where  ( [A] , [B] , [C] ) ".
            XmlNodeList slicers = xmdxlEl.SelectNodes(".//Slicers/*");
            XmlNodeList filters = xmdxlEl.SelectNodes("//Filters/*");
            if (slicers.Count > 0 || filters.Count > 0) {
                mdxSelect += WHERE + " ( ";

                if (filters.Count > 0) {
                    for (int i = 0; i < filters.Count; i++) {
                        XmlElement filterMember = (XmlElement)filters.Item(i);
                        mdxSelect += filterMember.GetAttribute("Value");
                        if (i < filters.Count - 1) {
                            mdxSelect += " , ";
                        }
                    }
                    if (slicers.Count > 0) {
                        mdxSelect += " , ";
                    }
                }
                if (slicers.Count > 0) {
                    mdxSelect += createSlicersMDX(slicers, ref mdxCalcMem);
                }
                mdxSelect += " ) ";
            }

            // WITH definitions come first, then the select. With no definitions, mdxCalcMem is
            // empty and the statement starts with a space.
            string mdx = mdxCalcMem + " " + mdxSelect;
            // LogMdx must hold a value that Convert.ToBoolean accepts, such as "true"; other text
            // throws a FormatException.
            String logMdxStr = System.Configuration.ConfigurationSettings.AppSettings["LogMdx"];
            if (logMdxStr != null && Convert.ToBoolean(logMdxStr)) {
                logMdx(ref mdx);
            }

            return mdx;
        }

        #region xAxis/yAxis
        /// <summary>
        /// Builds one axis set, with NonEmpty="1" adding NON EMPTY. EnablePaging="1" wraps the set
        /// in tail(head(set, Page*PageSize), PageSize), with Page defaulting to 1 and PageSize to
        /// 500. Page 3 with PageSize 50 takes the head of 150 and then the tail of 50: items 101 to
        /// 150. With NonEmpty, nonempty() filters the set before head, so paging counts only
        /// non-empty tuples.
        /// </summary>
        private string generateMDXAxis(XmlElement xAxis, ref string mdxCalcMem, bool ver8) {
            bool nonEmpty = xAxis.GetAttribute("NonEmpty") == "1";
            string axis = createAxisMDX(xAxis.ChildNodes, ref mdxCalcMem, nonEmpty, ver8);
            string ret = "";
            if (xAxis.GetAttribute("EnablePaging") == "1") {
                string sPageSize = xAxis.GetAttribute("PageSize");
                // Int32.Parse throws on non-numeric PageSize or Page text.
                int pageEnd = (sPageSize == null || sPageSize == string.Empty) ? 500 : Int32.Parse(sPageSize);
                string sPage = xAxis.GetAttribute("Page");
                int page = (sPage == null || sPage == string.Empty) ? 1 : Int32.Parse(sPage);
                if( nonEmpty )
                    ret += "non empty tail(head(nonempty(";
                else
                    ret += "tail(head(";
                ret += axis;
                if (nonEmpty)
                    ret += ")";
                // Closes head and tail: for page 2 and size 500, the text ends with ",1000),500)".
                ret += String.Format(",{0}),{1})", (page * pageEnd).ToString(), pageEnd.ToString());

            }
            else {
                if( nonEmpty )
                    ret += NON_EMPTY;
                ret += axis;
            }
            return ret;
        }
        #endregion


        #region drillthrough
        /// <summary>
        /// Issues a drill through command and returns the result in XML
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="mdx"></param>
        /// <returns></returns>
        public static String drillThroughMdx(Guid sessionKey, int sourceId, string mdx) {
            // Runs drill-through MDX with maxrows -1, so no maxrows clause is inserted.
            return executeDrillThroughActionFromMDX(sessionKey, sourceId, mdx, -1);
        }

        /// <summary>
        /// Issues a drill through command and returns the result in XML
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="xmdxl"></param>
        /// <param name="maxRows"></param>
        /// <returns></returns>
        public String drillThrough(Guid sessionKey, int sourceId, String xmdxl, int maxRows) {
            // Prefixes the converted MDX with a lower-case "drillthrough maxrows N". The row cap
            // lives only in this prefix, since drillThroughMdx passes -1 onward. The conversion
            // runs with _connection null, so no ancestry lookups occur.
            string mdx = "drillthrough maxrows " + maxRows.ToString() + " " + convertXmdxl2Mdx(xmdxl) + " ";
            return drillThroughMdx(sessionKey, sourceId, mdx);
        }

        /// <summary>
        /// Issues a drill through command and returns the result in XML
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="xmdxl"></param>
        /// <returns></returns>
        public String drillThrough(Guid sessionKey, int sourceId, String xmdxl) {
            // Same as the overload above, but with no row cap.
            string mdx = "drillthrough  " + convertXmdxl2Mdx(xmdxl);
            return drillThroughMdx(sessionKey, sourceId, mdx);
        }

        /// <summary>
        /// Parses the definition string and delegates; the ref modifier leaves the caller's string
        /// unchanged.
        /// </summary>
        public static String getTupleFromXmdxl(ref string xmdxl) {
            XmlDocument xmdxlDoc = new XmlDocument();
            xmdxlDoc.LoadXml(xmdxl);
            return getTupleFromXmdxl(xmdxlDoc.DocumentElement);
        }

        public static String getTupleFromXmdxl(XmlElement xmdxl) {
            XmlNodeList nl = xmdxl.SelectNodes("*//Member");
            StringBuilder sbTuple = new StringBuilder();
            sbTuple.Append("(");
            Boolean notFirst = false;
            foreach (XmlElement member in nl) {
                if (notFirst) {
                    sbTuple.Append(",");
                }
                sbTuple.Append(member.GetAttribute(UNIQUE_NAME_ATTR));
                notFirst = true;
            }
            sbTuple.Append(")");
            return sbTuple.ToString();
        }
        #endregion


        #region drillDown/Up
        /// <summary>
        /// Executes the supplied MDX and return a document in CellsetXML format 
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cellSetXml"></param>
        /// <param name="member"></param>
        /// <returns>XmlElement</returns>
        public XmlElement drillDownRetXML(Guid sessionKey, int sourceId, String xmlCellset, string member) {
            // Drills down by replacing the member's axis with the member's children.
            return drillMemberRetXML(sessionKey, sourceId, xmlCellset, member, false);
        }

        /// <summary>
        /// Executes the supplied MDX and return a document in CellsetXML format 
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cellSetXml"></param>
        /// <param name="member"></param>
        /// <returns>XmlElement</returns>
        public XmlElement drillUpRetXML(Guid sessionKey, int sourceId, String xmlCellset, string member) {
            // Drills up by replacing the member's axis with the member's parent.
            return drillMemberRetXML(sessionKey, sourceId, xmlCellset, member, true);
        }

        /// <summary>
        /// Executes the supplied MDX and return a document in CellsetXML format 
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cellSetXml"></param>
        /// <param name="member"></param>
        /// <returns>XmlElement</returns>
        public XmlElement drillMemberRetXML(Guid sessionKey, int sourceId, String xmlCellset, string member, Boolean bUpDown) {
            // Takes cellset XML produced by execMDXRetXMLElem and finds the clicked member by its
            // ix value. It rewrites the MDX stored in the cellset, replacing the axis that holds
            // the member with its children or parent, crossjoined with each Member ancestor in the
            // tree. The new statement is then executed.
            XmlDocument xmlCellsetDoc = new XmlDocument();
            xmlCellsetDoc.LoadXml(xmlCellset);
            XmlElement xmlCellsetEl = xmlCellsetDoc.DocumentElement;
            string mdx = xmlCellsetEl.SelectSingleNode("MDX").InnerText;
            // The member argument is placed inside a double-quoted XPath literal, so it must be an
            // ix value without double quotes.
            string memberXpath = @"//Member[@ix=""" + member + @"""]";
            XmlElement memberEl = (XmlElement)xmlCellsetEl.SelectSingleNode(memberXpath);
            XmlElement skipMember = memberEl;
            // For member [P].[Bikes], drilling down gives " {[P].[Bikes].children } " and drilling
            // up gives " {[P].[Bikes].parent }".
            string strAxis = " {" + createMemberMDX(memberEl) + ((bUpDown) ? ".parent }" : ".children } ");
            // When the member element's first child is a Member, the new set is crossjoined with
            // the MDX of its children. That MDX comes from createAxisMDX, and any definitions it
            // produces are discarded.
            if (memberEl.HasChildNodes && memberEl.FirstChild.Name == MEMBER_TAGNAME) {
                strAxis = "{ crossjoin(" + strAxis + " , {" + createAxisMDX(memberEl.ChildNodes, false) + "})} ";
            }
            Boolean bX = false;
            while ((skipMember = (XmlElement)skipMember.ParentNode) != null) {
                if (skipMember.Name == MEMBER_TAGNAME) {
                    // Each Member ancestor is crossjoined in front, so ancestors come first: with
                    // ancestor [Y].[A] the axis becomes "{ crossjoin({[Y].[A]}, ...)}". The climb
                    // stops at the xAxis or yAxis element, which also decides which MDX axis is
                    // replaced.
                    strAxis = "{ crossjoin({" + createMemberMDX(skipMember) + "}, " + strAxis + ")}";
                }
                else if (skipMember.Name == "xAxis") {
                    bX = true;
                    break;
                }
                else if (skipMember.Name == "yAxis") {
                    break;
                }
            }

            // Tries lower-case "select", then upper-case "SELECT"; mixed case is not recognised.
            // Adding 6 skips the keyword, and findFirstNotOf then skips the spaces, commas, tabs
            // and newlines that follow.
            int startOfFirstMdxAxis = mdx.IndexOf("select");
            if (startOfFirstMdxAxis == -1)
                startOfFirstMdxAxis = mdx.IndexOf("SELECT");
            startOfFirstMdxAxis += 6;
            string delimitders = " ,\t\n";
            char[] charArr = delimitders.ToCharArray();
            startOfFirstMdxAxis = findFirstNotOf(mdx, charArr, startOfFirstMdxAxis);
            int endOfFirstMdxAxis;
            int endOfSecondMdxAxis;
            // Locates the end markers "on columns" and "on rows" after the select, again trying
            // lower case first.
            endOfFirstMdxAxis = mdx.IndexOf("on columns", startOfFirstMdxAxis);
            if (endOfFirstMdxAxis == -1)
                endOfFirstMdxAxis = mdx.IndexOf("ON COLUMNS", startOfFirstMdxAxis);
            endOfSecondMdxAxis = mdx.IndexOf("on rows", startOfFirstMdxAxis);
            if (endOfSecondMdxAxis == -1)
                endOfSecondMdxAxis = mdx.IndexOf("ON ROWS", startOfFirstMdxAxis);

            int cutOut;
            // For a column drill, the axis text runs from the first axis start when columns come
            // first. When rows come first, it starts after "on rows" (7 characters). Row drills
            // mirror this with "on columns" (10 characters). In "select {A} on columns, {B} on
            // rows from [C]", a row drill skips "on columns, " and cuts "{B} ".
            if (bX) {
                if (endOfFirstMdxAxis < endOfSecondMdxAxis) {//Columns first
                    cutOut = endOfFirstMdxAxis - startOfFirstMdxAxis;
                }
                else { //Rows first
                    startOfFirstMdxAxis = findFirstNotOf(mdx, charArr, endOfSecondMdxAxis + 7);
                    cutOut = endOfFirstMdxAxis - startOfFirstMdxAxis;
                }
            }
            else {
                if (endOfSecondMdxAxis < endOfFirstMdxAxis) {//Rows first
                    cutOut = endOfSecondMdxAxis - startOfFirstMdxAxis;
                }
                else { //Columns  first
                    startOfFirstMdxAxis = findFirstNotOf(mdx, charArr, endOfFirstMdxAxis + 10);
                    cutOut = endOfSecondMdxAxis - startOfFirstMdxAxis;
                }
            }
            // string.Replace substitutes every occurrence of the cut text in the statement, not
            // only the one at the axis position. The cut text keeps its trailing space.
            String drillMDX = mdx.Replace(mdx.Substring(startOfFirstMdxAxis, cutOut), strAxis);
            return execMDXRetXMLElem(sessionKey, sourceId, drillMDX);
        }

        #endregion


        #region validateMDXStructure
        /// <summary>
        /// Checks if a collection of member unique names are valid within the named cube.
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <param name="nameArray"></param>
        /// <returns></returns>
        public static Boolean[] validateDimension(Guid sessionKey, int sourceId, string cubeName, string[] nameArray) {
            // Each validate* wrapper returns one flag per entry of nameArray, true when the cube
            // resolves that name as the given schema object type.
            return validate(sessionKey, sourceId, cubeName, nameArray, SchemaObjectType.ObjectTypeDimension);
        }

        /// <summary>
        /// Checks if a collection of member unique names are valid within the named cube.
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <param name="nameArray"></param>
        /// <returns></returns>
        public static Boolean[] validateMeasure(Guid sessionKey, int sourceId, string cubeName, string[] nameArray) {
            return validate(sessionKey, sourceId, cubeName, nameArray, SchemaObjectType.ObjectTypeMeasure);
        }

        /// <summary>
        /// Checks if a collection of member unique names are valid within the named cube.
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <param name="nameArray"></param>
        /// <returns></returns>
        public static Boolean[] validateMember(Guid sessionKey, int sourceId, string cubeName, string[] nameArray) {
            return validate(sessionKey, sourceId, cubeName, nameArray, SchemaObjectType.ObjectTypeMember);
        }

        /// <summary>
        /// Checks if a collection of named set unique names are valid within the named cube.
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <param name="nameArray"></param>
        /// <returns></returns>
        public static Boolean[] validateNamedSet(Guid sessionKey, int sourceId, string cubeName, string[] nameArray) {
            return validate(sessionKey, sourceId, cubeName, nameArray, SchemaObjectType.ObjectTypeNamedSet);
        }

        /// <summary>
        /// Checks if a collection of member unique names are valid within the named cube.
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <param name="cubeName"></param>
        /// <param name="nameArray"></param>
        /// <returns></returns>
        public static Boolean[] validateLevel(Guid sessionKey, int sourceId, string cubeName, string[] nameArray) {
            return validate(sessionKey, sourceId, cubeName, nameArray, SchemaObjectType.ObjectTypeLevel);
        }
        #endregion

        /// <summary>
        /// Pages through a level's members using provider-side filters. xmlFilter carries start and
        /// count attributes and MemberFilter children with PropertyName, an integer FilterType and
        /// Value. Each returned member becomes a Member element whose Id continues from start, so a
        /// page starting at 100 is numbered 100, 101 and so on. If GetMembers throws, an empty
        /// Members element is returned.
        /// </summary>
        public static String searchLevel(Guid sessionKey, int sourceId, String cubeName, String level, XmlElement xmlFilter) {
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                CubeDef cube = conn.Cubes[cubeName];
                Microsoft.AnalysisServices.AdomdClient.Level lvl = (Microsoft.AnalysisServices.AdomdClient.Level)cube.GetSchemaObject(SchemaObjectType.ObjectTypeLevel, level);
                XmlNodeList xnlMemberFilters = xmlFilter.SelectNodes("MemberFilter");
                Microsoft.AnalysisServices.AdomdClient.MemberFilter[] memFilters = new Microsoft.AnalysisServices.AdomdClient.MemberFilter[xnlMemberFilters.Count];
                for (int i = 0; i < xnlMemberFilters.Count; i++) {
                    XmlElement el = (XmlElement)xnlMemberFilters[i];
                    memFilters[i] = new Microsoft.AnalysisServices.AdomdClient.MemberFilter(
                        el.GetAttribute("PropertyName"),
                        (MemberFilterType)Convert.ToInt32(el.GetAttribute("FilterType")),
                        el.GetAttribute("Value"));
                }
                // GetAttribute returns an empty string for a missing attribute, and
                // Convert.ToInt64 rejects that, so start and count are required.
                Int64 start = Convert.ToInt64(xmlFilter.GetAttribute("start"));
                Int64 count = Convert.ToInt64(xmlFilter.GetAttribute("count"));

                MemberCollection members = null;
                try {
                    members = lvl.GetMembers(start, count, memFilters);
                }
                catch (Exception e) {

                }
                StringWriter sw = new StringWriter();
                XmlTextWriter xmlWriter = new XmlTextWriter(sw);
                xmlWriter.WriteStartElement("Members");
                if (members != null) {
                    for (int i = 0; i < members.Count; i++) {
                        Member member = members[i];
                        xmlWriter.WriteStartElement(MEMBER_TAGNAME);
                        xmlWriter.WriteAttributeString("Id", Convert.ToString(start + i));
                        xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, member.UniqueName);
                        xmlWriter.WriteAttributeString("Name", member.Name);
                        xmlWriter.WriteAttributeString("Level", Convert.ToString(member.LevelDepth));
                        // Leaf is 1 when the member reports no children.
                        xmlWriter.WriteAttributeString("Leaf", Convert.ToString(member.ChildCount == 0 ? 1 : 0));
                        xmlWriter.WriteEndElement();
                    }
                }
                xmlWriter.WriteEndElement();
                xmlWriter.Close();
                conn.Close();
                return sw.ToString();
            }
        }

        /// <summary>
        /// Retrieves an AdomdConnection from the connection pool.
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <returns></returns>
        private static AdomdConnection getConnection(Guid sessionKey, int sourceId) {
            // Opens the connection before returning it. Callers own it and dispose it through
            // their using blocks.
            String connStr = getConnectionString(sessionKey, sourceId);
            AdomdConnection conn = new AdomdConnection(connStr);
            conn.Open();
            return conn;
        }

        /// <summary>
        /// Retrieves a connection string from the configuration datasource.
        /// </summary>
        /// <param name="sessionKey"></param>
        /// <param name="sourceId"></param>
        /// <returns></returns>
        private static String getConnectionString(Guid sessionKey, int sourceId) {
            // When UseRolesSec is true, the user-specific procedure is called with session key,
            // source id and provider. Otherwise the plain procedure gets source id and session
            // key. Either scalar result is converted to a string, and a null result becomes an
            // empty string.
            String useRolesSecStr = System.Configuration.ConfigurationSettings.AppSettings["UseRolesSec"];
            if (useRolesSecStr != null && Convert.ToBoolean(useRolesSecStr)) {
                String sp;
                sp = "_stp_getUserConnectionString";
                SqlParameter[] sqlParams = new SqlParameter[3];
                sqlParams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
                sqlParams[1] = SQLDal.makeParam("@id", SqlDbType.Int, sourceId);
                sqlParams[2] = SQLDal.makeParam("@provider", SqlDbType.Int, SQLDal2005Provider);
                return Convert.ToString(SQLDal.execSPRetScalar(sp, sqlParams));
            }
            else {
                String sp;
                sp = "_stp_getConnectionString";
                SqlParameter[] sqlParams = new SqlParameter[2];
                sqlParams[0] = SQLDal.makeParam("@id", SqlDbType.Int, sourceId);
                sqlParams[1] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
                return Convert.ToString(SQLDal.execSPRetScalar(sp, sqlParams));
            }
        }

        /// <summary>
        /// Writes member properties as a two-column Name/Value table. Properties are skipped up to
        /// and including IS_DATAMEMBER, and only those after it become rows: for [A, IS_DATAMEMBER,
        /// B, C] the rows are B and C. Without an IS_DATAMEMBER property, the Rows element stays
        /// empty.
        /// </summary>
        private static void writePropertiesXml(ref XmlTextWriter xmlWriter, PropertyCollection properties) {
            Boolean started = false;
            xmlWriter.WriteStartElement("Table");
            // WriteRaw emits the fixed Columns markup as is, without escaping or checking it.
            xmlWriter.WriteRaw(@"<Columns><Column Id=""1"" FieldName=""Name"" Name=""Name"" DataType=""string""/><Column Id=""2"" FieldName=""Value"" Name=""Value"" DataType=""string""/></Columns>");
            xmlWriter.WriteStartElement("Rows");
            for (int i = 0; i < properties.Count; i++) {
                Microsoft.AnalysisServices.AdomdClient.Property p = properties[i];
                string n = p.Name;
                if (!started) {
                    if (n == "IS_DATAMEMBER") {
                        started = true;
                    }
                    continue; //Not sure if all provider supports
                }
                xmlWriter.WriteStartElement("Row");
                xmlWriter.WriteAttributeString("Name", n);
                xmlWriter.WriteAttributeString("Value", Convert.ToString(p.Value));
                xmlWriter.WriteAttributeString("Type", Convert.ToString(p.Type));
                xmlWriter.WriteEndElement();
            }
            xmlWriter.WriteEndElement();
            xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Writes one Property element per member property, with its name, its value as text and
        /// its unique name, directly inside the caller's open element.
        /// </summary>
        private static void writeMemberPropertiesXml(ref XmlTextWriter xmlWriter, MemberPropertyCollection properties) {
            for (int i = 0; i < properties.Count; i++) {
                MemberProperty p = properties[i];
                xmlWriter.WriteStartElement("Property");
                xmlWriter.WriteAttributeString("Name", p.Name);
                xmlWriter.WriteAttributeString("Value", Convert.ToString(p.Value));
                xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, p.UniqueName);
                xmlWriter.WriteEndElement();
            }
        }

        /// <summary>
        /// Writes a self-contained Member element. Name follows captionAsName, Leaf is 1 for
        /// members with no children, and Desc is added only for a non-empty description.
        /// </summary>
        private static void writeMemberXml(ref XmlTextWriter xmlWriter, Member member) {
            xmlWriter.WriteStartElement(MEMBER_TAGNAME);
            xmlWriter.WriteAttributeString("Name", captionAsName ? member.Caption : member.Name);
            xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, member.UniqueName);
            xmlWriter.WriteAttributeString("Level", Convert.ToString(member.LevelDepth));
            xmlWriter.WriteAttributeString("Leaf", member.ChildCount == 0 ? "1" : "0");
            String desc = member.Description;
            if (desc != null && desc != string.Empty) {
                xmlWriter.WriteAttributeString("Desc", desc);
            }
            xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Writes the same attributes as writeMemberXml, but onto an element the caller has already
        /// started, so the caller can nest children inside it, as getMemberChildren does.
        /// </summary>
        private static void writeMemberAttrbXml(ref XmlTextWriter xmlWriter, Member member) {
            xmlWriter.WriteAttributeString("Name", captionAsName ? member.Caption : member.Name);
            xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, member.UniqueName);
            xmlWriter.WriteAttributeString("Level", Convert.ToString(member.LevelDepth));
            xmlWriter.WriteAttributeString("Leaf", member.ChildCount == 0 ? "1" : "0");
            String desc = member.Description;
            if (desc != null && desc != string.Empty) {
                xmlWriter.WriteAttributeString("Desc", desc);
            }
        }

        /// <summary>
        /// Like writeMemberXml, but the description comes from the Measure object. A Group
        /// attribute carries MEASUREGROUP_NAME when that property exists and has a value.
        /// </summary>
        private static void writeMeasureXml(ref XmlTextWriter xmlWriter, Member member, Measure measure) {
            xmlWriter.WriteStartElement(MEMBER_TAGNAME);
            xmlWriter.WriteAttributeString("Name", captionAsName ? member.Caption : member.Name);
            xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, member.UniqueName);
            xmlWriter.WriteAttributeString("Level", Convert.ToString(member.LevelDepth));
            xmlWriter.WriteAttributeString("Leaf", member.ChildCount == 0 ? "1" : "0");
            String desc = measure.Description;
            if (desc != null && desc != string.Empty) {
                xmlWriter.WriteAttributeString("Desc", desc);
            }
            Microsoft.AnalysisServices.AdomdClient.Property p = measure.Properties.Find("MEASUREGROUP_NAME");
            if (p != null) {
                if (p.Value != null) {
                    xmlWriter.WriteAttributeString("Group", p.Value.ToString());
                }
            }
            xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Emits two sibling Member elements for one member: the full one from writeMemberXml, then
        /// one without Desc.
        /// </summary>
        private static void writeCellsetMemberXml(ref XmlTextWriter xmlWriter, Member member) {
            writeMemberXml(ref xmlWriter, member);
            xmlWriter.WriteStartElement(MEMBER_TAGNAME);
            xmlWriter.WriteAttributeString("Name", captionAsName ? member.Caption : member.Name);
            xmlWriter.WriteAttributeString(UNIQUE_NAME_ATTR, member.UniqueName);
            xmlWriter.WriteAttributeString("Level", Convert.ToString(member.LevelDepth));
            xmlWriter.WriteAttributeString("Leaf", member.ChildCount == 0 ? "1" : "0");
            xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// A member's MDX is its UniqueName attribute verbatim, or an empty string when the
        /// attribute is absent.
        /// </summary>
        private static string createMemberMDX(XmlElement xmlMember) {
            return xmlMember.GetAttribute(UNIQUE_NAME_ATTR);
        }

        /// <summary>
        /// Defines a calculated member in mdxCalcMem and returns its name for use in the calling
        /// expression. The body concatenates the child elements' MDX. Operand and Literal values
        /// supply all separators, and unknown child elements are skipped. Children
        /// [Measures].[Sales], Operand " - ", [Measures].[Cost] with Format "#,#" give " member
        /// [Measures].[Margin] as '[Measures].[Sales] - [Measures].[Cost]', FORMAT_STRING='#,#' ".
        /// </summary>
        private string createFormulaMDX(XmlElement xmlFormula, ref string mdxCalcMem, Boolean ver8) {
            // get unique name of calc memeber
            string formulaName = xmlFormula.GetAttribute(UNIQUE_NAME_ATTR), formulaSimpleName;
            // Without a UniqueName, the name is Dimension plus Name, with Name bracketed when it
            // has no '['. Dimension "[Measures]" and Name "Margin" give "[Measures].[Margin]". A
            // UniqueName without brackets is wrapped whole, so "Margin" becomes "[Margin]".
            if (isNull(ref formulaName)) {
                formulaSimpleName = xmlFormula.GetAttribute("Name");
                if (formulaSimpleName.Contains("[")) {
                    formulaName = xmlFormula.GetAttribute("Dimension") + "." + formulaSimpleName;
                }
                else {
                    formulaName = xmlFormula.GetAttribute("Dimension") + ".[" + formulaSimpleName + "]";
                }
            }
            else if (!formulaName.Contains("[")) {
                formulaName = "[" + formulaName + "]";
            }
            // create MDX
            XmlNodeList childNodes = xmlFormula.ChildNodes;
            string formulaMDX = MEMBER + formulaName + " as '";
            string elementType;
            foreach (XmlElement formula in childNodes) {
                elementType = formula.Name;
                if (elementType == "Set") {
                    formulaMDX += createSetMDX(formula, ref mdxCalcMem, false, false, ver8);
                    
                }
                else if (elementType == "Mdx") {
                    // Mdx children are copied as raw text, padded with spaces.
                    formulaMDX += " " + formula.InnerText + " ";
                }
                else if (elementType == "Tuple") {
                    formulaMDX += createTupleMDX(formula, ref mdxCalcMem, ver8);
                }
                else if (elementType == MEMBER_TAGNAME) {
                    formulaMDX += createMemberMDX(formula);
                }
                else if (elementType == FUNCTION_ATTR) {
                    formulaMDX += createFunctionMDX(formula, ref mdxCalcMem, ver8);
                    
                }
                else if (elementType == "Formula") {
                    // A nested Formula is defined in mdxCalcMem during this loop, so its
                    // definition precedes the outer one in the WITH clause.
                    formulaMDX += createFormulaMDX(formula, ref mdxCalcMem, ver8);
                    
                }
                else if (elementType == "Operand") {
                    formulaMDX += formula.GetAttribute("Value");
                }
                else if (elementType == "Literal") {
                    formulaMDX += formula.GetAttribute("Value");
                }
            }
            formulaMDX += "'";
            string formatString;
            formatString = xmlFormula.GetAttribute("Format");
            if (!isNull(ref formatString))
            {
                formulaMDX += ", FORMAT_STRING='" + formatString + "' ";
            }
            // The first definition written starts the WITH clause. Later ones are appended with no
            // separator besides their own leading space.
            if (mdxCalcMem == "")
            {
                mdxCalcMem += WITH;
            }
            mdxCalcMem += formulaMDX ;
            return formulaName;

        }

        /// <summary>
        /// Renders a time element against the Dimension attribute of its parent, addressing members
        /// by key with ".&amp;[...]". A timeMember yields one member, and a timeSet yields a range.
        /// With Dimension "[Time]", UniqueName "1" and To "4", the result is "[Time].&amp;[1]:
        /// [Time].&amp;[4]". With Difference "3" instead, it is "[Time].&amp;[1]:
        /// [Time].&amp;[1].lead(3)". A grouped timeSet returns only its member name from
        /// createTimeMDX2.
        /// </summary>
        private static String createTimeMDX(XmlElement timeElement) {
            String dim = ((XmlElement)timeElement.ParentNode).GetAttribute("Dimension");
            string ret = dim + ".&[" + timeElement.GetAttribute(UNIQUE_NAME_ATTR) + "]";
            if (timeElement.Name == "timeSet") {
                string grouped = timeElement.GetAttribute("grouped");
                if (!isNull(ref grouped) && grouped == "1") {
                    return createTimeMDX2(timeElement);
                }
                String toElement = timeElement.GetAttribute("To");
                if (!isNull(toElement)) {
                    ret = ret + ": " + dim + ".&[" + toElement + "]";
                }
                else {
                    String diffElement = timeElement.GetAttribute("Difference");
                    ret = ret + ": " + ret + ".lead(" + diffElement + ")";
                }
            }
            return ret;

        }

        /// <summary>
        /// Same rendering as the overload above, except that a grouped timeSet goes to the
        /// createTimeMDX2 overload that also writes the summing member into mdxCalcMem.
        /// </summary>
        private static String createTimeMDX(XmlElement timeElement, ref String mdxCalcMem) {
            String dim = ((XmlElement)timeElement.ParentNode).GetAttribute("Dimension");
            string ret = dim + ".&[" + timeElement.GetAttribute(UNIQUE_NAME_ATTR) + "]";
            if (timeElement.Name == "timeSet") {
                string grouped = timeElement.GetAttribute("grouped");
                if (!isNull(ref grouped) && grouped == "1") {
                    return createTimeMDX2(timeElement, ref mdxCalcMem);
                }
                String toElement = timeElement.GetAttribute("To");
                if (!isNull(toElement)) {
                    ret = ret + ": " + dim + ".&[" + toElement + "]";
                }
                else {
                    String diffElement = timeElement.GetAttribute("Difference");
                    ret = ret + ": " + ret + ".lead(" + diffElement + ")";
                }
            }
            return ret;

        }

        /// <summary>
        /// For a timeSet, defines " Member [Time].[Name] as 'sum({range})'" in mdxCalcMem, using
        /// the same To or lead(Difference) range as createTimeMDX. It returns the member name, so
        /// the axis shows one summed item. A timeMember returns its key reference and defines
        /// nothing.
        /// </summary>
        private static String createTimeMDX2(XmlElement timeElement, ref String mdxCalcMem) {
            String dim = ((XmlElement)timeElement.ParentNode).GetAttribute("Dimension");
            string lastElement = dim + ".&[" + timeElement.GetAttribute(UNIQUE_NAME_ATTR) + "]";
            if (timeElement.Name == "timeSet") {
                //Compute MDX
                String newSetName = dim + ".[" + timeElement.GetAttribute("Name") + "]";
                String calc = @" Member " + newSetName + @" as 'sum({";
                String toElement = timeElement.GetAttribute("To");
                if (!isNull(toElement)) {
                    lastElement = lastElement + ": " + dim + ".&[" + toElement + "]";
                }
                else {
                    String diffElement = timeElement.GetAttribute("Difference");
                    lastElement = lastElement + ": " + lastElement + ".lead(" + diffElement + ")";
                }
                if (mdxCalcMem == "") {
                    mdxCalcMem += WITH;
                }
                calc += lastElement + "})'";
                lastElement = newSetName;
                mdxCalcMem += calc;
            }
            return lastElement;
        }

        /// <summary>
        /// For a timeSet, returns only the name Dimension.[Name] and writes no definition. For a
        /// timeMember, returns the key reference.
        /// </summary>
        private static String createTimeMDX2(XmlElement timeElement) {
            String dim = ((XmlElement)timeElement.ParentNode).GetAttribute("Dimension");
            string lastElement = dim + ".&[" + timeElement.GetAttribute(UNIQUE_NAME_ATTR) + "]";
            if (timeElement.Name == "timeSet") {
                String newSetName = dim + ".[" + timeElement.GetAttribute("Name") + "]";
                String toElement = timeElement.GetAttribute("To");
                if (!isNull(toElement)) {
                    lastElement = lastElement + ": " + dim + ".&[" + toElement + "]";
                }
                else {
                    String diffElement = timeElement.GetAttribute("Difference");
                    lastElement = lastElement + ": " + lastElement + ".lead(" + diffElement + ")";
                }

                lastElement = newSetName;
            }
            return lastElement;
        }

        /// <summary>
        /// Convenience form that does not collect aggregate member names for the caller.
        /// </summary>
        private string createSetMDX(XmlElement xmlSet, ref string mdxCalcMem, bool nonEmpty, bool inTuple, bool ver8) {
            string xs = null;
            return createSetMDX(xmlSet, ref mdxCalcMem, nonEmpty, inTuple, ver8, false, ref xs);
        }

        /// <summary>
        /// Generates the MDX for a set. A Set per OLE DB is basically a range of level members (SibilingsFunction(ChildrenFunction([Product].))*)? 
        /// </summary>
        /// <param name="xmlSet"></param>
        /// <returns></returns>
        private string createSetMDX(XmlElement xmlSet, ref string mdxCalcMem, bool nonEmpty, bool inTuple, bool ver8, bool except, ref String mdxExcept) {
            // Renders a Set element as " {item, item} ", while a PSet returns its bracketed name
            // instead. With Sum="1", it also defines an aggregate member Dimension.[Name] over the
            // collected item names, placed before the items or after them when TotalAtEnd="1". For
            // Dimension "[P]", Name "Total" and members A, B, this gives " {[P].[Total], A, B} "
            // plus " Member [P].[Total] as 'aggregate({A,B})'".
            String sSetName;
            if (xmlSet.Name == "PSet") { //It's a singleton set member gimme its unique name
                sSetName = xmlSet.GetAttribute(UNIQUE_NAME_ATTR);
                if (sSetName == null || sSetName == "") {
                    // A PSet without a UniqueName falls back to Name. Either is wrapped in
                    // brackets when it has none.
                    sSetName = xmlSet.GetAttribute("Name");
                }
                if (!sSetName.Contains("[")) {
                    sSetName = "[" + sSetName + "]";
                }
                return sSetName;
            }
            string sum = xmlSet.GetAttribute("Sum");
            Boolean theSum = (sum != null && sum == "1");
            Boolean totalAtEnd = (theSum && xmlSet.GetAttribute("TotalAtEnd") != null && xmlSet.GetAttribute("TotalAtEnd") == "1");
            string aggName = "";
            string calc = "'";
            if (theSum) {
                aggName = xmlSet.GetAttribute("Dimension") + ".[" + xmlSet.GetAttribute("Name") + "]";
                calc = " Member " + aggName + " as 'aggregate({";
            }
            string formulaMDX = "";
            Boolean needComma = false;
            XmlElement formula = null;
            List<string> members = new List<string>();
            for (int i = 0; i < xmlSet.ChildNodes.Count; i++) {
                string eltMDXName = "";
                string eltMDX = "";
                formula = (XmlElement) xmlSet.ChildNodes[i];
                string elementType = formula.Name;
                if (needComma) {
                    formulaMDX += COMMA;
                }
                Boolean drillable = false;
                if (elementType == MEMBER_TAGNAME) {
                    eltMDX += createMemberMDX(formula);
                    drillable = formula.GetAttribute("Drill") != null && formula.GetAttribute("Drill") == "1";
                }
                else if (elementType == "NamedSet") {
                    eltMDX += createNamedSet(formula, ref mdxCalcMem, ver8);
                    
                }
                else if (elementType == "PSet") {
                    // Inside a summed set, child PSets and Functions are asked to collect their
                    // own item names into eltMDXName, so the aggregate can list the members rather
                    // than the wrapping expression.
                    eltMDX += createSetMDX(formula, ref mdxCalcMem, nonEmpty, inTuple, ver8, theSum ? true : except, ref eltMDXName);
                    
                }
                else if (elementType == FUNCTION_ATTR) {
                    eltMDX += createFunctionMDX(formula, ref mdxCalcMem, ver8, theSum ? true : except, ref eltMDXName); 
                }
                else if (elementType == "Formula") {                 
                    eltMDX += createFormulaMDX(formula, ref mdxCalcMem, ver8);
                }
                else if (elementType == "Tuple") {
                    eltMDX += createTupleMDX(formula, ref mdxCalcMem, ver8);
                    
                }
                else if (elementType == "timeMember" || elementType == "timeSet") {
                    eltMDX += createTimeMDX(formula, ref mdxCalcMem);
                }
                formulaMDX += eltMDX;
                // If a child collected no names, its whole MDX text is used as its aggregate
                // entry.
                if (theSum || except) {
                    eltMDXName = (eltMDXName == "") ? eltMDX : eltMDXName;
                }
                // The first Member's ancestry path seeds the list that containedIn compares later
                // members against.
                if (i == 0 && elementType == MEMBER_TAGNAME) {
                    eltMDXName.Replace(".children", "");
                    string s = getPath(eltMDXName);
                    if (s == null) {
                        s = eltMDXName;
                    }
                    members.Add(s);
                }
                // Decides what enters the aggregate list. The first item and every non-Member
                // always do. A later Member is left out when Drill="1" or when containedIn finds
                // it related to an earlier member. For [P].[Bikes] then [P].[Bikes].[Road], only
                // Bikes is aggregated, so the total does not count Road twice.
                if (i == 0 || elementType != MEMBER_TAGNAME || (!drillable && !containedIn(ref eltMDXName, ref mdxExcept, ref members))) {
                    if (needComma) {
                        mdxExcept += ",";
                    }
                    mdxExcept += eltMDXName;
                }
                needComma = true;
            }
            if (theSum) {
                // TotalAtEnd decides whether the aggregate member follows or precedes the listed
                // items.
                formulaMDX = " {" + (totalAtEnd ? formulaMDX + COMMA + aggName : aggName + COMMA + formulaMDX) + "} ";
                calc += mdxExcept + "})'";
                if (mdxCalcMem == "") {
                    mdxCalcMem += WITH;
                }
                mdxCalcMem += calc;
            }
            else {
                formulaMDX = " {" + formulaMDX + "} ";
            }
            return formulaMDX;

        }

        /// <summary>
        /// Compares a member with the recorded members using substring tests, on ancestry paths or,
        /// without a cube, on unique names. A member under a recorded one is reported as contained.
        /// If a recorded member lies under it, that member's unique name (the last '&gt;' segment)
        /// is replaced by the new member in mdxExcept, and the list keeps the new path. Otherwise
        /// the member is recorded and false is returned.
        /// </summary>
        private Boolean containedIn(ref string search, ref string mdxExcept, ref List<string> memberList) {
            search.Replace(".children", "");
            string unq = getPath(search);
            if (unq == null) {
                unq = search;
            }
            for (int i = 0; i < memberList.Count; i++) {
                string cmp = memberList[i];
                if (unq.Contains(cmp)) {
                    return true;
                }
                else if (cmp.Contains(unq)) {
                    // Example: with [P].[Bikes].[Road] recorded and [P].[Bikes] arriving,
                    // [P].[Bikes].[Road] in mdxExcept is replaced by [P].[Bikes], so the aggregate
                    // covers the parent once.
                    mdxExcept = mdxExcept.Replace(cmp.Substring(cmp.LastIndexOf('>') + 1), search);
                    memberList[i] = unq;
                    return true;
                }
            }
            memberList.Add(unq);
            return false;
        }

        /// <summary>
        /// Generates the MDX for a set function. All set definition are as a series of functions and join operations. This doc provides the evauluation support
        /// for a few functions and "*" joins -- the support for Set start has been moved to createSetMDX. The basic format of a function is this.
        ///  	<Function Name="VisitedMembers">
        ///	        <Members UniqueName="[Product].[Fisherman's Friend Rubberlegs]"/>
        ///	        <Members UniqueName="[Product].[Sea Weed Wool]"/>
        ///	        <Operand Value="AND"/>
        ///	        <Members UniqueName="[Product].[Red Boys Jeans]"/>
        ///         <Members UniqueName="[Product].[Yellow Girls Jeans]"/>
        ///	</Function>
        ///      The XML *should* respect ordering and can support nested function calls. As in 
        ///      xmlFunction.ChildNodes[0]Set...xmldFunction.ChildNodes[2](Function)[...n]
        /// </summary>
        /// <param name="xmlFunction"></param>
        /// <returns></returns>
        private string createFunctionMDX(XmlElement xmlFunction, ref string mdxCalcMem, bool ver8) {
            // Convenience form that does not collect aggregate names.
            string xs = null;
            return createFunctionMDX(xmlFunction, ref mdxCalcMem, ver8, false, ref xs);
        }
        /// <summary>
        /// except refers to a "CloseItems" type operation here |
        /// We must import all measures and deal with them one at a time as we create the MDX for Csv for now
        /// </summary>
        /// <param name="xmlFunction"></param>
        /// <param name="mdxCalcMem"></param>
        /// <param name="ver8"></param>
        /// <param name="except"></param>
        /// <param name="mdxExcept"></param>
        /// <returns></returns>
        private string createFunctionMDX(XmlElement xmlFunction, ref string mdxCalcMem, bool ver8, bool except, ref String mdxExcept) {
            // Renders Name(args), with the children rendered as an axis list, so a HIERARCHIZE
            // function over one Set gives roughly "HIERARCHIZE( {A, B} )". A function with no
            // children becomes an empty string, dropping its name. Aggregate names are collected
            // only through HIERARCHIZE and DISTINCT. For any other function, createAxisMDX clears
            // mdxExcept, and createSetMDX then uses the function's full text as its aggregate
            // entry.
            if (!xmlFunction.HasChildNodes) {
                return "";
            }
            string functName = xmlFunction.GetAttribute("Name");
            functName += "(" + createAxisMDX(xmlFunction.ChildNodes, ref mdxCalcMem, false, ver8, except && (functName == "HIERARCHIZE" || functName == "DISTINCT"), ref mdxExcept) + ")";
            return functName;
        }


        /// <summary>
        /// Renders children as an axis while sending any WITH definitions they produce to a
        /// throwaway string.
        /// </summary>
        private string createAxisMDX(XmlNodeList nodeList, Boolean ver8) {
            string strDummy = "";
            return createAxisMDX(nodeList, ref strDummy, false, ver8);
        }

        /// <summary>
        /// Renders children without collecting aggregate names; the name list is cleared before
        /// each element.
        /// </summary>
        private string createAxisMDX(XmlNodeList nodeList, ref string mdxCalcMem, bool nonEmpty, bool ver8) {
            string strDummy = null;
            return createAxisMDX(nodeList, ref mdxCalcMem, nonEmpty, ver8, false, ref strDummy);
        }

        /// <summary>
        /// Generates the axis MDX from an xAxis/yAxis node list. Each element describes a set of tuples.
        /// </summary>
        /// <param name="nodeList"></param>
        /// <returns></returns>
        private string createAxisMDX(XmlNodeList nodeList, ref string mdxCalcMem, bool nonEmpty, bool ver8, bool except, ref String mdxExcept) {
            // Concatenates each element's MDX with ", " between items. No comma goes before or
            // after an Operand element, so [Member A, Member B] gives " A, B" and [Set, Operand "
            // * ", Set] gives "  {a}  *  {b} ". Elements of unknown type are rendered as members
            // by UniqueName. When except is false, mdxExcept is cleared before each element, so
            // one set's aggregate names never leak into the next.
            string axisMDX = " ";
            Boolean needComma = false;
            Boolean topAnd = true;
            foreach (XmlElement member in nodeList) {
                if (!except) {
                    mdxExcept = "";
                }
                string elementType = member.Name;
                if (needComma && elementType != "Operand") {
                    axisMDX += COMMA;
                }
                if (elementType == MEMBER_TAGNAME) {
                    axisMDX += createMemberMDX(member);
                }
                else if (elementType == "NamedSet") {
                    axisMDX += createNamedSet(member, ref mdxCalcMem, ver8);
                }
                else if (elementType == "Set") {
                    axisMDX += createSetMDX(member, ref mdxCalcMem, nonEmpty, topAnd, ver8, except, ref mdxExcept);
                }
                else if (elementType == "Tuple") {
                    axisMDX += createTupleMDX(member, ref mdxCalcMem, ver8);
                }
                else if (elementType == FUNCTION_ATTR) {
                    axisMDX += createFunctionMDX(member, ref mdxCalcMem, ver8, except, ref mdxExcept);
                }
                else if (elementType == "Formula") {
                    axisMDX += createFormulaMDX(member, ref mdxCalcMem, ver8);
                }
                else if (elementType == "Operand") {
                    axisMDX += member.GetAttribute("Value");
                }
                else if (elementType == "Literal") {
                    axisMDX += member.GetAttribute("Value");
                }
                else if (elementType == "timeMember" || elementType == "timeSet") {
                    // Time elements use the overload without mdxCalcMem, so a grouped timeSet here
                    // yields only its member name.
                    axisMDX += createTimeMDX(member);
                }
                else {
                    axisMDX += createMemberMDX(member);
                }

                needComma = elementType != "Operand";
            }

            return axisMDX;
        }


        /************************************************************************************
        Generates a named set of members. The MDX format as defines in the OLE DB for OLAP spec calls for a simple list
        of normal formula members. as in
        With SET [Top3 Customers] AS '{[Customers].[CustomerID].[WILMK],[Customers].[CustomerID].[BERGS],[Customers].[CustomerID].[ERNSH]}'
        The XML format for a named set is :
        <NamedSet Name="Named Set Name">
            <Members UniqueName="[Customers].[CustomerID].[WILMK]"/>
            <Members UniqueName="[Customers].[CustomerID].[BERGS]"/>
            <Members UniqueName="[Customers].[CustomerID].[ERNSH]"/>
        </NamedSet/>
        where as the strictly supported calc members are indicated by the Members UniqueName attribute.
        All tuples added via this mechanism are underand assumed to be "Measures" members
        *************************************************************************************/
        private string createNamedSet(XmlElement xmlNamedSet, ref String mdxPreDef, bool ver8) {
            // Defines " set [name] as '{...}'" in mdxPreDef, the shared WITH text, and returns the
            // bracketed name for use in the axis. Consecutive Member children are separated by
            // commas; other children are concatenated as rendered. Two members give " set [Top] as
            // '{[A],[B]}'". A nested NamedSet is defined before the outer one.
            string nsName = xmlNamedSet.GetAttribute(UNIQUE_NAME_ATTR);
            if (nsName == null || nsName == "") {
                nsName = xmlNamedSet.GetAttribute("Name");
            }
            if (!nsName.Contains("[")) {
                nsName = "[" + nsName + "]";
            }
            string strPreDef = " set " + nsName + " as '{";
            XmlNodeList elementList = xmlNamedSet.ChildNodes;
            Boolean isFirstTuple = false;
            string prevElementType = "";
            foreach (XmlElement element in elementList) {
                string elementType = element.Name;
                if (elementType == "Set") {
                    strPreDef += createSetMDX(element, ref mdxPreDef, false, isFirstTuple, ver8); // pass isFirstTuple-> inTuple by location
                    
                }
                else if (elementType == "Mdx") {
                    strPreDef += " " + element.InnerText + " ";
                }
                else if (elementType == "Tuple") {
                    strPreDef += createTupleMDX(element, ref mdxPreDef, ver8);
                }
                else if (elementType == MEMBER_TAGNAME) {
                    // A comma is added only when the previous element was also a Member, so a
                    // Member that follows a Set or Function gets none.
                    strPreDef += (prevElementType == MEMBER_TAGNAME) ? "," : "";
                    strPreDef += createMemberMDX(element);
                }
                else if (elementType == "NamedSet") {
                    strPreDef += createNamedSet(element, ref mdxPreDef, ver8);
                }
                else if (elementType == FUNCTION_ATTR) {
                    strPreDef += createFunctionMDX(element, ref mdxPreDef, ver8);
                    
                }
                else if (elementType == "Formula") {
                    strPreDef += createFormulaMDX(element, ref mdxPreDef, ver8);
                    
                }
                else if (elementType == "Operand") {
                    strPreDef += element.GetAttribute("Value");
                }
                else if (elementType == "Literal") {
                    strPreDef += element.GetAttribute("Value");
                }
                prevElementType = elementType;
            }

            strPreDef += "}'";
            if (mdxPreDef == "") {
                mdxPreDef += WITH;
            }
            mdxPreDef += strPreDef;
            return nsName;
        }

        /// <summary>
        /// Renders the children before the first Set as a parenthesized tuple, joined by ", ";
        /// children after that Set are ignored. With Sum="1", a member Dimension.[Name] defined as
        /// the sum of those elements comes first: children A, B with Dimension "[P]" and Name "T"
        /// give " ([P].[T], A, B) " and " Member [P].[T] as 'sum({A, B})'".
        /// </summary>
        private string createTupleMDX(XmlElement tupleXml, ref string mdxCalcMem, Boolean ver8) {
            Boolean theSum = (tupleXml.GetAttribute("Sum") != null && tupleXml.GetAttribute("Sum") == "1");
            string aggName = "";
            string calc = "'";
            if (theSum) {
                aggName = tupleXml.GetAttribute("Dimension") + ".[" + tupleXml.GetAttribute("Name") + "]";
                calc = " Member " + aggName + " as 'sum({";
            }
            string tupleMDX = "";
            Boolean needComma = false;
            int setcall = -1;
            for (int i = 0; i < tupleXml.ChildNodes.Count; i++) {
                XmlElement element = (XmlElement)tupleXml.ChildNodes[i];
                string elementType = element.Name;
                if (elementType == "Set") {
                    setcall = i;
                    break;
                }
                // handle commas between tupleized members
                if (needComma) {
                    tupleMDX += COMMA;
                }
                string elementMDX = "";
                if (elementType == MEMBER_TAGNAME) {
                    elementMDX = createMemberMDX(element);
                }
                else if (elementType == "Formula") {
                    elementMDX = createFormulaMDX(element, ref mdxCalcMem, ver8);
                }
                else if (elementType == FUNCTION_ATTR) {
                    elementMDX = createFunctionMDX(element, ref mdxCalcMem, ver8);
                }
                else if (elementType == "timeMember" || elementType == "timeSet") {
                    elementMDX = createTimeMDX(element, ref mdxCalcMem);
                }
                tupleMDX += elementMDX;
                if (theSum) {
                    if (needComma) {
                        calc += COMMA;
                    }
                    calc += elementMDX;
                }
                needComma = true;
            }
            if (theSum) {
                tupleMDX = " (" + aggName + COMMA + tupleMDX + ") ";
                calc += "})'";
                if (mdxCalcMem == "") {
                    mdxCalcMem += WITH;
                }
                mdxCalcMem += calc;
            }
            else {
                tupleMDX = " (" + tupleMDX + ") ";
            }
            // setcall holds the Set's child index. The test requires it to be positive, so only a
            // Set that is not the first child is joined to the tuple with " * ".
            if (setcall > 0) {
                tupleMDX = tupleMDX + " * " + createSetMDX((XmlElement)tupleXml.ChildNodes[setcall], ref mdxCalcMem, false, true, ver8);
            }
            return tupleMDX;
        }

        /// <summary>
        /// Renders each slicer element. One with several children becomes a member
        /// Dimension.[NameT] defined as the aggregate of the children's unique names: Dimension
        /// "[R]", Name "East" and children [R].[A], [R].[B] give "[R].[EastT]" and " member
        /// [R].[EastT] as 'aggregate({[R].[A], [R].[B]})'". A single child is used as is: a Member
        /// by UniqueName, a PSet by bracketed Name, anything else through createTimeMDX2.
        /// </summary>
        private static string createSlicersMDX(XmlNodeList slicerList, ref string mdxCalcMem) {
            string strSlicers = "";
            Boolean needComma = false;
            foreach (XmlElement element in slicerList) {
                if (needComma) {
                    strSlicers += COMMA;
                }
                if (element.ChildNodes.Count > 1) {
                    //'Give It a Name
                    String unq = element.GetAttribute("Dimension") + ".[" + element.GetAttribute("Name") + "T]";
                    strSlicers += unq;
                    //'Define it's Aggregating SET In the with
                    String calc = "'aggregate({";
                    Boolean notFirst = false;
                    foreach (XmlElement el in element.ChildNodes) {
                        if (notFirst) {
                            calc += COMMA;
                        }
                        else {
                            notFirst = true;
                        }
                        calc += el.GetAttribute(UNIQUE_NAME_ATTR);
                    }
                    calc += "})'";
                    if (mdxCalcMem == "") {
                        mdxCalcMem += WITH;
                    }
                    mdxCalcMem += MEMBER + unq + AS + calc;
                }
                else {
                    if (((XmlElement)element.FirstChild).Name == MEMBER_TAGNAME) {
                        strSlicers += ((XmlElement)element.FirstChild).GetAttribute(UNIQUE_NAME_ATTR);
                    }
                    else if (((XmlElement)element.FirstChild).Name == "PSet") {
                        String name = ((XmlElement)element.FirstChild).GetAttribute("Name");
                        if (!name.Contains("[")) {
                            name = "[" + name + "]";
                        }
                        strSlicers += name;
                    }
                    else {
                        strSlicers += createTimeMDX2((XmlElement)element.FirstChild, ref mdxCalcMem);
                    }
                }
                needComma = true;
            }
            return strSlicers;
        }

        /// <summary>
        /// Writes the attributes later used to rebuild and drill the tree. depth is the member's
        /// index within its tuple, ix the document-wide ordinal and Level the member's level depth.
        /// DD holds DrilledDown as "True" or "False", which createMemberXML reads back with
        /// Convert.ToBoolean.
        /// </summary>
        private static void createMemberAttributes(Member member, XmlElement xml, int ix, int depth) {
            xml.SetAttribute("Name", member.Caption);
            xml.SetAttribute("depth", Convert.ToString(depth));
            xml.SetAttribute(UNIQUE_NAME_ATTR, member.UniqueName);
            xml.SetAttribute("Level", Convert.ToString(member.LevelDepth));
            xml.SetAttribute("Leaf", member.ChildCount == 0 ? "1" : "0");
            xml.SetAttribute("ix", Convert.ToString(ix));
            xml.SetAttribute("DD", Convert.ToString(member.DrilledDown));
        }

        /// <summary>
        /// Places the new tuple's member relative to xml, the old tuple's member element; preMember
        /// is the old member and currentMember the new one. It becomes a sibling if it has
        /// ParentSameAsPrevious, sits under a Set or a shallower Member, and neither it nor its
        /// parent contains the old name. It becomes a child if its name or its parent's contains
        /// the old name, so [P].[Bikes].[Road] goes under [P].[Bikes]. Otherwise it climbs first.
        /// </summary>
        private static void createMemberXML(ref Member preMember, ref XmlElement xml, ref Member currentMember, int ix, int depth) {
            if (currentMember.ParentSameAsPrevious &&
                ((xml.ParentNode.Name == MEMBER_TAGNAME &&
                Convert.ToInt32(((XmlElement)xml.ParentNode).GetAttribute("Level")) < currentMember.LevelDepth) ||
                xml.ParentNode.Name == "Set") &&
                !currentMember.UniqueName.Contains(preMember.UniqueName) &&
                (currentMember.Parent == null || !currentMember.Parent.UniqueName.Contains(preMember.UniqueName))) {
                xml = (XmlElement)xml.ParentNode.AppendChild(xml.OwnerDocument.CreateElement(MEMBER_TAGNAME));
            }
            else if (currentMember.UniqueName.Contains(preMember.UniqueName) ||
                (currentMember.Parent != null && currentMember.Parent.UniqueName.Contains(preMember.UniqueName))) {
                xml = (XmlElement)xml.AppendChild(xml.OwnerDocument.CreateElement(MEMBER_TAGNAME));
            }
            else {
                // Climbs to the parent, and one level further past a drilled-down Member that
                // already has Member children. It keeps climbing while the element is at the same
                // tuple depth and its Level is at least the new member's level depth.
                xml = (XmlElement)xml.ParentNode;
                if (xml.Name != "Set" && (Convert.ToBoolean(xml.GetAttribute("DD")) && xml.SelectSingleNode(MEMBER_TAGNAME) != null)) {
                    xml = (XmlElement)xml.ParentNode;
                }
                while (xml.Name != "Set" && depth == Convert.ToInt32(xml.GetAttribute("depth")) && currentMember.LevelDepth <= Convert.ToInt32(xml.GetAttribute("Level"))) {
                    xml = (XmlElement)xml.ParentNode;
                }
                xml = (XmlElement)xml.AppendChild(xml.OwnerDocument.CreateElement(MEMBER_TAGNAME));
            }
            createMemberAttributes(currentMember, xml, ix, depth);
        }

        /// <summary>
        /// Returns the type of the provider as defined in the configuration DB
        /// </summary>
        /// <param name="sourceId"></param>
        /// <returns></returns>
        public static int getProvider(int sourceId) {
            // Reads the provider code for a data source through stp_getDataSourceProvider; a null
            // scalar converts to 0.
            string sp = "stp_getDataSourceProvider";
            SqlParameter[] sqlParams = new SqlParameter[1];
            sqlParams[0] = SQLDal.makeParam("@id", SqlDbType.Int, sourceId);
            return Convert.ToInt32(SQLDal.execSPRetScalar(sp, sqlParams));
        }


        #region private utilities
        /// <summary>
        /// Opens one connection and checks every trimmed name with GetSchemaObject. A null result
        /// or any exception leaves the flag false, so ["[Product]", " [Nope] "] gives [true, false]
        /// when only the first exists. An empty array yields an empty result, though the connection
        /// is still opened.
        /// </summary>
        private static Boolean[] validate(Guid sessionKey, int sourceId, string cubeName, string[] nameArray, SchemaObjectType schemaObjectType) {
            using (AdomdConnection conn = getConnection(sessionKey, sourceId)) {
                CubeDef cube = conn.Cubes[cubeName];
                Boolean[] resultArray = new Boolean[nameArray.Length];
                for (int i = 0; i < nameArray.Length; i++) {
                    try {
                        if (cube.GetSchemaObject(schemaObjectType, nameArray[i].Trim()) != null) {
                            resultArray[i] = true;
                        }
                    }
                    catch (Exception e) {
                    }
                }
                conn.Close();
                return resultArray;
            }
        }

        /// <summary>
        /// Returns the first index at or after startIndex whose character is not in anyOf. It
        /// returns -1 when only delimiters remain or startIndex is past the end. In "select  {A}"
        /// from index 6, it returns 8. Each position is tested with IndexOfAny.
        /// </summary>
        private static int findFirstNotOf(string str, char[] anyOf, int startIndex) {
            for (; startIndex < str.Length; startIndex++) {
                if (str.IndexOfAny(anyOf, startIndex) != startIndex) {
                    break;
                }
            }
            if (startIndex >= str.Length) {
                return -1;
            }
            return startIndex;
        }
        
        /// <summary>
        /// True for null or empty; a string of spaces counts as a value.
        /// </summary>
        private static Boolean isNull(ref string str) {
            return str == null || str == "";
        }

        /// <summary>
        /// Logs the MDX to SQL Server.
        /// </summary>
        /// <param name="mdx"></param>
        private static void logMdx(ref string mdx) {
            // Sends the full statement as NText to stp_logMDX through SQLDal.execSP.
            String sp = "stp_logMDX";
            SqlParameter[] sqlParams = new SqlParameter[1];
            sqlParams[0] = SQLDal.makeParam("@mdx", System.Data.SqlDbType.NText, mdx);
            SQLDal.execSP(sp, sqlParams);
        }
    
        /// <summary>
        /// Same test as the ref overload, for callers that pass a value.
        /// </summary>
        private static Boolean isNull(string str) {
            return str == null || str == "";
        }


        #endregion

        #region useful stuff
        /// <summary>
        /// If false, returns 'Name' instead of 'Caption' attribute
        /// </summary>
        public static Boolean captionAsName = true;
        #endregion
    }
}
