// Stand-in for SQL Server Analysis Services: writes the result of an MDX statement as an XMLA
// MDDataSet (axes in TupleFormat and cell data) or, for DRILLTHROUGH, as a rowset of fact rows.
using System.Globalization;
using System.Security;
using System.Text;
using System.Xml;

namespace Xmla;

static class Results
{
    static string E(string s) => SecurityElement.Escape(s ?? "");

    public static string CellSet(Query q)
    {
        var sb = new StringBuilder();
        sb.Append("<root xmlns=\"urn:schemas-microsoft-com:xml-analysis:mddataset\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\">");
        sb.Append("<OlapInfo><CubeInfo><Cube><CubeName>" + E(q.Cube.Name) + "</CubeName></Cube></CubeInfo><AxesInfo>");
        var axisHiers = q.Axes.Select(a => a.Tuples.FirstOrDefault()?.Select(m => m.H).ToList() ?? new List<Hier>()).ToList();
        var used = axisHiers.SelectMany(x => x).ToHashSet();
        var slicer = q.Cube.Hiers.Where(h => !used.Contains(h)).ToList();
        for (int i = 0; i < q.Axes.Count; i++) AxisInfo(sb, "Axis" + i, axisHiers[i], q.Axes[i].Props);
        AxisInfo(sb, "SlicerAxis", slicer, new List<string>());
        // The cell properties are fixed here to VALUE, FORMATTED_VALUE and CELL_ORDINAL. SSAS
        // instead lists the properties named in the statement's CELL PROPERTIES clause, and uses
        // these three only as its default.
        sb.Append("</AxesInfo><CellInfo><Value name=\"VALUE\"/><FmtValue name=\"FORMATTED_VALUE\"/><CellOrdinal name=\"CELL_ORDINAL\" type=\"xsd:unsignedInt\"/></CellInfo></OlapInfo>");
        sb.Append("<Axes>");
        for (int i = 0; i < q.Axes.Count; i++) Axis(sb, "Axis" + i, q.Axes[i].Tuples, q.Axes[i].Props);
        Axis(sb, "SlicerAxis", new List<Tup> { new Tup(slicer.Select(h => q.Slicer[h])) }, new List<string>());
        sb.Append("</Axes><CellData>");
        var combos = new List<(Tup t, int ord)> { (new Tup(), 0) };
        int stride = 1;
        foreach (Axis a in q.Axes)
        {
            int s = stride;
            combos = a.Tuples.SelectMany((t, j) => combos.Select(c => (new Tup(c.t.Concat(t)), c.ord + j * s))).ToList();
            stride *= a.Tuples.Count;
        }
        foreach (var (t, ord) in combos.OrderBy(c => c.ord))
        {
            var ctx = new Dictionary<Hier, Mem>(q.Slicer);
            foreach (Mem m in t) ctx[m.H] = m;
            object v = q.CellValue(ctx);
            if (v == null) continue;
            string type = v is double ? "xsd:double" : "xsd:string";
            string text = v is double d ? d.ToString("R", CultureInfo.InvariantCulture) : v.ToString();
            sb.Append("<Cell CellOrdinal=\"" + ord + "\"><Value xsi:type=\"" + type + "\">" + E(text) + "</Value><FmtValue>" + E(q.Format(v, ctx)) + "</FmtValue></Cell>");
        }
        sb.Append("</CellData></root>");
        return sb.ToString();
    }

    // the requested DIMENSION PROPERTIES of one hierarchy: (name, element, xsd type)
    static List<(string name, string el, string type)> Props(Hier h, List<string> props)
    {
        var r = new List<(string, string, string)>();
        foreach (string p in props)
        {
            if (!p.StartsWith("["))
            {
                if (p is "MEMBER_UNIQUE_NAME" or "MEMBER_CAPTION" or "LEVEL_UNIQUE_NAME" or "LEVEL_NUMBER" or "DISPLAY_INFO") continue;
                r.Add((p, p, p is "MEMBER_TYPE" or "PARENT_LEVEL" or "PARENT_COUNT" or "CHILDREN_CARDINALITY" or "MEMBER_ORDINAL" ? "xsd:int" : "xsd:string"));
            }
            else if (p.StartsWith(h.UName + ".", StringComparison.OrdinalIgnoreCase) || p.StartsWith(h.Dim?.UName + ".[", StringComparison.OrdinalIgnoreCase))
                r.Add((p, XmlConvert.EncodeLocalName(p), "xsd:string"));
        }
        return r;
    }

    static string PropValue(Mem m, string p) => p.ToUpperInvariant() switch
    {
        "MEMBER_NAME" => m.Name,
        "MEMBER_TYPE" => m.Type.ToString(),
        "MEMBER_KEY" or "MEMBER_VALUE" or "KEY" or "KEY0" => m.Key ?? m.Name,
        "PARENT_UNIQUE_NAME" => m.Parent?.UName,
        "PARENT_LEVEL" => m.Parent == null ? null : m.Parent.L.Number.ToString(),
        "PARENT_COUNT" => m.Parent == null ? "0" : "1",
        "CHILDREN_CARDINALITY" => m.Children.Count.ToString(),
        "MEMBER_ORDINAL" => m.Ordinal.ToString(),
        "NAME" or "CAPTION" => m.Name,
        "ID" or "DESCRIPTION" => null,
        _ => m.Def?.Props.FirstOrDefault(x => p.EndsWith(".[" + x.Key + "]", StringComparison.OrdinalIgnoreCase) && p.StartsWith(m.L.UName + ".", StringComparison.OrdinalIgnoreCase)).Value
    };

    static void AxisInfo(StringBuilder sb, string name, List<Hier> hiers, List<string> props)
    {
        sb.Append("<AxisInfo name=\"" + name + "\">");
        foreach (Hier h in hiers)
        {
            string n = E(h.UName);
            sb.Append("<HierarchyInfo name=\"" + n + "\"><UName name=\"" + n + ".[MEMBER_UNIQUE_NAME]\" type=\"xsd:string\"/><Caption name=\"" + n
                + ".[MEMBER_CAPTION]\" type=\"xsd:string\"/><LName name=\"" + n + ".[LEVEL_UNIQUE_NAME]\" type=\"xsd:string\"/><LNum name=\"" + n
                + ".[LEVEL_NUMBER]\" type=\"xsd:int\"/><DisplayInfo name=\"" + n + ".[DISPLAY_INFO]\" type=\"xsd:unsignedInt\"/>");
            foreach (var p in Props(h, props))
                sb.Append("<" + p.el + " name=\"" + E(p.name.StartsWith("[") ? p.name : h.UName + ".[" + p.name + "]") + "\" type=\"" + p.type + "\"/>");
            sb.Append("</HierarchyInfo>");
        }
        sb.Append("</AxisInfo>");
    }

    static void Axis(StringBuilder sb, string name, List<Tup> tuples, List<string> props)
    {
        sb.Append("<Axis name=\"" + name + "\"><Tuples>");
        for (int i = 0; i < tuples.Count; i++)
        {
            sb.Append("<Tuple>");
            for (int j = 0; j < tuples[i].Count; j++)
            {
                Mem m = tuples[i][j];
                uint info = (uint)Math.Min(m.Children.Count, 0xFFFF);
                if (i + 1 < tuples.Count && j < tuples[i + 1].Count && tuples[i + 1][j].Parent == m) info |= 0x10000;
                if (i > 0 && j < tuples[i - 1].Count && m.Parent != null && tuples[i - 1][j].Parent == m.Parent) info |= 0x20000;
                sb.Append("<Member Hierarchy=\"" + E(m.H.UName) + "\"><UName>" + E(m.UName) + "</UName><Caption>" + E(m.Name) + "</Caption><LName>"
                    + E(m.L.UName) + "</LName><LNum>" + m.L.Number + "</LNum><DisplayInfo>" + info + "</DisplayInfo>");
                foreach (var p in Props(m.H, props))
                {
                    string v = PropValue(m, p.name);
                    if (v != null) sb.Append("<" + p.el + ">" + E(v) + "</" + p.el + ">");
                }
                sb.Append("</Member>");
            }
            sb.Append("</Tuple>");
        }
        sb.Append("</Tuples></Axis>");
    }

    public static Rowset Drillthrough(Query q)
    {
        var ctx = new Dictionary<Hier, Mem>(q.Slicer);
        foreach (Axis a in q.Axes)
        {
            if (a.Tuples.Count > 1) throw new MdxException("DRILLTHROUGH needs a single cell");
            foreach (Tup t in a.Tuples) foreach (Mem m in t) ctx[m.H] = m;
        }
        if (ctx.Values.Any(m => m?.Calc != null && q.AggSet(m) == null)) throw new MdxException("DRILLTHROUGH cannot start from a calculated member");
        var cols = q.Cube.Dims.Select(d => "[$" + d.Name + "].[" + (d.KeyAttr?.Name ?? d.Name) + "]:string")
            .Concat(q.Cube.Measures.Select(m => "[" + m.Group + "].[" + m.Name + "]:double")).ToArray();
        var rs = new Rowset(cols);
        foreach (var row in q.Rows(ctx))
        {
            if (q.MaxRows > 0 && rs.Rows.Count >= q.MaxRows) break;
            var r = new List<object>();
            foreach (Dim d in q.Cube.Dims)
            {
                string key = row.GetValueOrDefault(d.Id);
                r.Add(d.MemberDefs.FirstOrDefault(m => m.Attr == d.KeyAttr?.Id && m.Key == key)?.Name ?? key);
            }
            foreach (Measure m in q.Cube.Measures)
                r.Add(row.TryGetValue(m.Id, out string v) && v != "" ? double.Parse(v, CultureInfo.InvariantCulture) : null);
            rs.Rows.Add(r.ToArray());
        }
        return rs;
    }
}
