// Stand-in for SQL Server Analysis Services: the in-memory form of one catalog file (see ../CATALOG.md),
// with the hierarchies, levels and members that the XMLA server shows for it.
using System.Xml;

namespace Xmla;

class Database
{
    public string Name;
    public List<Dim> Dims = new();
    public List<Cube> Cubes = new();

    static readonly Dictionary<string, (DateTime, Database)> cache = new();

    public static List<string> Files(string folder) => Directory.GetFiles(folder, "*.xml").OrderBy(f => f).ToList();

    public static Database Find(string folder, string name)
    {
        foreach (string f in Files(folder))
        {
            Database db = Load(f);
            if (name == null || db.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) return db;
        }
        return null;
    }

    public static Database Load(string file)
    {
        DateTime t = File.GetLastWriteTimeUtc(file);
        lock (cache)
        {
            if (cache.TryGetValue(file, out var c) && c.Item1 == t) return c.Item2;
            var doc = new XmlDocument();
            doc.Load(file);
            Database db = new Database(doc.DocumentElement);
            cache[file] = (t, db);
            return db;
        }
    }

    Database(XmlElement e)
    {
        Name = e.GetAttribute("Name");
        foreach (XmlElement d in e.SelectNodes("Dimensions/Dimension")) Dims.Add(new Dim(d));
        foreach (XmlElement c in e.SelectNodes("Cubes/Cube")) Cubes.Add(new Cube(this, c));
    }
}

class Attr
{
    public string Id, Name;
    public bool Visible, IsKey;
    public string ParentAttr;  // attribute of the level above it in the user hierarchies
}

class MemberDef
{
    public string Attr, Key, Name, Parent;
    public List<KeyValuePair<string, string>> Props = new();
}

class Dim
{
    public string Id, Name;
    public List<Attr> Attrs = new();
    public List<MemberDef> MemberDefs = new();
    public List<Hier> Hiers = new();
    public Attr KeyAttr;
    // for each key-attribute member: attribute id -> key of the member above it (itself included)
    public Dictionary<string, Dictionary<string, string>> Chains = new();

    public Dim(XmlElement e)
    {
        Id = e.GetAttribute("Id");
        Name = e.GetAttribute("Name");
        if (Id == "") Id = Name;
        foreach (XmlElement a in e.SelectNodes("Attributes/Attribute"))
            Attrs.Add(new Attr { Id = a.GetAttribute("Id") == "" ? a.GetAttribute("Name") : a.GetAttribute("Id"), Name = a.GetAttribute("Name"),
                Visible = a.GetAttribute("AttributeHierarchyVisible") != "false", IsKey = a.GetAttribute("Usage") == "Key" });
        KeyAttr = Attrs.FirstOrDefault(a => a.IsKey) ?? Attrs.FirstOrDefault();
        foreach (XmlElement m in e.SelectNodes("Members/Member"))
        {
            var md = new MemberDef { Attr = m.GetAttribute("Attribute"), Key = m.GetAttribute("Key"), Name = m.GetAttribute("Name"),
                Parent = m.HasAttribute("Parent") ? m.GetAttribute("Parent") : null };
            if (md.Name == "") md.Name = md.Key;
            foreach (XmlElement p in m.SelectNodes("Property")) md.Props.Add(new(p.GetAttribute("Name"), p.GetAttribute("Value")));
            MemberDefs.Add(md);
        }
        var userHiers = e.SelectNodes("Hierarchies/Hierarchy").Cast<XmlElement>().ToList();
        foreach (XmlElement h in userHiers)
        {
            var lv = h.SelectNodes("Levels/Level").Cast<XmlElement>().Select(l => l.GetAttribute("SourceAttributeID")).ToList();
            // Unlike Analysis Services, which links attributes through the dimension's attribute
            // relationships, this stub takes an attribute's parent from the level above it in the
            // first user hierarchy that lists it, and later hierarchies never change it.
            for (int i = 1; i < lv.Count; i++)
            {
                Attr a = FindAttr(lv[i]);
                if (a != null && a.ParentAttr == null) a.ParentAttr = lv[i - 1];
            }
        }
        foreach (MemberDef k in MemberDefs.Where(m => KeyAttr != null && m.Attr == KeyAttr.Id))
        {
            var chain = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            MemberDef cur = k;
            Attr a = KeyAttr;
            while (cur != null && a != null && !chain.ContainsKey(a.Id))
            {
                chain[a.Id] = cur.Key;
                if (cur.Parent == null || a.ParentAttr == null) break;
                a = FindAttr(a.ParentAttr);
                cur = a == null ? null : MemberDefs.FirstOrDefault(m => m.Attr == a.Id && m.Key == cur.Parent);
            }
            Chains[k.Key] = chain;
        }
        foreach (XmlElement h in userHiers)
        {
            var levels = h.SelectNodes("Levels/Level").Cast<XmlElement>().Select(l => (l.GetAttribute("Name"), l.GetAttribute("SourceAttributeID"))).ToList();
            Hiers.Add(new Hier(this, h.GetAttribute("Name"), levels, false));
        }
        foreach (Attr a in Attrs.Where(a => a.Visible))
            Hiers.Add(new Hier(this, a.Name, new() { (a.Name, a.Id) }, true));
        for (int i = 0; i < Hiers.Count; i++) Hiers[i].Ordinal = i;
    }

    public Attr FindAttr(string id) => Attrs.FirstOrDefault(a => a.Id.Equals(id, StringComparison.OrdinalIgnoreCase));
    public string UName => "[" + Name + "]";
}

class Hier
{
    public Dim Dim;            // null for the measures hierarchy
    public string Name, UName;
    public bool IsAttribute;
    public int Ordinal;
    public List<Level> Levels = new();
    public List<Mem> Members = new();  // in hierarchy order
    public Mem All;

    public Hier(Dim dim, string name, List<(string name, string attr)> levels, bool isAttribute)
    {
        Dim = dim; Name = name; IsAttribute = isAttribute;
        UName = dim.UName + ".[" + name + "]";
        Level all = new Level { H = this, Name = "(All)", UName = UName + ".[(All)]", Number = 0, IsAll = true };
        Levels.Add(all);
        All = new Mem { H = this, L = all, Name = "All", UName = UName + ".[All]", Type = 2 };
        all.Members.Add(All);
        foreach (var (ln, attr) in levels)
            Levels.Add(new Level { H = this, Name = ln, UName = UName + ".[" + ln + "]", Number = Levels.Count, Attr = dim.FindAttr(attr) });
        for (int i = 1; i < Levels.Count; i++)
        {
            Level l = Levels[i];
            if (l.Attr == null) continue;
            foreach (MemberDef md in dim.MemberDefs.Where(m => m.Attr.Equals(l.Attr.Id, StringComparison.OrdinalIgnoreCase)))
            {
                Mem parent = i == 1 ? All : Levels[i - 1].Members.FirstOrDefault(p => p.Key == md.Parent);
                if (parent == null) continue;
                var m = new Mem { H = this, L = l, Name = md.Name, Key = md.Key, Parent = parent, Def = md,
                    UName = (isAttribute ? UName : l.UName) + ".&[" + md.Key.Replace("]", "]]") + "]" };
                parent.Children.Add(m);
                l.Members.Add(m);
                foreach (var p in md.Props) if (!l.PropNames.Contains(p.Key)) l.PropNames.Add(p.Key);
            }
        }
        // Members keep the order of the catalog file under each parent, while Analysis Services
        // sorts them by each attribute's OrderBy setting, which is by key unless set otherwise.
        Order(All);
        for (int i = 0; i < Levels.Count; i++)  // level order follows hierarchy order
            Levels[i].Members = Members.Where(m => m.L == Levels[i]).ToList();
    }

    public Hier(Cube cube)  // the measures hierarchy
    {
        Name = "Measures"; UName = "[Measures]";
        Level l = new Level { H = this, Name = "MeasuresLevel", UName = "[Measures].[MeasuresLevel]", Number = 0 };
        Levels.Add(l);
        foreach (Measure ms in cube.Measures)
        {
            var m = new Mem { H = this, L = l, Name = ms.Name, UName = "[Measures].[" + ms.Name + "]", Measure = ms, Type = 3 };
            l.Members.Add(m);
            Members.Add(m);
        }
    }

    void Order(Mem m)
    {
        m.Ordinal = Members.Count;
        Members.Add(m);
        foreach (Mem c in m.Children) Order(c);
    }

    public Mem Default => All ?? Members.FirstOrDefault();
}

class Level
{
    public Hier H;
    public string Name, UName;
    public int Number;
    public bool IsAll;
    public Attr Attr;
    public List<Mem> Members = new();
    public List<string> PropNames = new();
}

class Mem
{
    public Hier H;
    public Level L;
    public string Name, Key, UName;
    public Mem Parent;
    public List<Mem> Children = new();
    public int Ordinal;
    public int Type = 1;       // 1 regular, 2 all, 3 measure, 4 formula
    public MemberDef Def;
    public Measure Measure;
    public Calc Calc;          // calculated member of a query
    public int LevelDepth => L.Number;
    public override string ToString() => UName;
}

class Measure
{
    public string Id, Name, Group, Aggregate, Format;
}

class NamedSetDef
{
    public string Name, Expression;
}

class ActionDef
{
    public string Name, Type, TargetType, Target, Caption, Description, Expression, Application;
}

class Cube
{
    public Database Db;
    public string Name, Description;
    public List<Dim> Dims = new();
    public List<Measure> Measures = new();
    public Hier MeasuresHier;
    public List<NamedSetDef> Sets = new();
    public List<ActionDef> Actions = new();
    public List<Dictionary<string, string>> Facts = new();

    public Cube(Database db, XmlElement e)
    {
        Db = db;
        Name = e.GetAttribute("Name");
        Description = e.GetAttribute("Description");
        foreach (XmlElement cd in e.SelectNodes("Dimensions/CubeDimension"))
        {
            Dim d = db.Dims.FirstOrDefault(x => x.Id.Equals(cd.GetAttribute("DimensionID"), StringComparison.OrdinalIgnoreCase));
            if (d != null) Dims.Add(d);
        }
        foreach (XmlElement g in e.SelectNodes("MeasureGroups/MeasureGroup"))
            foreach (XmlElement m in g.SelectNodes("Measure"))
                Measures.Add(new Measure { Id = m.GetAttribute("Id") == "" ? m.GetAttribute("Name") : m.GetAttribute("Id"), Name = m.GetAttribute("Name"),
                    Group = g.GetAttribute("Name"), Aggregate = m.GetAttribute("AggregateFunction") == "" ? "Sum" : m.GetAttribute("AggregateFunction"),
                    Format = m.GetAttribute("FormatString") });
        MeasuresHier = new Hier(this);
        foreach (XmlElement s in e.SelectNodes("NamedSets/NamedSet"))
            Sets.Add(new NamedSetDef { Name = s.GetAttribute("Name"), Expression = s.GetAttribute("Expression") });
        foreach (XmlElement a in e.SelectNodes("Actions/Action"))
            Actions.Add(new ActionDef { Name = a.GetAttribute("Name"), Type = a.GetAttribute("Type"), TargetType = a.GetAttribute("TargetType"),
                Target = a.GetAttribute("Target"), Caption = a.GetAttribute("Caption"), Description = a.GetAttribute("Description"),
                Expression = a.GetAttribute("Expression"), Application = a.GetAttribute("Application") });
        foreach (XmlElement r in e.SelectNodes("Facts/Row"))
        {
            var row = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (XmlAttribute a in r.Attributes) row[a.Name] = a.Value;
            Facts.Add(row);
        }
    }

    public IEnumerable<Hier> Hiers => Dims.SelectMany(d => d.Hiers).Prepend(MeasuresHier);
}
