// Stand-in for SQL Server Analysis Services: the XMLA Discover rowsets (DISCOVER_*, DBSCHEMA_CATALOGS,
// MDSCHEMA_*) answered from the catalog files, in the XMLA rowset format with its inline XSD schema.
using System.Globalization;
using System.Security;
using System.Text;
using System.Xml;

namespace Xmla;

class Rowset
{
    public List<(string Name, string Type)> Cols = new();
    public List<object[]> Rows = new();

    public Rowset(params string[] cols)
    {
        foreach (string c in cols)
        {
            int i = c.IndexOf(':');
            Cols.Add(i < 0 ? (c, "string") : (c[..i], c[(i + 1)..]));
        }
    }

    public void Add(params object[] values) => Rows.Add(values);

    public string ToXml()
    {
        var sb = new StringBuilder();
        sb.Append("<root xmlns=\"urn:schemas-microsoft-com:xml-analysis:rowset\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\">");
        sb.Append("<xsd:schema targetNamespace=\"urn:schemas-microsoft-com:xml-analysis:rowset\" xmlns:sql=\"urn:schemas-microsoft-com:xml-sql\" elementFormDefault=\"qualified\">");
        sb.Append("<xsd:element name=\"root\"><xsd:complexType><xsd:sequence minOccurs=\"0\" maxOccurs=\"unbounded\"><xsd:element name=\"row\" type=\"row\"/></xsd:sequence></xsd:complexType></xsd:element>");
        sb.Append("<xsd:simpleType name=\"uuid\"><xsd:restriction base=\"xsd:string\"><xsd:pattern value=\"[0-9a-zA-Z]{8}-[0-9a-zA-Z]{4}-[0-9a-zA-Z]{4}-[0-9a-zA-Z]{4}-[0-9a-zA-Z]{12}\"/></xsd:restriction></xsd:simpleType>");
        sb.Append("<xsd:complexType name=\"row\"><xsd:sequence>");
        foreach (var c in Cols)
            sb.Append("<xsd:element sql:field=\"" + SecurityElement.Escape(c.Name) + "\" name=\"" + XmlConvert.EncodeLocalName(c.Name) + "\" type=\""
                + (c.Type == "uuid" ? "uuid" : "xsd:" + c.Type) + "\" minOccurs=\"0\"/>");
        sb.Append("</xsd:sequence></xsd:complexType></xsd:schema>");
        foreach (object[] r in Rows)
        {
            sb.Append("<row>");
            for (int i = 0; i < Cols.Count; i++)
            {
                object v = i < r.Length ? r[i] : null;
                if (v == null) continue;
                string n = XmlConvert.EncodeLocalName(Cols[i].Name);
                string s = v switch
                {
                    bool b => b ? "true" : "false",
                    DateTime d => d.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                    IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
                    _ => v.ToString()
                };
                sb.Append("<" + n + ">" + SecurityElement.Escape(s) + "</" + n + ">");
            }
            sb.Append("</row>");
        }
        sb.Append("</root>");
        return sb.ToString();
    }

    // keeps the rows that match the restrictions naming a column (several values of one name: any of them)
    public Rowset Filter(List<KeyValuePair<string, string>> restr)
    {
        foreach (var g in restr.GroupBy(r => r.Key, StringComparer.OrdinalIgnoreCase))
        {
            int i = Cols.FindIndex(c => c.Name.Equals(g.Key, StringComparison.OrdinalIgnoreCase));
            if (i < 0) continue;
            var vals = g.Select(x => x.Value).ToList();
            if (Bitmasks.Contains(g.Key))
            {
                long mask = long.Parse(vals[0], CultureInfo.InvariantCulture);
                Rows = Rows.Where(r => r[i] == null || (Convert.ToInt64(r[i], CultureInfo.InvariantCulture) & mask) != 0).ToList();
                continue;
            }
            Rows = Rows.Where(r => vals.Any(v => string.Equals(Text(r[i]), v, StringComparison.OrdinalIgnoreCase))).ToList();
        }
        return this;
    }

    static readonly HashSet<string> Bitmasks = new(StringComparer.OrdinalIgnoreCase) { "CUBE_SOURCE", "HIERARCHY_ORIGIN", "LEVEL_ORIGIN", "PROPERTY_TYPE", "PROPERTY_ORIGIN" };

    static string Text(object v) => v switch { null => "", bool b => b ? "true" : "false", IFormattable f => f.ToString(null, CultureInfo.InvariantCulture), _ => v.ToString() };
}

static class Rowsets
{
    public const string Version = "10.50.1600.1";
    static readonly DateTime Stamp = new(2020, 1, 1);

    public static Rowset Discover(string type, List<KeyValuePair<string, string>> restr, Dictionary<string, string> props, string catalog)
    {
        string R(string name) => restr.FirstOrDefault(r => r.Key.Equals(name, StringComparison.OrdinalIgnoreCase)).Value;
        Database db = null;
        Database Db() => db ??= Database.Find(Program.Folder, R("CATALOG_NAME") ?? catalog) ?? throw new XmlaException("The database '" + (R("CATALOG_NAME") ?? catalog) + "' does not exist");
        IEnumerable<Cube> Cubes() => Db().Cubes;
        switch (type)
        {
            case "DISCOVER_PROPERTIES":
                {
                    var rs = new Rowset("PropertyName", "PropertyDescription", "PropertyType", "PropertyAccessType", "IsRequired:boolean", "Value");
                    var known = new List<(string, string, string)> {
                        ("DBMSVersion", "string", Version), ("ProviderVersion", "string", Version), ("ProviderName", "string", "XMLA stand-in"),
                        ("Catalog", "string", catalog ?? ""), ("ServerName", "string", "127.0.0.1"), ("LocaleIdentifier", "int", "1033"),
                        ("MdpropMdxSubqueries", "int", "15"), ("MdpropMdxDrillFunctions", "int", "3"), ("MdpropMdxNamedSets", "int", "15"),
                        ("Format", "string", "Tabular"), ("AxisFormat", "string", "TupleFormat"), ("Content", "string", "SchemaData"),
                        ("ShowHiddenCubes", "boolean", "false"), ("ProviderType", "string", "MDP"), ("DataSourceInfo", "string", "") };
                    foreach (var (n, t, v) in known) rs.Add(n, n, t, "ReadWrite", false, v);
                    return rs.Filter(restr);
                }
            case "DISCOVER_DATASOURCES":
                {
                    var rs = new Rowset("DataSourceName", "DataSourceDescription", "URL", "DataSourceInfo", "ProviderName", "ProviderType", "AuthenticationMode");
                    rs.Add("127.0.0.1", "XMLA stand-in", "/olap/msmdpump.dll", "Data Source=127.0.0.1", "XMLA stand-in", "MDP", "Unauthenticated");
                    return rs.Filter(restr);
                }
            case "DISCOVER_SCHEMA_ROWSETS":
                {
                    // Each row here leaves SchemaGuid, Restrictions and RestrictionsMask null and
                    // repeats the rowset name as its description. SSAS fills in every rowset's
                    // GUID and the names and types of the restrictions it accepts.
                    var rs = new Rowset("SchemaName", "SchemaGuid:uuid", "Restrictions", "Description", "RestrictionsMask:unsignedLong");
                    foreach (string n in new[] { "DISCOVER_DATASOURCES", "DISCOVER_PROPERTIES", "DISCOVER_SCHEMA_ROWSETS", "DBSCHEMA_CATALOGS", "MDSCHEMA_CUBES",
                        "MDSCHEMA_DIMENSIONS", "MDSCHEMA_HIERARCHIES", "MDSCHEMA_LEVELS", "MDSCHEMA_MEMBERS", "MDSCHEMA_MEASURES", "MDSCHEMA_SETS",
                        "MDSCHEMA_PROPERTIES", "MDSCHEMA_ACTIONS" })
                        rs.Add(n, null, null, n, null);
                    return rs.Filter(restr);
                }
            case "DBSCHEMA_CATALOGS":
                {
                    var rs = new Rowset("CATALOG_NAME", "DESCRIPTION", "ROLES", "DATE_MODIFIED:dateTime");
                    foreach (string f in Database.Files(Program.Folder)) rs.Add(Database.Load(f).Name, "", "", File.GetLastWriteTime(f));
                    return rs.Filter(restr);
                }
            case "MDSCHEMA_CUBES":
                {
                    var rs = new Rowset("CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "CUBE_TYPE", "CUBE_GUID:uuid", "CREATED_ON:dateTime", "LAST_SCHEMA_UPDATE:dateTime",
                        "SCHEMA_UPDATED_BY", "LAST_DATA_UPDATE:dateTime", "DATA_UPDATED_BY", "DESCRIPTION", "IS_DRILLTHROUGH_ENABLED:boolean", "IS_LINKABLE:boolean",
                        "IS_WRITE_ENABLED:boolean", "IS_SQL_ENABLED:boolean", "CUBE_CAPTION", "BASE_CUBE_NAME", "CUBE_SOURCE:unsignedShort", "PREFERRED_QUERY_PATTERNS:unsignedShort");
                    foreach (Cube c in Cubes())
                        rs.Add(Db().Name, null, c.Name, "CUBE", null, Stamp, Stamp, null, Stamp, null, c.Description, true, false, false, false, c.Name, null, (ushort)1, (ushort)0);
                    return rs.Filter(restr);
                }
            case "MDSCHEMA_DIMENSIONS":
                {
                    var rs = new Rowset("CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "DIMENSION_NAME", "DIMENSION_UNIQUE_NAME", "DIMENSION_GUID:uuid", "DIMENSION_CAPTION",
                        "DIMENSION_ORDINAL:unsignedInt", "DIMENSION_TYPE:short", "DIMENSION_CARDINALITY:unsignedInt", "DEFAULT_HIERARCHY", "DESCRIPTION",
                        "IS_VIRTUAL:boolean", "IS_READWRITE:boolean", "DIMENSION_UNIQUE_SETTINGS:int", "DIMENSION_MASTER_NAME", "DIMENSION_IS_VISIBLE:boolean");
                    foreach (Cube c in Cubes())
                    {
                        rs.Add(Db().Name, null, c.Name, "Measures", "[Measures]", null, "Measures", 0u, (short)2, (uint)c.Measures.Count, "[Measures]", null, false, false, 0, null, true);
                        for (int i = 0; i < c.Dims.Count; i++)
                        {
                            Dim d = c.Dims[i];
                            // Every non-measure dimension gets DIMENSION_TYPE 3 here. SSAS reports
                            // each dimension's declared type, such as 1 for a time dimension.
                            rs.Add(Db().Name, null, c.Name, d.Name, d.UName, null, d.Name, (uint)(i + 1), (short)3, (uint)d.MemberDefs.Count + 1,
                                d.Hiers.FirstOrDefault()?.UName, null, false, false, 1, d.Name, true);
                        }
                    }
                    return rs.Filter(restr);
                }
            case "MDSCHEMA_HIERARCHIES":
                {
                    var rs = new Rowset("CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "DIMENSION_UNIQUE_NAME", "HIERARCHY_NAME", "HIERARCHY_UNIQUE_NAME", "HIERARCHY_GUID:uuid",
                        "HIERARCHY_CAPTION", "DIMENSION_TYPE:short", "HIERARCHY_CARDINALITY:unsignedInt", "DEFAULT_MEMBER", "ALL_MEMBER", "DESCRIPTION", "STRUCTURE:short",
                        "IS_VIRTUAL:boolean", "IS_READWRITE:boolean", "DIMENSION_UNIQUE_SETTINGS:int", "DIMENSION_MASTER_UNIQUE_NAME", "DIMENSION_IS_VISIBLE:boolean",
                        "HIERARCHY_ORDINAL:unsignedInt", "DIMENSION_IS_SHARED:boolean", "HIERARCHY_IS_VISIBLE:boolean", "HIERARCHY_ORIGIN:unsignedShort",
                        "HIERARCHY_DISPLAY_FOLDER", "INSTANCE_SELECTION:short", "GROUPING_BEHAVIOR:short", "STRUCTURE_TYPE");
                    foreach (Cube c in Cubes())
                        foreach (Hier h in c.Hiers)
                        {
                            bool m = h.Dim == null;
                            rs.Add(Db().Name, null, c.Name, m ? "[Measures]" : h.Dim.UName, h.Name, h.UName, null, h.Name, (short)(m ? 2 : 3), (uint)h.Members.Count,
                                h.Default?.UName, h.All?.UName, null, (short)0, false, false, 1, null, true, (uint)(m ? 0 : h.Ordinal + 1), true, true,
                                (ushort)(m || !h.IsAttribute ? 1 : 2), "", (short)0, (short)1, "Natural");
                        }
                    return rs.Filter(restr);
                }
            case "MDSCHEMA_LEVELS":
                {
                    var rs = new Rowset("CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "DIMENSION_UNIQUE_NAME", "HIERARCHY_UNIQUE_NAME", "LEVEL_NAME", "LEVEL_UNIQUE_NAME",
                        "LEVEL_GUID:uuid", "LEVEL_CAPTION", "LEVEL_NUMBER:unsignedInt", "LEVEL_CARDINALITY:unsignedInt", "LEVEL_TYPE:int", "DESCRIPTION",
                        "CUSTOM_ROLLUP_SETTINGS:int", "LEVEL_UNIQUE_SETTINGS:int", "LEVEL_IS_VISIBLE:boolean", "LEVEL_ORDERING_PROPERTY", "LEVEL_DBTYPE:int",
                        "LEVEL_MASTER_UNIQUE_NAME", "LEVEL_NAME_SQL_COLUMN_NAME", "LEVEL_KEY_SQL_COLUMN_NAME", "LEVEL_UNIQUE_NAME_SQL_COLUMN_NAME",
                        "LEVEL_ATTRIBUTE_HIERARCHY_NAME", "LEVEL_KEY_CARDINALITY:unsignedShort", "LEVEL_ORIGIN:unsignedShort");
                    foreach (Cube c in Cubes())
                        foreach (Hier h in c.Hiers)
                            foreach (Level l in h.Levels)
                                rs.Add(Db().Name, null, c.Name, h.Dim == null ? "[Measures]" : h.Dim.UName, h.UName, l.Name, l.UName, null, l.Name, (uint)l.Number,
                                    (uint)l.Members.Count, l.IsAll ? 1 : 0, null, 0, 0, true, l.Name, 130, null, null, null, null, l.Attr?.Name ?? l.Name,
                                    (ushort)1, (ushort)(h.IsAttribute ? 2 : 1));
                    return rs.Filter(restr);
                }
            case "MDSCHEMA_MEASURES":
                {
                    var rs = new Rowset("CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "MEASURE_NAME", "MEASURE_UNIQUE_NAME", "MEASURE_CAPTION", "MEASURE_GUID:uuid",
                        "MEASURE_AGGREGATOR:int", "DATA_TYPE:unsignedShort", "NUMERIC_PRECISION:unsignedShort", "NUMERIC_SCALE:short", "MEASURE_UNITS", "DESCRIPTION",
                        "EXPRESSION", "MEASURE_IS_VISIBLE:boolean", "LEVELS_LIST", "MEASURE_NAME_SQL_COLUMN_NAME", "MEASURE_UNQUALIFIED_CAPTION", "MEASUREGROUP_NAME",
                        "MEASURE_DISPLAY_FOLDER", "DEFAULT_FORMAT_STRING");
                    foreach (Cube c in Cubes())
                        foreach (Measure m in c.Measures)
                            rs.Add(Db().Name, null, c.Name, m.Name, "[Measures].[" + m.Name + "]", m.Name, null,
                                m.Aggregate.ToLowerInvariant() switch { "count" => 2, "min" => 3, "max" => 4, "distinctcount" => 8, _ => 1 },
                                (ushort)5, (ushort)16, (short)-1, null, null, null, true, null, m.Name, m.Name, m.Group, "", m.Format);
                    return rs.Filter(restr);
                }
            case "MDSCHEMA_SETS":
                {
                    var rs = new Rowset("CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "SET_NAME", "SCOPE:int", "DESCRIPTION", "EXPRESSION", "DIMENSIONS", "SET_CAPTION",
                        "SET_DISPLAY_FOLDER", "SET_EVALUATION_CONTEXT:int");
                    foreach (Cube c in Cubes())
                        foreach (NamedSetDef s in c.Sets)
                        {
                            var q = new Query { Cube = c };
                            var set = Query.ToSet(q.Eval(Query.ParseExpr(s.Expression), q.DefaultContext()));
                            string dims = string.Join(",", set.FirstOrDefault()?.Select(m => m.H.UName) ?? Enumerable.Empty<string>());
                            rs.Add(Db().Name, null, c.Name, s.Name, 1, null, s.Expression, dims, s.Name, "", 1);
                        }
                    return rs.Filter(restr);
                }
            case "MDSCHEMA_PROPERTIES":
                {
                    var rs = new Rowset("CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "DIMENSION_UNIQUE_NAME", "HIERARCHY_UNIQUE_NAME", "LEVEL_UNIQUE_NAME",
                        "MEMBER_UNIQUE_NAME", "PROPERTY_TYPE:short", "PROPERTY_NAME", "PROPERTY_CAPTION", "DATA_TYPE:unsignedShort", "CHARACTER_MAXIMUM_LENGTH:unsignedInt",
                        "CHARACTER_OCTET_LENGTH:unsignedInt", "NUMERIC_PRECISION:unsignedShort", "NUMERIC_SCALE:short", "DESCRIPTION", "PROPERTY_CONTENT_TYPE:short",
                        "SQL_COLUMN_NAME", "LANGUAGE:unsignedShort", "PROPERTY_ORIGIN:unsignedShort", "PROPERTY_ATTRIBUTE_HIERARCHY_NAME",
                        "PROPERTY_CARDINALITY", "MIME_TYPE", "PROPERTY_IS_VISIBLE:boolean");
                    string ptype = R("PROPERTY_TYPE");
                    if (ptype == null || (int.Parse(ptype) & 1) != 0)
                        foreach (Cube c in Cubes())
                            foreach (Hier h in c.Hiers)
                                foreach (Level l in h.Levels)
                                    foreach (string p in l.PropNames)
                                        rs.Add(Db().Name, null, c.Name, h.Dim?.UName, h.UName, l.UName, null, (short)1, p, p, (ushort)130, 0u, 0u, (ushort)0, (short)0,
                                            null, (short)0, null, null, (ushort)1, p, "MANY", null, true);
                    return rs.Filter(restr);
                }
            case "MDSCHEMA_MEMBERS":
                return Members(Db(), restr);
            case "MDSCHEMA_ACTIONS":
                return Actions(Db(), restr);
        }
        // This stub throws for any request type not listed above. SSAS also answers further
        // Discover rowsets, such as DISCOVER_KEYWORDS, DISCOVER_LITERALS, MDSCHEMA_FUNCTIONS and
        // MDSCHEMA_MEASUREGROUPS.
        throw new XmlaException("The Discover request type " + type + " is not supported by this server");
    }

    static Rowset Members(Database db, List<KeyValuePair<string, string>> restr)
    {
        string R(string name) => restr.FirstOrDefault(r => r.Key.Equals(name, StringComparison.OrdinalIgnoreCase)).Value;
        var cubes = db.Cubes.Where(c => R("CUBE_NAME") == null || c.Name.Equals(R("CUBE_NAME"), StringComparison.OrdinalIgnoreCase)).ToList();
        var propNames = cubes.SelectMany(c => c.Hiers).SelectMany(h => h.Levels).SelectMany(l => l.PropNames).Distinct().ToList();
        var rs = new Rowset(new[] { "CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "DIMENSION_UNIQUE_NAME", "HIERARCHY_UNIQUE_NAME", "LEVEL_UNIQUE_NAME",
            "LEVEL_NUMBER:unsignedInt", "MEMBER_ORDINAL:unsignedInt", "MEMBER_NAME", "MEMBER_UNIQUE_NAME", "MEMBER_TYPE:int", "MEMBER_GUID:uuid", "MEMBER_CAPTION",
            "CHILDREN_CARDINALITY:unsignedInt", "PARENT_LEVEL:unsignedInt", "PARENT_UNIQUE_NAME", "PARENT_COUNT:unsignedInt", "DESCRIPTION", "EXPRESSION",
            "MEMBER_KEY", "IS_PLACEHOLDERMEMBER:boolean", "IS_DATAMEMBER:boolean" }.Concat(propNames).ToArray());
        string uname = R("MEMBER_UNIQUE_NAME");
        string treeOp = R("TREE_OP");
        foreach (Cube c in cubes)
        {
            IEnumerable<Mem> mems = c.Hiers.SelectMany(h => h.Members);
            if (uname != null)
            {
                Mem m = mems.FirstOrDefault(x => x.UName.Equals(uname, StringComparison.OrdinalIgnoreCase));
                if (m == null)
                    try { m = new Query { Cube = c }.Eval(Query.ParseExpr(uname), new Query { Cube = c }.DefaultContext()) as Mem; } catch (MdxException) { }
                if (m == null) continue;
                int op = treeOp == null ? 8 : int.Parse(treeOp);
                var found = new List<Mem>();
                if ((op & 32) != 0) for (Mem a = m.Parent; a != null; a = a.Parent) found.Insert(0, a);
                if ((op & 4) != 0 && m.Parent != null) found.Add(m.Parent);
                if ((op & 2) != 0) found.AddRange((m.Parent?.Children ?? m.L.Members).Where(x => x != m));
                if ((op & 8) != 0) found.Add(m);
                if ((op & 1) != 0) found.AddRange(m.Children);
                if ((op & 16) != 0) found.AddRange(m.H.Members.Where(x => x != m && IsUnder(x, m)));
                mems = found;
            }
            foreach (Mem m in mems)
            {
                var row = new List<object> { db.Name, null, c.Name, m.H.Dim?.UName ?? "[Measures]", m.H.UName, m.L.UName, (uint)m.L.Number, (uint)m.Ordinal,
                    m.Name, m.UName, m.Type, null, m.Name, (uint)m.Children.Count, m.Parent == null ? null : (uint)m.Parent.L.Number, m.Parent?.UName,
                    (uint)(m.Parent == null ? 0 : 1), null, null, m.Key ?? m.Name, false, false };
                foreach (string p in propNames) row.Add(m.Def?.Props.FirstOrDefault(x => x.Key == p).Value);
                rs.Rows.Add(row.ToArray());
            }
        }
        return rs.Filter(restr.Where(r => r.Key != "MEMBER_UNIQUE_NAME" || treeOp == null).ToList());
    }

    static bool IsUnder(Mem x, Mem a)
    {
        for (Mem p = x.Parent; p != null; p = p.Parent) if (p == a) return true;
        return false;
    }

    static readonly Dictionary<string, int> ActionTypes = new(StringComparer.OrdinalIgnoreCase) {
        ["URL"] = 1, ["Html"] = 2, ["Statement"] = 4, ["Dataset"] = 8, ["Rowset"] = 16, ["CommandLine"] = 32, ["Proprietary"] = 64, ["Report"] = 128, ["DrillThrough"] = 256 };
    static readonly Dictionary<string, int> TargetTypes = new(StringComparer.OrdinalIgnoreCase) {
        ["Cube"] = 1, ["Dimension"] = 2, ["Hierarchy"] = 2, ["Level"] = 3, ["DimensionMembers"] = 4, ["HierarchyMembers"] = 4, ["LevelMembers"] = 4,
        ["AttributeMembers"] = 4, ["Set"] = 5, ["Cells"] = 6 };

    static Rowset Actions(Database db, List<KeyValuePair<string, string>> restr)
    {
        string R(string name) => restr.FirstOrDefault(r => r.Key.Equals(name, StringComparison.OrdinalIgnoreCase)).Value;
        var rs = new Rowset("CATALOG_NAME", "SCHEMA_NAME", "CUBE_NAME", "ACTION_NAME", "ACTION_TYPE:int", "COORDINATE", "COORDINATE_TYPE:int", "ACTION_CAPTION",
            "DESCRIPTION", "CONTENT", "APPLICATION", "INVOCATION:int");
        // CUBE_NAME, COORDINATE and COORDINATE_TYPE are optional in this stub, and a missing
        // coordinate counts as empty. SSAS requires all three restrictions for MDSCHEMA_ACTIONS.
        string coordinate = R("COORDINATE") ?? "";
        foreach (Cube c in db.Cubes.Where(c => R("CUBE_NAME") == null || c.Name.Equals(R("CUBE_NAME"), StringComparison.OrdinalIgnoreCase)))
            foreach (ActionDef a in c.Actions)
            {
                int ctype = TargetTypes.GetValueOrDefault(a.TargetType ?? "", 6);
                if (R("COORDINATE_TYPE") is string ct && ct != "0" && ct != ctype.ToString()) continue;
                int atype = ActionTypes.GetValueOrDefault(a.Type ?? "", 1);
                string content;
                if (atype == 256) content = "DRILLTHROUGH SELECT " + (coordinate == "" ? "()" : coordinate) + " ON 0 FROM [" + c.Name + "]";
                else
                {
                    var q = new Query { Cube = c };
                    var ctx = q.DefaultContext();
                    if (coordinate != "" && coordinate != "()")
                        foreach (Mem m in Query.ToSet(q.Eval(Query.ParseExpr(coordinate), ctx)).FirstOrDefault() ?? new Tup()) ctx[m.H] = m;
                    content = Convert.ToString(q.Scalar(Query.ParseExpr(a.Expression == "" ? "\"\"" : a.Expression), ctx), CultureInfo.InvariantCulture);
                }
                rs.Add(db.Name, null, c.Name, a.Name, atype, coordinate, ctype, a.Caption == "" ? a.Name : a.Caption, a.Description, content, a.Application, 1);
            }
        return rs.Filter(restr.Where(r => r.Key is not ("COORDINATE" or "COORDINATE_TYPE" or "INVOCATION")).ToList());
    }
}
