// Stand-in for SQL Server Analysis Services: parses and evaluates the small part of MDX that the
// product's MDal sends (select with sets on axes, with member/set, where slicer, drillthrough),
// computing cell values from the catalog's fact rows. Anything else is refused with an error.
using System.Globalization;
using System.Text;

namespace Xmla;

class MdxException : Exception { public MdxException(string m) : base(m) { } }

class Tok { public char K; public string T; public override string ToString() => T; }  // K: [ bracket, & key, w word, n number, s string, o symbol

abstract class Node { }
class NNum : Node { public double V; }
class NStr : Node { public string V; }
class NNeg : Node { public Node E; }
class NBin : Node { public string Op; public Node L, R; }
class NSet : Node { public List<Node> Items = new(); }
class NTuple : Node { public List<Node> Items = new(); }
class NCall : Node { public string Name; public List<Node> Args = new(); }
class Seg { public string Name; public bool Key, Word, Parens; public List<Node> Args = new(); }
class NPath : Node { public List<Seg> Segs = new(); }

class Calc { public Node Expr; public int Solve; public string Format; public bool AggDone; public List<Tup> Agg; }

class Tup : List<Mem>
{
    public Tup() { }
    public Tup(IEnumerable<Mem> m) : base(m) { }
}

class Axis { public List<Tup> Tuples = new(); public bool NonEmpty; public Node Expr; public List<string> Props = new(); }

class Query
{
    public Cube Cube;
    public bool Drillthrough;
    public int MaxRows = -1;
    public List<Axis> Axes = new();
    public Node Where;
    public Dictionary<string, Mem> Calcs = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, Node> Sets = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<Hier, Mem> Slicer;

    static readonly string[] Methods = { "children", "parent", "firstchild", "lastchild", "siblings", "lead", "lag", "prevmember", "nextmember",
        "members", "allmembers", "currentmember", "defaultmember", "name", "uniquename", "caption", "item", "count", "level", "hierarchy", "properties" };

    // ---------------- tokens and parsing ----------------
    List<Tok> toks;
    int p;

    static List<Tok> Lex(string s)
    {
        var r = new List<Tok>();
        int i = 0;
        while (i < s.Length)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '/' && i + 1 < s.Length && s[i + 1] == '/') { while (i < s.Length && s[i] != '\n') i++; continue; }
            if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { while (i < s.Length && s[i] != '\n') i++; continue; }
            if (c == '[' || (c == '&' && i + 1 < s.Length && s[i + 1] == '['))
            {
                bool key = c == '&';
                i += key ? 2 : 1;
                var sb = new StringBuilder();
                while (true)
                {
                    if (i >= s.Length) throw new MdxException("Unterminated [ in MDX");
                    if (s[i] == ']') { if (i + 1 < s.Length && s[i + 1] == ']') { sb.Append(']'); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok { K = key ? '&' : '[', T = sb.ToString() });
                continue;
            }
            if (c == '\'' || c == '"')
            {
                i++;
                var sb = new StringBuilder();
                while (true)
                {
                    if (i >= s.Length) throw new MdxException("Unterminated string in MDX");
                    if (s[i] == c) { if (i + 1 < s.Length && s[i + 1] == c) { sb.Append(c); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok { K = 's', T = sb.ToString() });
                continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1]) && (r.Count == 0 || r[^1].K == 'o')))
            {
                int st = i;
                while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                r.Add(new Tok { K = 'n', T = s[st..i] });
                continue;
            }
            if (char.IsLetter(c) || c == '_' || c == '$')
            {
                int st = i;
                while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '$')) i++;
                r.Add(new Tok { K = 'w', T = s[st..i] });
                continue;
            }
            if (i + 1 < s.Length && (s.Substring(i, 2) is "<>" or "<=" or ">=")) { r.Add(new Tok { K = 'o', T = s.Substring(i, 2) }); i += 2; continue; }
            if ("(){},.:*+-/=<>;".IndexOf(c) >= 0) { r.Add(new Tok { K = 'o', T = c.ToString() }); i++; continue; }
            throw new MdxException("Unexpected character '" + c + "' in MDX");
        }
        return r;
    }

    Tok Peek => p < toks.Count ? toks[p] : null;
    bool IsWord(string w, int at = 0) => p + at < toks.Count && toks[p + at].K == 'w' && toks[p + at].T.Equals(w, StringComparison.OrdinalIgnoreCase);
    bool IsSym(string s) => Peek != null && Peek.K == 'o' && Peek.T == s;
    void Expect(string s)
    {
        if (IsSym(s) || IsWord(s)) { p++; return; }
        throw new MdxException("Expected '" + s + "' near '" + (Peek?.T ?? "end of statement") + "'");
    }

    public static Node ParseExpr(string s)
    {
        var q = new Query { toks = Lex(s) };
        Node n = q.Expr();
        if (q.p < q.toks.Count) throw new MdxException("Unexpected '" + q.toks[q.p].T + "' in expression");
        return n;
    }

    public static Query Parse(string mdx, Database db)
    {
        var q = new Query { toks = Lex(mdx) };
        if (q.IsWord("drillthrough"))
        {
            q.p++; q.Drillthrough = true;
            while (q.IsWord("maxrows") || q.IsWord("firstrowset"))
            {
                bool max = q.IsWord("maxrows"); q.p++;
                int n = int.Parse(q.toks[q.p++].T, CultureInfo.InvariantCulture);
                // The FIRSTROWSET number is read and dropped, while Analysis Services uses it to
                // choose which rowset of a drillthrough comes first.
                if (max) q.MaxRows = n;
            }
        }
        var withs = new List<(bool set, Node name, Node expr, int solve, string fmt)>();
        if (q.IsWord("with"))
        {
            q.p++;
            while (q.IsWord("member") || q.IsWord("set"))
            {
                bool set = q.IsWord("set"); q.p++;
                Node name = q.Postfix();
                q.Expect("as");
                Node expr = q.Peek?.K == 's' ? ParseExpr(q.toks[q.p++].T) : q.Expr();
                int solve = 0; string fmt = null;
                while (q.IsSym(","))
                {
                    q.p++;
                    string prop = q.toks[q.p++].T;
                    q.Expect("=");
                    Tok v = q.toks[q.p++];
                    if (v.K == 'o' && v.T == "-") v = new Tok { K = 'n', T = "-" + q.toks[q.p++].T };
                    if (prop.Equals("SOLVE_ORDER", StringComparison.OrdinalIgnoreCase)) solve = int.Parse(v.T, CultureInfo.InvariantCulture);
                    if (prop.Equals("FORMAT_STRING", StringComparison.OrdinalIgnoreCase)) fmt = v.T;
                }
                withs.Add((set, name, expr, solve, fmt));
            }
        }
        q.Expect("select");
        if (!q.IsWord("from"))
        {
            while (true)
            {
                var ax = new Axis();
                if (q.IsWord("non") && q.IsWord("empty", 1)) { q.p += 2; ax.NonEmpty = true; }
                ax.Expr = q.IsWord("on") ? new NSet() : q.Expr();
                if (q.IsWord("dimension") && q.IsWord("properties", 1)) q.p++;
                if (q.IsWord("properties"))
                {
                    q.p++;
                    while (true)
                    {
                        var pn = q.Postfix() as NPath ?? throw new MdxException("A property name was expected");
                        ax.Props.Add(string.Join(".", pn.Segs.Select(x => x.Word ? x.Name : "[" + x.Name + "]")));
                        if (q.IsSym(",")) { q.p++; continue; }
                        break;
                    }
                }
                q.Expect("on");
                Tok at = q.toks[q.p++];
                int n = at.K == 'n' ? int.Parse(at.T) : at.T.ToLowerInvariant() switch
                {
                    "columns" => 0, "rows" => 1, "pages" => 2,
                    "axis" => q.AxisNumber(),
                    _ => throw new MdxException("Unknown axis '" + at.T + "'")
                };
                // Axes must be written in order here, whereas Analysis Services accepts them in
                // any order as long as no axis number is skipped.
                if (n != q.Axes.Count) throw new MdxException("Axes must be given in order (columns, then rows)");
                q.Axes.Add(ax);
                if (q.IsSym(",")) { q.p++; continue; }
                break;
            }
        }
        q.Expect("from");
        Tok cube = q.toks[q.p++];
        q.Cube = db.Cubes.FirstOrDefault(c => c.Name.Equals(cube.T, StringComparison.OrdinalIgnoreCase))
            ?? throw new MdxException("The cube '" + cube.T + "' does not exist in the database '" + db.Name + "'");
        if (q.IsWord("where")) { q.p++; q.Where = q.Expr(); }
        // A CELL PROPERTIES clause and a drillthrough RETURN column list are read past and
        // ignored, unlike Analysis Services, which limits the cell properties or the returned
        // columns to those named.
        if (q.IsWord("cell")) { while (q.Peek != null && !q.IsWord("return")) q.p++; }
        if (q.IsWord("return")) { while (q.Peek != null) q.p++; }
        if (q.IsSym(";")) q.p++;
        if (q.p < q.toks.Count) throw new MdxException("Unexpected '" + q.toks[q.p].T + "' in MDX statement");

        foreach (var w in withs)
        {
            var path = w.name as NPath ?? throw new MdxException("A calculated member or set needs a name");
            if (w.set) { q.Sets[path.Segs.Last().Name] = w.expr; continue; }
            q.DefineCalc(path, w.expr, w.solve, w.fmt);
        }
        return q;
    }

    int AxisNumber()
    {
        Expect("(");
        int n = int.Parse(toks[p++].T);
        Expect(")");
        return n;
    }

    void DefineCalc(NPath path, Node expr, int solve, string fmt)
    {
        var names = path.Segs.Select(s => s.Name).ToList();
        Hier h;
        if (names.Count == 2 && names[0].Equals("Measures", StringComparison.OrdinalIgnoreCase)) h = Cube.MeasuresHier;
        else
        {
            Dim d = Cube.Dims.FirstOrDefault(x => x.Name.Equals(names[0], StringComparison.OrdinalIgnoreCase))
                ?? throw new MdxException("The dimension '[" + names[0] + "]' of the calculated member " + Render(path) + " was not found");
            h = names.Count > 2 ? d.Hiers.FirstOrDefault(x => x.Name.Equals(names[1], StringComparison.OrdinalIgnoreCase)) : null;
            h ??= d.Hiers.FirstOrDefault() ?? throw new MdxException("The dimension " + d.UName + " has no hierarchy");
        }
        var m = new Mem { H = h, L = h.Levels[0], Name = names.Last(), UName = h.UName + ".[" + names.Last() + "]", Type = 4,
            Calc = new Calc { Expr = expr, Solve = solve, Format = fmt }, Ordinal = int.MaxValue };
        Calcs[Render(path)] = m;
        Calcs[m.UName] = m;
    }

    static string Render(NPath path) => string.Concat(path.Segs.Select((s, i) => (i > 0 ? "." : "") + (s.Key ? "&" : "") + "[" + s.Name + "]"));

    Node Expr()
    {
        Node l = And();
        while (IsWord("or")) { p++; l = new NBin { Op = "OR", L = l, R = And() }; }
        return l;
    }

    Node And()
    {
        Node l = Not();
        while (IsWord("and")) { p++; l = new NBin { Op = "AND", L = l, R = Not() }; }
        return l;
    }

    Node Not()
    {
        if (IsWord("not")) { p++; return new NCall { Name = "NOT", Args = new() { Not() } }; }
        Node l = Add();
        if (Peek != null && Peek.K == 'o' && Peek.T is "=" or "<>" or "<" or ">" or "<=" or ">=") { string op = toks[p++].T; return new NBin { Op = op, L = l, R = Add() }; }
        return l;
    }

    Node Add()
    {
        Node l = Mul();
        while (IsSym("+") || IsSym("-")) { string op = toks[p++].T; l = new NBin { Op = op, L = l, R = Mul() }; }
        return l;
    }

    Node Mul()
    {
        Node l = Range();
        while (IsSym("*") || IsSym("/")) { string op = toks[p++].T; l = new NBin { Op = op, L = l, R = Range() }; }
        return l;
    }

    Node Range()
    {
        Node l = Unary();
        if (IsSym(":")) { p++; return new NBin { Op = ":", L = l, R = Unary() }; }
        return l;
    }

    Node Unary()
    {
        if (IsSym("-")) { p++; return new NNeg { E = Unary() }; }
        return Postfix();
    }

    Node Postfix()
    {
        Node n = Primary();
        while (IsSym("."))
        {
            p++;
            Tok t = toks[p++];
            var seg = new Seg { Name = t.T, Key = t.K == '&', Word = t.K == 'w' };
            if (seg.Word && IsSym("(")) { seg.Parens = true; seg.Args = Args(); }
            if (n is NPath np) np.Segs.Add(seg);
            else { var call = new NPath(); call.Segs.Add(new Seg { Name = "", Word = true, Args = new() { n } }); call.Segs.Add(seg); n = call; }
        }
        return n;
    }

    List<Node> Args()
    {
        Expect("(");
        var a = new List<Node>();
        if (IsSym(")")) { p++; return a; }
        while (true)
        {
            a.Add(Expr());
            if (IsSym(",")) { p++; continue; }
            Expect(")");
            return a;
        }
    }

    Node Primary()
    {
        Tok t = Peek ?? throw new MdxException("Unexpected end of MDX");
        if (IsSym("{"))
        {
            p++;
            var s = new NSet();
            if (IsSym("}")) { p++; return s; }
            while (true)
            {
                s.Items.Add(Expr());
                if (IsSym(",")) { p++; continue; }
                Expect("}");
                return s;
            }
        }
        if (IsSym("("))
        {
            var items = Args();
            if (items.Count == 1) return items[0];
            var tu = new NTuple(); tu.Items.AddRange(items);
            return tu;
        }
        p++;
        if (t.K == 'n') return new NNum { V = double.Parse(t.T, CultureInfo.InvariantCulture) };
        if (t.K == 's') return new NStr { V = t.T };
        if (t.K == 'w' && IsSym("(")) return new NCall { Name = t.T.ToUpperInvariant(), Args = Args() };
        if (t.K == 'o') throw new MdxException("Unexpected '" + t.T + "' in MDX");
        var path = new NPath();
        path.Segs.Add(new Seg { Name = t.T, Key = t.K == '&', Word = t.K == 'w' });
        return path;
    }

    // ---------------- evaluation ----------------
    public Dictionary<Hier, Mem> DefaultContext()
    {
        var ctx = new Dictionary<Hier, Mem>();
        foreach (Hier h in Cube.Hiers) ctx[h] = h.Default;
        return ctx;
    }

    static Dictionary<Hier, Mem> With(Dictionary<Hier, Mem> ctx, IEnumerable<Mem> ms)
    {
        var c = new Dictionary<Hier, Mem>(ctx);
        foreach (Mem m in ms) c[m.H] = m;
        return c;
    }

    public void Run()
    {
        var ctx = DefaultContext();
        if (Where != null)
        {
            object w = Eval(Where, ctx);
            List<Tup> s = ToSet(w);
            // A WHERE set of more than one tuple is refused here, while Analysis Services accepts
            // such a set as a multi-member slicer.
            if (s.Count != 1) throw new MdxException("The WHERE clause must be a single tuple");
            ctx = With(ctx, s[0]);
        }
        Slicer = ctx;
        foreach (Axis a in Axes) a.Tuples = ToSet(Eval(a.Expr, ctx));
        for (int i = 0; i < Axes.Count; i++)
        {
            if (!Axes[i].NonEmpty) continue;
            var others = Axes.Where((a, j) => j != i).Select(a => a.Tuples).ToList();
            var combos = new List<Tup> { new Tup() };
            foreach (var o in others) combos = combos.SelectMany(c => o.Select(t => new Tup(c.Concat(t)))).ToList();
            Axes[i].Tuples = Axes[i].Tuples.Where(t => combos.Any(c => CellValue(With(With(ctx, t), c)) != null)).ToList();
        }
    }

    public static List<Tup> ToSet(object o) => o switch
    {
        null => new List<Tup>(),
        List<Tup> s => s,
        Tup t => new List<Tup> { t },
        Mem m => new List<Tup> { new Tup { m } },
        Level l => l.Members.Select(m => new Tup { m }).ToList(),
        Hier h => new List<Tup> { new Tup { h.Default } },
        Dim d => new List<Tup> { new Tup { d.Hiers[0].Default } },
        _ => throw new MdxException("A set was expected, not the value '" + o + "'")
    };

    public object Eval(Node n, Dictionary<Hier, Mem> ctx)
    {
        switch (n)
        {
            case NSet s:
                return s.Items.SelectMany(i => ToSet(Eval(i, ctx))).ToList();
            case NTuple t:
                {
                    var tu = new Tup();
                    foreach (Node i in t.Items)
                    {
                        object o = Eval(i, ctx);
                        if (o is Mem m) tu.Add(m);
                        else if (o is Tup x) tu.AddRange(x);
                        else if (o is Hier h) tu.Add(h.Default);
                        else throw new MdxException("A tuple may hold members only");
                    }
                    return tu;
                }
            case NBin b when b.Op == ":":
                {
                    Mem a = Eval(b.L, ctx) as Mem, z = Eval(b.R, ctx) as Mem;
                    if (a == null || z == null) return new List<Tup>();
                    if (a.L != z.L) throw new MdxException("The members of a range must be on one level");
                    int i = a.L.Members.IndexOf(a), j = z.L.Members.IndexOf(z);
                    if (i > j) (i, j) = (j, i);
                    return a.L.Members.GetRange(i, j - i + 1).Select(m => new Tup { m }).ToList();
                }
            case NBin b when b.Op is "=" or "<>" or "<" or ">" or "<=" or ">=" or "AND" or "OR":
                return Scalar(n, ctx);
            case NBin b when b.Op == "*":
                return Cross(ToSet(Eval(b.L, ctx)), ToSet(Eval(b.R, ctx)));
            case NBin b when b.Op == "+":
                return Distinct(ToSet(Eval(b.L, ctx)).Concat(ToSet(Eval(b.R, ctx))));
            case NBin b when b.Op == "-":
                {
                    var r = ToSet(Eval(b.R, ctx));
                    return ToSet(Eval(b.L, ctx)).Where(t => !r.Any(x => Same(x, t))).ToList();
                }
            case NCall c:
                return Call(c, ctx);
            case NPath path:
                return Resolve(path, ctx);
            case NNum or NStr or NNeg or NBin:
                return Scalar(n, ctx);
        }
        throw new MdxException("Unsupported MDX expression");
    }

    static bool Same(Tup a, Tup b) => a.Count == b.Count && a.Zip(b).All(x => x.First == x.Second);

    static List<Tup> Distinct(IEnumerable<Tup> s)
    {
        var r = new List<Tup>();
        foreach (Tup t in s) if (!r.Any(x => Same(x, t))) r.Add(t);
        return r;
    }

    static List<Tup> Cross(List<Tup> a, List<Tup> b) => a.SelectMany(x => b.Select(y => new Tup(x.Concat(y)))).ToList();

    object Call(NCall c, Dictionary<Hier, Mem> ctx)
    {
        List<Tup> Arg0() => ToSet(Eval(c.Args[0], ctx));
        int Count(int i) => c.Args.Count > i ? Convert.ToInt32(Scalar(c.Args[i], ctx) ?? 0.0, CultureInfo.InvariantCulture) : 1;
        if (c.Args.Count == 0) throw new MdxException("The function " + c.Name + " needs arguments");
        switch (c.Name)
        {
            case "HEAD": { var s = Arg0(); return s.Take(Math.Max(0, Count(1))).ToList(); }
            case "TAIL": { var s = Arg0(); int n = Math.Max(0, Count(1)); return s.Skip(Math.Max(0, s.Count - n)).ToList(); }
            case "CROSSJOIN": return c.Args.Skip(1).Aggregate(Arg0(), (a, x) => Cross(a, ToSet(Eval(x, ctx))));
            case "UNION": return Distinct(c.Args.SelectMany(x => ToSet(Eval(x, ctx))));
            case "EXCEPT": { var r = ToSet(Eval(c.Args[1], ctx)); return Arg0().Where(t => !r.Any(x => Same(x, t))).ToList(); }
            case "DISTINCT": return Distinct(Arg0());
            // The set is returned unchanged, so no calculated members are added, unlike Analysis
            // Services, which adds the calculated members of the set's levels.
            case "ADDCALCULATEDMEMBERS": return Arg0();
            case "FILTER": return Arg0().Where(t => True(Scalar(c.Args[1], With(ctx, t)))).ToList();
            case "SUBSET":
                {
                    var s = Arg0();
                    int st = Math.Max(0, Count(1));
                    return s.Skip(st).Take(c.Args.Count > 2 ? Math.Max(0, Count(2)) : int.MaxValue).ToList();
                }
            case "HIERARCHIZE":
                return Arg0().OrderBy(t => t, Comparer<Tup>.Create((x, y) =>
                {
                    for (int i = 0; i < Math.Min(x.Count, y.Count); i++) { int d = x[i].Ordinal.CompareTo(y[i].Ordinal); if (d != 0) return d; }
                    return 0;
                })).ToList();
            case "NONEMPTY":
                {
                    var by = c.Args.Count > 1 ? ToSet(Eval(c.Args[1], ctx)) : new List<Tup> { new Tup() };
                    return Arg0().Where(t => by.Any(b => CellValue(With(With(ctx, t), b)) != null)).ToList();
                }
            case "SUM": case "AGGREGATE": case "COUNT": case "AVG": case "MIN": case "MAX":
            case "LEFT": case "RIGHT": case "INSTR": case "LEN": case "UCASE": case "LCASE": case "NOT":
                return Scalar(c, ctx);
        }
        throw new MdxException("The function " + c.Name + " is not supported by this server");
    }

    object Resolve(NPath path, Dictionary<Hier, Mem> ctx)
    {
        object cur = null;
        var names = path.Segs[0].Name == "" && path.Segs[0].Word ? null : new StringBuilder();
        for (int i = 0; i < path.Segs.Count; i++)
        {
            Seg s = path.Segs[i];
            bool method = s.Word && (s.Parens || Methods.Contains(s.Name.ToLowerInvariant())) && (i > 0);
            if (i == 0 && s.Name == "" && s.Word) { cur = Eval(s.Args[0], ctx); continue; }
            if (method) { cur = Method(cur, s, ctx); names = null; continue; }
            if (names != null) names.Append((i > 0 ? "." : "") + (s.Key ? "&" : "") + "[" + s.Name + "]");
            if (names != null && Calcs.TryGetValue(names.ToString(), out Mem cm)) { cur = cm; continue; }
            cur = Step(cur, s, names?.ToString());
        }
        return cur;
    }

    object Step(object cur, Seg s, string soFar)
    {
        string n = s.Name;
        bool Eq(string a) => a != null && a.Equals(n, StringComparison.OrdinalIgnoreCase);
        switch (cur)
        {
            case null:
                if (!s.Key)
                {
                    // A query set and a cube named set are evaluated in the default context, so
                    // the WHERE slicer has no effect on them, whereas Analysis Services evaluates
                    // named sets after the slicer.
                    if (Sets.TryGetValue(n, out Node sn)) return Eval(sn, DefaultContext());
                    NamedSetDef cs = Cube.Sets.FirstOrDefault(x => Eq(x.Name));
                    if (cs != null) return Eval(ParseExpr(cs.Expression), DefaultContext());
                    if (Eq("Measures")) return Cube.MeasuresHier;
                    Dim d = Cube.Dims.FirstOrDefault(x => Eq(x.Name));
                    if (d != null) return d;
                }
                break;
            case Dim d:
                {
                    Hier h = d.Hiers.FirstOrDefault(x => Eq(x.Name) && !s.Key);
                    if (h != null) return h;
                    if (d.Hiers.Count > 0) return Step(d.Hiers[0], s, soFar);
                    break;
                }
            case Hier h:
                {
                    if (s.Key) return h.Members.FirstOrDefault(m => m.Key == n) ?? throw NotFound(soFar);
                    Level l = h.Levels.FirstOrDefault(x => Eq(x.Name));
                    if (l != null) return l;
                    Mem m = h.Members.FirstOrDefault(x => Eq(x.Name)) ?? Calcs.Values.FirstOrDefault(x => x.H == h && Eq(x.Name));
                    if (m != null) return m;
                    break;
                }
            case Level l:
                {
                    Mem m = l.Members.FirstOrDefault(x => s.Key ? x.Key == n : Eq(x.Name));
                    if (m != null) return m;
                    break;
                }
            case Mem pm:
                {
                    Mem m = pm.Children.FirstOrDefault(x => s.Key ? x.Key == n : Eq(x.Name));
                    if (m != null) return m;
                    break;
                }
        }
        throw NotFound(soFar);
    }

    MdxException NotFound(string name) => new MdxException("The member, level, hierarchy or set '" + name + "' was not found in the cube '" + Cube.Name + "'");

    object Method(object cur, Seg s, Dictionary<Hier, Mem> ctx)
    {
        string f = s.Name.ToLowerInvariant();
        int Arg(int i, int def) => s.Args.Count > i ? Convert.ToInt32(Scalar(s.Args[i], ctx) ?? 0.0, CultureInfo.InvariantCulture) : def;
        if (cur is Dim d && f is "members" or "allmembers" or "currentmember" or "defaultmember") cur = d.Hiers[0];
        switch (cur)
        {
            case Mem m:
                switch (f)
                {
                    case "children": return m.Children.Select(c => new Tup { c }).ToList();
                    case "parent": return m.Parent;
                    case "firstchild": return m.Children.FirstOrDefault();
                    case "lastchild": return m.Children.LastOrDefault();
                    case "siblings": return (m.Parent?.Children ?? m.L.Members).Select(c => new Tup { c }).ToList();
                    case "lead": case "lag": case "nextmember": case "prevmember":
                        {
                            int k = f == "lead" ? Arg(0, 1) : f == "lag" ? -Arg(0, 1) : f == "nextmember" ? 1 : -1;
                            int i = m.L.Members.IndexOf(m) + k;
                            return i >= 0 && i < m.L.Members.Count && m.Calc == null ? m.L.Members[i] : null;
                        }
                    case "name": case "caption": return m.Name;
                    case "uniquename": return m.UName;
                    case "properties":
                        {
                            string pn = Convert.ToString(Scalar(s.Args[0], ctx), CultureInfo.InvariantCulture);
                            return pn.ToUpperInvariant() switch
                            {
                                "KEY" or "KEY0" or "MEMBER_KEY" or "MEMBER_VALUE" => m.Key ?? m.Name,
                                "NAME" or "CAPTION" or "MEMBER_NAME" or "MEMBER_CAPTION" => m.Name,
                                _ => m.Def?.Props.FirstOrDefault(x => x.Key.Equals(pn, StringComparison.OrdinalIgnoreCase)).Value
                            };
                        }
                    case "level": return m.L;
                    case "hierarchy": return m.H;
                }
                break;
            case Level l:
                switch (f)
                {
                    case "members": case "allmembers": return l.Members.Select(c => new Tup { c }).ToList();
                    case "name": case "caption": return l.Name;
                    case "uniquename": return l.UName;
                }
                break;
            case Hier h:
                switch (f)
                {
                    // AllMembers gives the same list as Members here, and that list never holds
                    // calculated members, while in Analysis Services AllMembers also includes
                    // them.
                    case "members": case "allmembers": return h.Members.Select(c => new Tup { c }).ToList();
                    case "currentmember": return ctx.TryGetValue(h, out Mem cm) ? cm : h.Default;
                    case "defaultmember": return h.Default;
                    case "name": case "caption": return h.Name;
                    case "uniquename": return h.UName;
                }
                break;
            case List<Tup> set:
                switch (f)
                {
                    case "count": return (double)set.Count;
                    case "item": { int i = Arg(0, 0); return i < set.Count ? set[i] : null; }
                }
                break;
            case Tup t:
                if (f == "item") { int i = Arg(0, 0); return i < t.Count ? t[i] : null; }
                break;
        }
        throw new MdxException("The function ." + s.Name + " is not supported here by this server");
    }

    // a number or a string (or null for an empty cell)
    public object Scalar(Node n, Dictionary<Hier, Mem> ctx)
    {
        switch (n)
        {
            case NNum x: return x.V;
            case NStr x: return x.V;
            case NNeg x: { object v = Scalar(x.E, ctx); return v == null ? null : -Convert.ToDouble(v, CultureInfo.InvariantCulture); }
            case NBin b when b.Op is "AND" or "OR":
                {
                    bool l = True(Scalar(b.L, ctx));
                    if (b.Op == "AND" ? !l : l) return l ? 1.0 : 0.0;
                    return True(Scalar(b.R, ctx)) ? 1.0 : 0.0;
                }
            case NBin b when b.Op is "=" or "<>" or "<" or ">" or "<=" or ">=":
                {
                    object l = Scalar(b.L, ctx), r = Scalar(b.R, ctx);
                    int d = l is string || r is string
                        ? string.Compare(Convert.ToString(l, CultureInfo.InvariantCulture), Convert.ToString(r, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
                        : ((double?)l ?? 0).CompareTo((double?)r ?? 0);
                    bool ok = b.Op switch { "=" => d == 0, "<>" => d != 0, "<" => d < 0, ">" => d > 0, "<=" => d <= 0, _ => d >= 0 };
                    return ok ? 1.0 : 0.0;
                }
            case NCall c when c.Name is "LEFT" or "RIGHT" or "INSTR" or "LEN" or "UCASE" or "LCASE" or "NOT":
                {
                    var a = c.Args.Select(x => Scalar(x, ctx)).ToList();
                    string S(int i) => Convert.ToString(a[i], CultureInfo.InvariantCulture) ?? "";
                    int N(int i) => (int)Convert.ToDouble(a[i] ?? 0.0, CultureInfo.InvariantCulture);
                    switch (c.Name)
                    {
                        case "NOT": return True(a[0]) ? 0.0 : 1.0;
                        case "LEN": return (double)S(0).Length;
                        case "UCASE": return S(0).ToUpperInvariant();
                        case "LCASE": return S(0).ToLowerInvariant();
                        case "LEFT": return S(0).Substring(0, Math.Min(S(0).Length, N(1)));
                        case "RIGHT": return S(0).Substring(Math.Max(0, S(0).Length - N(1)));
                        default:
                            {
                                int st = a.Count > 2 ? N(0) : 1;
                                string h = S(a.Count > 2 ? 1 : 0), nd = S(a.Count > 2 ? 2 : 1);
                                return (double)(h.IndexOf(nd, Math.Max(0, st - 1), StringComparison.OrdinalIgnoreCase) + 1);
                            }
                    }
                }
            case NBin b when b.Op != ":":
                {
                    object l = Scalar(b.L, ctx), r = Scalar(b.R, ctx);
                    if (l is string || r is string)
                    {
                        if (b.Op != "+") throw new MdxException("Strings can only be joined with +");
                        return Convert.ToString(l, CultureInfo.InvariantCulture) + Convert.ToString(r, CultureInfo.InvariantCulture);
                    }
                    double? a = (double?)l, z = (double?)r;
                    switch (b.Op)
                    {
                        case "+": return a == null && z == null ? null : (a ?? 0) + (z ?? 0);
                        case "-": return a == null && z == null ? null : (a ?? 0) - (z ?? 0);
                        case "*": return a == null || z == null ? null : a * z;
                        // A zero divisor gives an empty cell here, while Analysis Services gives
                        // infinity, or an indeterminate value for 0/0.
                        case "/": return a == null || z == null || z == 0 ? null : a / z;
                    }
                    break;
                }
            case NCall c when c.Name is "SUM" or "AGGREGATE" or "COUNT" or "AVG" or "MIN" or "MAX":
                {
                    var set = ToSet(Eval(c.Args[0], ctx));
                    if (c.Name == "COUNT") return (double)set.Count;
                    if (c.Name == "AGGREGATE" && c.Args.Count == 1)
                    {
                        // like a subcube: each fact row counts once, however many tuples cover it
                        var ctxs = set.Select(t => With(ctx, t)).ToList();
                        Measure ms = ctx.GetValueOrDefault(Cube.MeasuresHier)?.Measure ?? Cube.Measures.FirstOrDefault();
                        if (ms != null && ctxs.All(x => x.Values.All(m => m?.Calc == null || AggSet(m) != null)))
                            return Aggregate(ms, ctxs.SelectMany(Rows).Distinct());
                    }
                    var vals = set.Select(t => c.Args.Count > 1 ? Scalar(c.Args[1], With(ctx, t)) : CellValue(With(ctx, t)))
                        .Where(v => v != null).Select(v => Convert.ToDouble(v, CultureInfo.InvariantCulture)).ToList();
                    string agg = c.Name;
                    if (agg == "AGGREGATE")
                    {
                        Measure m = ctx.GetValueOrDefault(Cube.MeasuresHier)?.Measure;
                        agg = m?.Aggregate.ToUpperInvariant() switch { "MIN" => "MIN", "MAX" => "MAX", _ => "SUM" };
                    }
                    if (vals.Count == 0) return null;
                    return agg switch { "AVG" => vals.Average(), "MIN" => vals.Min(), "MAX" => vals.Max(), _ => vals.Sum() };
                }
        }
        object o = Eval(n, ctx);
        switch (o)
        {
            case null: return null;
            case double or string: return o;
            case Mem m: return CellValue(With(ctx, new[] { m }));
            case Tup t: return CellValue(With(ctx, t));
        }
        throw new MdxException("A value was expected, not a set");
    }

    static bool True(object v) => v switch { null => false, double d => d != 0, string s => s != "", _ => true };

    int depth;

    public object CellValue(Dictionary<Hier, Mem> ctx)
    {
        Mem calc = null;
        foreach (Mem m in ctx.Values)
            if (m?.Calc != null && AggSet(m) == null && (calc == null || m.Calc.Solve > calc.Calc.Solve)) calc = m;
        if (calc != null)
        {
            if (++depth > 64) throw new MdxException("The calculated member " + calc.UName + " refers to itself");
            try { return Scalar(calc.Calc.Expr, With(ctx, new[] { calc.H.Default })); }
            finally { depth--; }
        }
        Measure ms = ctx.GetValueOrDefault(Cube.MeasuresHier)?.Measure ?? Cube.Measures.FirstOrDefault();
        return ms == null ? null : Aggregate(ms, Rows(ctx));
    }

    static object Aggregate(Measure ms, IEnumerable<Dictionary<string, string>> rows)
    {
        var vals = rows.Select(r => r.TryGetValue(ms.Id, out string v) ? v : null).ToList();
        switch (ms.Aggregate.ToLowerInvariant())
        {
            case "count": return vals.Count == 0 ? null : (double)vals.Count;
            case "distinctcount": return vals.Count == 0 ? null : (double)vals.Distinct().Count();
        }
        var d = vals.Where(v => !string.IsNullOrEmpty(v)).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToList();
        if (d.Count == 0) return null;
        return ms.Aggregate.ToLowerInvariant() switch { "min" => d.Min(), "max" => d.Max(), _ => d.Sum() };
    }

    // the plain members of a calculated member made as aggregate({members}), which then filters fact rows like a subcube
    public List<Tup> AggSet(Mem m)
    {
        if (m.Calc.AggDone) return m.Calc.Agg;
        m.Calc.AggDone = true;
        if (m.H != Cube.MeasuresHier && m.Calc.Expr is NCall { Name: "AGGREGATE" } c && c.Args.Count == 1)
        {
            var set = ToSet(Eval(c.Args[0], DefaultContext()));
            if (set.All(t => t.All(x => x.Calc == null && x.H.Dim != null))) m.Calc.Agg = set;
        }
        return m.Calc.Agg;
    }

    static bool Under(Dictionary<string, string> row, Mem m)
    {
        if (m.Type != 1 || m.L.Attr == null) return true;
        Dim d = m.H.Dim;
        return row.TryGetValue(d.Id, out string key) && d.Chains.TryGetValue(key, out var chain)
            && chain.TryGetValue(m.L.Attr.Id, out string k) && k == m.Key;
    }

    // the fact rows under the members of a context
    public IEnumerable<Dictionary<string, string>> Rows(Dictionary<Hier, Mem> ctx)
    {
        var conds = ctx.Values.Where(m => m != null && m.H.Dim != null && (m.Calc != null || m.Type == 1)).ToList();
        foreach (var row in Cube.Facts)
            if (conds.All(m => m.Calc == null ? Under(row, m) : AggSet(m).Any(t => t.All(x => Under(row, x)))))
                yield return row;
    }

    public string Format(object v, Dictionary<Hier, Mem> ctx)
    {
        if (v is not double d) return Convert.ToString(v, CultureInfo.InvariantCulture);
        Mem cm = ctx.Values.Where(m => m?.Calc?.Format != null).OrderByDescending(m => m.Calc.Solve).FirstOrDefault();
        string f = cm?.Calc.Format ?? ctx.GetValueOrDefault(Cube.MeasuresHier)?.Measure?.Format;
        // With the invariant culture, "C" formats with the generic currency sign ¤, not the
        // locale's own symbol that Analysis Services uses.
        f = f?.ToLowerInvariant() switch
        {
            null or "" => null, "standard" => "#,##0.00", "currency" => "C", "percent" => "0.00%", "fixed" => "0.00", "general number" => null,
            _ => f
        };
        return f == null ? d.ToString(CultureInfo.InvariantCulture) : d.ToString(f, CultureInfo.InvariantCulture);
    }
}
