// SQL Server stand-in: a small TDS server (written from the published MS-TDS specification) that stands in
// for Microsoft SQL Server towards System.Data.SqlClient (Mono 6.8) and hands every request on to PostgreSQL 15
// through Npgsql.
//
//   Listens on 127.0.0.1:<port>; port = first argument, else env SQLSERVER_PORT, else 1433.
//   PostgreSQL login: env PGHOST [127.0.0.1], PGPORT [5432], PGUSER [postgres], PGPASSWORD [postgres].
//   The SQL login (User ID/Password) that the client sends is ignored: every connection uses the PostgreSQL login above.
//   Initial Catalog names the PostgreSQL database, lower-cased.
//   No encryption (PRELOGIN answers ENCRYPT_NOT_SUP), no MARS; the client's TDS 7.4 login is answered as TDS 7.4.
//
//   Stored procedure (RPC by name, or a batch "EXEC[UTE] name args" / "name @a=..") -> SELECT * FROM name(a => ..):
//   brackets and "dbo." dropped, names lower-cased. A set-returning function gives a result set, a function
//   returning one value a one-row result, a void function none. sp_executesql runs its text with @names as $n.
//   Other batch text goes to PostgreSQL as it is. Parameter values are sent as untyped text, so PostgreSQL
//   takes the types of the function's arguments / the statement's context. A PostgreSQL error becomes an ERROR token.
//   Result columns: integer/bigint/smallint -> int/bigint/smallint, boolean -> bit, uuid -> uniqueidentifier,
//   timestamp/date -> datetime, double/real -> float/real, numeric -> decimal(38,s), bytea -> image,
//   any other (text, varchar, xml, ...) -> ntext (so ExecuteXmlReader reads a one-column text result).
using System.Net;
using System.Net.Sockets;
using Npgsql;

namespace SqlServerStandIn;

static class Program
{
    static void Main(string[] args)
    {
        int port = int.Parse(args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("SQLSERVER_PORT") ?? "1433");
        var pg = new NpgsqlConnectionStringBuilder
        {
            Host = Env("PGHOST", "127.0.0.1"),
            Port = int.Parse(Env("PGPORT", "5432")),
            Username = Env("PGUSER", "postgres"),
            Password = Env("PGPASSWORD", "postgres"),
        };
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, PostgreSQL {pg.Username}@{pg.Host}:{pg.Port}");
        int spid = 51;
        while (true)
        {
            var client = listener.AcceptTcpClient();
            var session = new Session(client, pg.ConnectionString, spid++);
            new Thread(session.Run) { IsBackground = true }.Start();
        }
    }

    static string Env(string name, string dflt) => Environment.GetEnvironmentVariable(name) is { Length: > 0 } v ? v : dflt;
}
