// SQL Server stand-in: a small TDS server (written from the published MS-TDS specification) that stands in
// for Microsoft SQL Server towards System.Data.SqlClient (Mono 6.8) and hands every request on to PostgreSQL 15
// through Npgsql.
//
//   Listens on 127.0.0.1:<port>; port = first argument, else env SQLSERVER_PORT, else 1433. Also on this machine's other
//   addresses (Mono resolves the machine name to them, and an installer names the server by the machine name), taking
//   connections from this machine's own addresses only.
//   PostgreSQL login: env PGHOST [127.0.0.1], PGPORT [5432], PGUSER [postgres], PGPASSWORD [postgres].
//   The SQL login (User ID/Password) that the client sends is ignored: every connection uses the PostgreSQL login above.
//   Initial Catalog names the PostgreSQL database, lower-cased. Each client connection has its own PostgreSQL
//   connection (no pool), closed with it; a client connection whose PostgreSQL connection was ended (KILL) is closed.
//   No encryption (PRELOGIN answers ENCRYPT_NOT_SUP), no MARS; the client's TDS 7.4 login is answered as TDS 7.4.
//
//   Stored procedure (RPC by name, or a batch "EXEC[UTE] name args" / "name @a=..") -> SELECT * FROM name(a => ..):
//   brackets and "dbo." dropped, names lower-cased. A set-returning function gives a result set, a function
//   returning one value a one-row result, a void function none. sp_executesql runs its text with @names as $n.
//   Other batch text goes to PostgreSQL as it is. Parameter values are sent as untyped text, so PostgreSQL
//   takes the types of the function's arguments / the statement's context. A PostgreSQL error becomes an ERROR token.
//   Server statements (Server.cs): SELECTs on sys.databases, sys.master_files, sys.sysprocesses with DB_ID(), @@SPID and
//   SERVERPROPERTY('Collation') read pg_database / pg_stat_activity; KILL n ends PostgreSQL backend n; CREATE/DROP DATABASE;
//   BACKUP DATABASE .. TO DISK = file writes a pg_dump -Fc file, RESTORE FILELISTONLY reads the dumped database's name
//   (pg_restore -l) as its data and log file, RESTORE DATABASE .. FROM DISK = file [WITH REPLACE] (drops,) creates the
//   database and runs pg_restore into it, with "100 percent processed." (3211) and 3014 messages. The client programs are
//   Debian's pg_dump / pg_restore, run with the PostgreSQL login above; Windows paths get "/" and lose their drive letter.
//   Result columns: integer/bigint/smallint -> int/bigint/smallint, boolean -> bit, uuid -> uniqueidentifier,
//   timestamp/date -> datetime, double/real -> float/real, numeric -> decimal(38,s), bytea -> image,
//   any other (text, varchar, xml, ...) -> ntext (so ExecuteXmlReader reads a one-column text result).
using System.Net;
using System.Net.NetworkInformation;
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
            Pooling = false,
        };
        var local = NetworkInterface.GetAllNetworkInterfaces().SelectMany(i => i.GetIPProperties().UnicastAddresses)
            .Select(a => a.Address).Where(a => a.AddressFamily == AddressFamily.InterNetwork).ToHashSet();
        var listener = new TcpListener(IPAddress.Any, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, PostgreSQL {pg.Username}@{pg.Host}:{pg.Port}");
        int spid = 51;
        while (true)
        {
            var client = listener.AcceptTcpClient();
            if (!local.Contains(((IPEndPoint)client.Client.RemoteEndPoint).Address))
            {
                client.Dispose();
                continue;
            }
            var session = new Session(client, pg.ConnectionString, spid++);
            new Thread(session.Run) { IsBackground = true }.Start();
        }
    }

    static string Env(string name, string dflt) => Environment.GetEnvironmentVariable(name) is { Length: > 0 } v ? v : dflt;
}
