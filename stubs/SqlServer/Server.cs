// SQL Server stand-in: the server statements that SMO sends (BISUP through stubs/Smo), run on PostgreSQL
// (see Program.cs for the rules):
//   sys.databases, sys.master_files, sys.sysprocesses, DB_ID(x), @@SPID, SERVERPROPERTY('Collation')
//     -> pg_database / pg_stat_activity / pg_backend_pid() / the database's collation;
//   KILL n -> pg_terminate_backend(n); CREATE / DROP DATABASE [x] -> the same on PostgreSQL;
//   BACKUP DATABASE [x] TO DISK = 'f' -> pg_dump -Fc; RESTORE FILELISTONLY FROM DISK = 'f' -> the dumped
//   database's name (pg_restore -l) as data and log file; RESTORE DATABASE [x] FROM DISK = 'f' [WITH REPLACE]
//   -> (drop,) create, pg_restore. MOVE and the other WITH options are taken but not needed.
// A file name given as a Windows path has its "\" turned into "/" and its drive letter dropped.
using System.Diagnostics;
using System.Text.RegularExpressions;
using Npgsql;

namespace SqlServerStandIn;

partial class Session
{
    const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
    const string Db = @"(?<db>\[(?:[^\]]|\]\])+\]|""[^""]+""|[\w$#@]+)";
    const string Disk = @"DISK\s*=\s*(?<file>\$\d+|N?'(?:[^']|'')*')";
    static readonly Regex CreateDrop = new(@"^\s*(?<verb>CREATE|DROP)\s+DATABASE\s+" + Db + @"\s*;?\s*$", Options);
    static readonly Regex Kill = new(@"^\s*KILL\s+(?<spid>\d+)\s*;?\s*$", Options);
    static readonly Regex BackupDatabase = new(@"^\s*BACKUP\s+DATABASE\s+" + Db + @"\s+TO\s+" + Disk, Options);
    static readonly Regex FileListOnly = new(@"^\s*RESTORE\s+FILELISTONLY\s+FROM\s+" + Disk, Options);
    static readonly Regex RestoreDatabase = new(@"^\s*RESTORE\s+DATABASE\s+" + Db + @"\s+FROM\s+" + Disk + @"(?<with>.*)$", Options);
    static readonly Regex DumpedName = new(@"^;\s*dbname:\s*(?<name>.*?)\s*$", RegexOptions.Multiline);

    // SQL Server's catalog views and functions as PostgreSQL expressions.
    static readonly (Regex, string)[] SysNames =
    [
        (new(@"\bsys\.databases\b", Options),
            "(SELECT datname AS name, oid::int AS database_id FROM pg_database WHERE NOT datistemplate) AS databases"),
        (new(@"\bsys\.master_files\b", Options),
            "(SELECT oid::int AS database_id, 1 AS file_id, datname AS name, current_setting('data_directory') || '/base/' || oid AS physical_name, "
            + "(pg_database_size(oid) / 8192)::int AS size FROM pg_database WHERE NOT datistemplate) AS master_files"),
        (new(@"\bsys\.sysprocesses\b", Options),
            "(SELECT a.pid AS spid, d.oid::int AS dbid FROM pg_stat_activity a JOIN pg_database d ON d.datname = a.datname) AS sysprocesses"),
        (new(@"\bDB_ID\s*\(\s*N?(?<arg>\$\d+|'(?:[^']|'')*')\s*\)", Options), "(SELECT oid::int FROM pg_database WHERE datname = lower(${arg}::text))"),
        (new(@"@@SPID\b", Options), "pg_backend_pid()"),
        (new(@"\bSERVERPROPERTY\s*\(\s*N?'Collation'\s*\)", Options),
            "(SELECT datcollate::text FROM pg_database WHERE datname = current_database())"),
    ];

    static string PgNames(string sql)
    {
        foreach (var (re, pg) in SysNames) sql = re.Replace(sql, pg);
        return sql;
    }

    // A server statement (above) run here; false for any other text.
    bool ServerStatement(TokenWriter w, string sql, List<object> values, bool inProc)
    {
        Match m;
        if ((m = Kill.Match(sql)).Success)
            NonQuery($"SELECT pg_terminate_backend({int.Parse(m.Groups["spid"].Value)})");
        else if ((m = CreateDrop.Match(sql)).Success)
        {
            NonQuery($"{m.Groups["verb"].Value.ToUpperInvariant()} DATABASE \"{DbName(m)}\"");
        }
        else if ((m = BackupDatabase.Match(sql)).Success)
        {
            Tool("pg_dump", "-Fc", "-f", FileName(m, values), DbName(m));
            w.Message(false, 3211, 0, "100 percent processed.");
            w.Message(false, 3014, 0, $"BACKUP DATABASE successfully processed {DbName(m)}.");
        }
        else if ((m = FileListOnly.Match(sql)).Success)
        {
            string name = DumpedName.Match(Tool("pg_restore", "-l", FileName(m, values))).Groups["name"].Value;
            var cols = new List<Column> { new() { Name = "LogicalName", Type = TokenWriter.NTEXT }, new() { Name = "Type", Type = TokenWriter.NTEXT } };
            w.ColMetadata(cols);
            w.Row(cols, [name, "D"]);
            w.Row(cols, [name + "_log", "L"]);
            w.Done(inProc ? TokenWriter.DONEINPROC : TokenWriter.DONE, TokenWriter.DONE_MORE | TokenWriter.DONE_COUNT, 0xC1, 2);
        }
        else if ((m = RestoreDatabase.Match(sql)).Success)
        {
            string db = DbName(m), file = FileName(m, values);
            bool exists = new NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = $1", pg) { Parameters = { new() { Value = db } } }.ExecuteScalar() != null;
            if (exists && !Regex.IsMatch(m.Groups["with"].Value, @"\bREPLACE\b", RegexOptions.IgnoreCase))
                throw new Exception($"The database \"{db}\" exists: RESTORE DATABASE needs WITH REPLACE.");
            if (exists) NonQuery($"DROP DATABASE \"{db}\"");
            NonQuery($"CREATE DATABASE \"{db}\"");
            Tool("pg_restore", "--no-owner", "--exit-on-error", "-d", db, file);
            w.Message(false, 3211, 0, "100 percent processed.");
            w.Message(false, 3014, 0, $"RESTORE DATABASE successfully processed {db}.");
        }
        else return false;
        return true;
    }

    void NonQuery(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, pg);
        cmd.ExecuteNonQuery();
    }

    static string DbName(Match m) => m.Groups["db"].Value.Trim('[', ']', '"').Replace("]]", "]").ToLowerInvariant();

    static string FileName(Match m, List<object> values)
    {
        string f = m.Groups["file"].Value;
        f = f.StartsWith('$') ? Convert.ToString(values[int.Parse(f[1..]) - 1]) : f.TrimStart('N', 'n')[1..^1].Replace("''", "'");
        return Regex.Replace(f.Replace('\\', '/'), "^[A-Za-z]:", "");
    }

    // Runs a PostgreSQL client program with the stand-in's PostgreSQL login; its output, or an error with its messages.
    string Tool(string program, params string[] args)
    {
        var b = new NpgsqlConnectionStringBuilder(pgConnectionString);
        var psi = new ProcessStartInfo(program) { RedirectStandardOutput = true, RedirectStandardError = true };
        foreach (var a in args) psi.ArgumentList.Add(a);
        psi.Environment["PGHOST"] = b.Host;
        psi.Environment["PGPORT"] = b.Port.ToString();
        psi.Environment["PGUSER"] = b.Username;
        psi.Environment["PGPASSWORD"] = b.Password;
        using var p = Process.Start(psi);
        var output = p.StandardOutput.ReadToEndAsync();
        string errors = p.StandardError.ReadToEnd();
        p.WaitForExit();
        if (p.ExitCode != 0) throw new Exception($"{program}: {errors.Trim()}");
        return output.Result;
    }
}
