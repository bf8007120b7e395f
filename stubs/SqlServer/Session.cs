// SQL Server stand-in: one client connection — PRELOGIN, LOGIN7, SQL batches, RPC calls and attention — run on
// PostgreSQL through Npgsql (see Program.cs for the rules; the server statements of SMO in Server.cs).
using System.Buffers.Binary;
using System.Globalization;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn;

partial class Session(TcpClient client, string pgConnectionString, int spid)
{
    readonly TdsStream tds = new(client.GetStream(), spid);
    NpgsqlConnection pg;

    class Result
    {
        public List<Column> Columns = new();
        public List<object[]> Rows = new();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, data) = tds.ReadMessage();
                if (data == null) break;
                switch (type)
                {
                    case 18: PreLogin(); break;
                    case 16: if (!Login(data)) return; break;
                    case 1: Batch(data); break;
                    case 3: Rpc(data); break;
                    // Attention is only acknowledged. Each request is answered in full before the
                    // next message is read, so nothing is left to cancel, whereas SQL Server stops
                    // the running request first.
                    case 6: Reply(w => w.Done(TokenWriter.DONE, TokenWriter.DONE_ATTN, 0, 0)); break;
                    // SQL Server answers a BEGIN transaction manager request with an ENVCHANGE
                    // that carries the transaction descriptor. Here an empty DONE comes back and
                    // no transaction is opened on PostgreSQL.
                    case 14: Reply(w => w.Done(TokenWriter.DONE, 0, 0, 0)); break; // transaction manager: not kept
                    default: Console.WriteLine($"spid {spid}: packet type {type} not supported"); return;
                }
                if (pg is { State: not System.Data.ConnectionState.Open }) break; // ended on PostgreSQL (KILL)
            }
        }
        catch (Exception ex)
        {
            Console.WriteLine($"spid {spid}: {ex}");
        }
        finally
        {
            pg?.Dispose();
            client.Dispose();
        }
    }

    void Reply(Action<TokenWriter> write)
    {
        var w = new TokenWriter();
        write(w);
        tds.WriteMessage(w.ToArray());
    }

    // PRELOGIN answer: VERSION, ENCRYPTION = not supported, INSTOPT = 0 (instance matches), THREADID, MARS = off.
    void PreLogin()
    {
        byte[][] options = [[16, 0, 0, 0, 0, 0], [2], [0], [], [0]];
        var m = new MemoryStream();
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            m.WriteByte((byte)i);
            m.WriteByte((byte)(offset >> 8)); m.WriteByte((byte)offset);
            m.WriteByte(0); m.WriteByte((byte)options[i].Length);
            offset += options[i].Length;
        }
        m.WriteByte(0xFF);
        foreach (var o in options) m.Write(o);
        tds.WriteMessage(m.ToArray());
    }

    // LOGIN7: take the TDS version, packet size and database; open the PostgreSQL database.
    bool Login(byte[] data)
    {
        uint version = BitConverter.ToUInt32(data, 4);
        if (version is not (0x72090002 or 0x730A0003 or 0x730B0003 or 0x74000004)) version = 0x74000004;
        int packetSize = BitConverter.ToInt32(data, 8);
        if (packetSize is >= 512 and <= 32767) tds.PacketSize = packetSize;
        string database = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2);
        var w = new TokenWriter();
        try
        {
            // An empty Initial Catalog opens the postgres database, yet the ENVCHANGE below still
            // reports the empty name; SQL Server names the login's default database there.
            var b = new NpgsqlConnectionStringBuilder(pgConnectionString) { Database = database == "" ? "postgres" : database.ToLowerInvariant() };
            pg = new NpgsqlConnection(b.ConnectionString);
            pg.Open();
        }
        catch (Exception ex)
        {
            Console.WriteLine($"spid {spid}: login to '{database}' failed: {ex.Message}");
            w.Message(true, 18456, 14, $"Cannot open database \"{database}\" requested by the login. The login failed. ({Message(ex)})");
            w.Done(TokenWriter.DONE, TokenWriter.DONE_ERROR, 0, 0);
            tds.WriteMessage(w.ToArray());
            return false;
        }
        w.EnvChange(1, database, "master");
        w.EnvChange(7, TokenWriter.Collation, []);
        w.EnvChange(4, tds.PacketSize.ToString(), "4096");
        w.LoginAck(version);
        w.Done(TokenWriter.DONE, 0, 0, 0);
        tds.WriteMessage(w.ToArray());
        return true;
    }

    void Batch(byte[] data)
    {
        var r = new RequestReader(data);
        r.SkipAllHeaders();
        string text = r.Rest();
        var w = new TokenWriter();
        try
        {
            string call = ExecToSelect(text);
            int affected = Execute(w, call ?? text, [], call != null);
            if (call != null)
            {
                w.ReturnStatus(0);
                w.Done(TokenWriter.DONEPROC, TokenWriter.DONE_MORE, 0, 0);
            }
            w.Done(TokenWriter.DONE, affected >= 0 && call == null ? TokenWriter.DONE_COUNT : (ushort)0, 0, Math.Max(affected, 0));
        }
        catch (Exception ex)
        {
            // Every failure goes out as message 50000 at severity 16 with only PostgreSQL's text,
            // where SQL Server would send the error's own number, state and severity.
            w.Message(true, 50000, 16, Message(ex));
            w.Done(TokenWriter.DONE, TokenWriter.DONE_ERROR, 0, 0);
        }
        tds.WriteMessage(w.ToArray());
    }

    // RPC: one or more calls, each a procedure name (or sp_executesql's id 10) with parameters.
    void Rpc(byte[] data)
    {
        var r = new RequestReader(data);
        r.SkipAllHeaders();
        var w = new TokenWriter();
        while (!r.AtEnd)
        {
            int len = r.UShort();
            // Of the procedure ids that TDS allows in place of a name, only sp_executesql's 10 is
            // known. Any other id becomes the name "?" and is then called as a function of that
            // name, while SQL Server runs sp_prepare, sp_execute and the others.
            string name = len == 0xFFFF ? (r.UShort() == 10 ? "sp_executesql" : "?") : r.Chars(len);
            r.UShort(); // option flags
            var names = new List<string>();
            var values = new List<object>();
            bool error = false;
            try
            {
                while (!r.AtEnd && r.Byte() is var n && n != 0xFF && n != 0x80 && n != 0xFE)
                {
                    names.Add(r.Chars(n).TrimStart('@').ToLowerInvariant());
                    // The status byte is skipped, so parameters marked as output get no
                    // RETURNVALUE token back, unlike SQL Server.
                    r.Byte(); // status
                    values.Add(r.Value());
                }
                if (name == "sp_executesql") ExecuteSql(w, names, values);
                else Execute(w, ProcSelect(name, names), values, true);
            }
            catch (Exception ex)
            {
                w.Message(true, 50000, 16, Message(ex));
                error = true;
                r.Pos = data.Length;
            }
            // The return status is 0 on success whatever the function returned, and -6 after an
            // error, instead of the procedure's own RETURN value.
            w.ReturnStatus(error ? -6 : 0);
            w.Done(TokenWriter.DONEPROC, (ushort)((error ? TokenWriter.DONE_ERROR : 0) | (r.AtEnd ? 0 : TokenWriter.DONE_MORE)), 0, 0);
        }
        tds.WriteMessage(w.ToArray());
    }

    static readonly Regex ParamName = new(@"\G@+[\w#$]+");

    // sp_executesql @stmt, @params, @p1.. : the text's @names become $1.. in the order of the values.
    void ExecuteSql(TokenWriter w, List<string> names, List<object> values)
    {
        string sql = (string)values[0];
        var index = new Dictionary<string, int>();
        for (int i = 2; i < names.Count; i++) index[names[i]] = i - 1;
        var sb = new StringBuilder();
        for (int i = 0; i < sql.Length; i++)
        {
            char c = sql[i];
            if (c is '\'' or '"')
            {
                int end = sql.IndexOf(c, i + 1);
                if (end < 0) end = sql.Length - 1;
                sb.Append(sql, i, end - i + 1);
                i = end;
            }
            else if (c == '@' && ParamName.Match(sql, i) is { Success: true } m)
            {
                sb.Append(index.TryGetValue(m.Value[1..].ToLowerInvariant(), out int n) && !m.Value.StartsWith("@@") ? "$" + n : m.Value);
                i += m.Length - 1;
            }
            else sb.Append(c);
        }
        string text = sb.ToString();
        string call = ExecToSelect(text);
        int affected = Execute(w, call ?? text, values.Skip(2).ToList(), true);
        if (affected >= 0) w.Done(TokenWriter.DONEINPROC, TokenWriter.DONE_MORE | TokenWriter.DONE_COUNT, 0, affected);
    }

    // Runs SQL on PostgreSQL and writes its result sets; returns the rows changed (-1 if none).
    int Execute(TokenWriter w, string sql, List<object> values, bool inProc)
    {
        if (ServerStatement(w, sql, values, inProc)) return -1;
        using var cmd = new NpgsqlCommand(PgNames(sql), pg);
        foreach (var v in values)
            cmd.Parameters.Add(new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Unknown, Value = v == null ? DBNull.Value : Text(v) });
        var results = new List<Result>();
        int affected;
        using (var r = cmd.ExecuteReader())
        {
            do
            {
                if (r.FieldCount == 0 || r.FieldCount == 1 && r.GetDataTypeName(0) == "void") continue;
                var res = new Result();
                for (int i = 0; i < r.FieldCount; i++)
                {
                    var t = r.GetFieldType(i);
                    var c = new Column { Name = r.GetName(i) == "?column?" ? "" : r.GetName(i), Type = TokenWriter.NTEXT };
                    if (t == typeof(int)) { c.Type = TokenWriter.INTN; c.Size = 4; }
                    else if (t == typeof(long)) { c.Type = TokenWriter.INTN; c.Size = 8; }
                    else if (t == typeof(short)) { c.Type = TokenWriter.INTN; c.Size = 2; }
                    else if (t == typeof(bool)) c.Type = TokenWriter.BITN;
                    else if (t == typeof(double)) { c.Type = TokenWriter.FLTN; c.Size = 8; }
                    else if (t == typeof(float)) { c.Type = TokenWriter.FLTN; c.Size = 4; }
                    else if (t == typeof(decimal)) c.Type = TokenWriter.DECIMALN;
                    else if (t == typeof(Guid)) c.Type = TokenWriter.GUIDN;
                    else if (t == typeof(DateTime)) c.Type = TokenWriter.DATETIMN;
                    else if (t == typeof(byte[])) c.Type = TokenWriter.IMAGE;
                    res.Columns.Add(c);
                }
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    for (int i = 0; i < row.Length; i++)
                    {
                        object v = r.IsDBNull(i) ? null : r.GetValue(i);
                        if (v is DateTime { Kind: DateTimeKind.Utc } d) v = d.ToLocalTime();
                        else if (v is decimal m) res.Columns[i].Scale = Math.Max(res.Columns[i].Scale, (byte)((decimal.GetBits(m)[3] >> 16) & 0xFF));
                        else if (v != null && res.Columns[i].Type == TokenWriter.NTEXT && v is not string) v = Convert.ToString(v, CultureInfo.InvariantCulture);
                        row[i] = v;
                    }
                    res.Rows.Add(row);
                }
                results.Add(res);
            } while (r.NextResult());
            affected = r.RecordsAffected;
        }
        foreach (var res in results)
        {
            w.ColMetadata(res.Columns);
            foreach (var row in res.Rows) w.Row(res.Columns, row);
            w.Done(inProc ? TokenWriter.DONEINPROC : TokenWriter.DONE, TokenWriter.DONE_MORE | TokenWriter.DONE_COUNT, 0xC1, res.Rows.Count);
        }
        return affected;
    }

    // "name" of an RPC call -> SELECT * FROM name(a => $1, ..).
    static string ProcSelect(string name, List<string> names)
    {
        var args = names.Select((n, i) => n == "" ? $"${i + 1}" : $"\"{n}\" => ${i + 1}");
        return $"SELECT * FROM {ProcName(name)}({string.Join(", ", args)})";
    }

    static string ProcName(string name)
    {
        name = name.Replace("[", "").Replace("]", "").Trim().ToLowerInvariant();
        if (name.StartsWith("dbo.")) name = name[4..];
        return string.Join(".", name.Split('.').Select(p => $"\"{p}\""));
    }

    static readonly Regex Exec = new(@"^\s*(?:exec(?:ute)?\s+(?<name>[\w.\[\]#$]+)(?<args>.*?)|(?<name>[\w.\[\]#$]+)(?<args>\s+@.*?)?)\s*;?\s*$",
        RegexOptions.IgnoreCase | RegexOptions.Singleline);
    static readonly HashSet<string> Keywords = new(StringComparer.OrdinalIgnoreCase) { "begin", "commit", "rollback", "end", "checkpoint", "vacuum", "analyze", "reset", "discard", "listen", "unlisten", "abort", "start", "savepoint", "table" };

    // Batch text "EXEC[UTE] name args" or "name @a=..": the SELECT that calls the function; null for other text.
    static string ExecToSelect(string text)
    {
        var m = Exec.Match(text);
        if (!m.Success || Keywords.Contains(m.Groups["name"].Value)) return null;
        var args = new List<string>();
        string rest = m.Groups["args"].Value.Trim();
        var sb = new StringBuilder();
        bool quoted = false;
        int depth = 0;
        foreach (char c in rest + ",")
        {
            if (c == '\'') quoted = !quoted;
            else if (!quoted && c == '(') depth++;
            else if (!quoted && c == ')') depth--;
            if (c == ',' && !quoted && depth == 0)
            {
                // OUTPUT markers are dropped, so the argument is passed as input only and, unlike
                // SQL Server, no value is sent back for it.
                string a = Regex.Replace(sb.ToString().Trim(), @"\s+out(put)?$", "", RegexOptions.IgnoreCase);
                sb.Clear();
                if (a == "") continue;
                var named = Regex.Match(a, @"^@(\w+)\s*=\s*(.*)$", RegexOptions.Singleline);
                string value = named.Success ? named.Groups[2].Value : a;
                if (value.StartsWith("N'", StringComparison.OrdinalIgnoreCase)) value = value[1..];
                args.Add(named.Success ? $"\"{named.Groups[1].Value.ToLowerInvariant()}\" => {value}" : value);
            }
            else sb.Append(c);
        }
        return $"SELECT * FROM {ProcName(m.Groups["name"].Value)}({string.Join(", ", args)})";
    }

    // A parameter value as PostgreSQL input text (sent untyped: PostgreSQL takes the type it needs).
    static string Text(object v) => v switch
    {
        bool b => b ? "true" : "false",
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture),
        DateTimeOffset d => d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFFzzz", CultureInfo.InvariantCulture),
        byte[] b => "\\x" + Convert.ToHexString(b),
        _ => Convert.ToString(v, CultureInfo.InvariantCulture),
    };

    static string Message(Exception ex) => ex is PostgresException pe ? pe.MessageText : ex.Message;
}
