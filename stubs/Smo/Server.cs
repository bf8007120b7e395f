// Stand-in for SMO's Server, Database, DatabaseCollection, Settings and SmoApplication
// (Microsoft.SqlServer.Management.Smo): this machine's SQL Server reached through
// System.Data.SqlClient with plain T-SQL statements.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Net.Sockets;
using Microsoft.SqlServer.Management.Common;

namespace Microsoft.SqlServer.Management.Smo
{
    public class Server
    {
        private DatabaseCollection _databases;

        public Server(ServerConnection serverConnection)
        {
            ConnectionContext = serverConnection;
        }

        public ServerConnection ConnectionContext { get; private set; }

        /// <summary>From the version the server reports at login, e.g. "15.00.2000" gives 15.</summary>
        public int VersionMajor
        {
            get { return int.Parse(ConnectionContext.SqlConnectionObject.ServerVersion.Split('.')[0]); }
        }

        public string Collation
        {
            get { return Convert.ToString(ExecuteScalar("SELECT SERVERPROPERTY('Collation')")); }
        }

        public DatabaseCollection Databases
        {
            get
            {
                if (_databases == null) _databases = new DatabaseCollection(this);
                return _databases;
            }
        }

        public Settings Settings
        {
            get { return new Settings(this); }
        }

        public void Refresh()
        {
            // Properties such as Collation and VersionMajor are read from the connection on every
            // access, so the only cached state this Refresh can drop is the database list; SMO
            // caches properties it has read and reloads them on Refresh.
            _databases = null;
        }

        /// <summary>Ends every other session that uses the database.</summary>
        public void KillAllProcesses(string databaseName)
        {
            var spids = new List<int>();
            using (var rd = ExecuteReader("SELECT spid FROM sys.sysprocesses WHERE dbid = DB_ID(@name) AND spid <> @@SPID",
                                          new SqlParameter("@name", databaseName)))
            {
                while (rd.Read()) spids.Add(Convert.ToInt32(rd[0]));
            }
            foreach (int spid in spids)
                ExecuteNonQuery("KILL " + spid.ToString(System.Globalization.CultureInfo.InvariantCulture));
        }

        internal static string QuoteName(string name)
        {
            return "[" + name.Replace("]", "]]") + "]";
        }

        internal SqlCommand Command(string sql, params SqlParameter[] parameters)
        {
            var cm = new SqlCommand(sql, ConnectionContext.SqlConnectionObject);
            cm.CommandTimeout = 0;
            cm.Parameters.AddRange(parameters);
            return cm;
        }

        internal object ExecuteScalar(string sql, params SqlParameter[] parameters)
        {
            using (var cm = Command(sql, parameters)) return cm.ExecuteScalar();
        }

        internal void ExecuteNonQuery(string sql, params SqlParameter[] parameters)
        {
            using (var cm = Command(sql, parameters)) cm.ExecuteNonQuery();
        }

        internal SqlDataReader ExecuteReader(string sql, params SqlParameter[] parameters)
        {
            using (var cm = Command(sql, parameters)) return cm.ExecuteReader();
        }

        internal DataTable ExecuteTable(string sql, params SqlParameter[] parameters)
        {
            var dt = new DataTable();
            using (var rd = ExecuteReader(sql, parameters)) dt.Load(rd);
            return dt;
        }
    }

    public class Settings
    {
        private readonly Server _server;
        internal Settings(Server server) { _server = server; }

        public string BackupDirectory
        {
            get { return Convert.ToString(_server.ExecuteScalar("SELECT SERVERPROPERTY('InstanceDefaultBackupPath')")); }
        }
    }

    /// <summary>The server's databases, read once from sys.databases until Refresh.</summary>
    public class DatabaseCollection : IEnumerable
    {
        private readonly Server _server;
        private List<Database> _list;

        internal DatabaseCollection(Server server) { _server = server; }

        private List<Database> List
        {
            get
            {
                if (_list == null)
                {
                    var list = new List<Database>();
                    using (var rd = _server.ExecuteReader("SELECT name FROM sys.databases"))
                    {
                        while (rd.Read()) list.Add(new Database(_server, rd.GetString(0)));
                    }
                    _list = list;
                }
                return _list;
            }
        }

        /// <summary>The database of that name (case-insensitive), or null.</summary>
        public Database this[string name]
        {
            get { return List.Find(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }

        public int Count { get { return List.Count; } }

        public void Refresh() { _list = null; }

        public IEnumerator GetEnumerator() { return List.GetEnumerator(); }
    }

    public class Database
    {
        private static readonly string[] SystemNames = { "master", "model", "msdb", "tempdb" };
        private readonly Server _server;

        public Database(Server server, string name)
        {
            _server = server;
            Name = name;
        }

        public string Name { get; private set; }

        public bool IsSystemObject
        {
            get { return Array.Exists(SystemNames, n => string.Equals(n, Name, StringComparison.OrdinalIgnoreCase)); }
        }

        /// <summary>Size in MB, from the 8 KB pages of its files.</summary>
        public double Size
        {
            get
            {
                object pages = _server.ExecuteScalar("SELECT SUM(size) FROM sys.master_files WHERE database_id = DB_ID(@name)",
                                                     new SqlParameter("@name", Name));
                return pages == null || pages is DBNull ? 0 : Convert.ToDouble(pages) * 8 / 1024;
            }
        }

        /// <summary>The folder of the database's primary data file.</summary>
        public string PrimaryFilePath
        {
            get
            {
                string file = Convert.ToString(_server.ExecuteScalar(
                    "SELECT physical_name FROM sys.master_files WHERE database_id = DB_ID(@name) AND file_id = 1",
                    new SqlParameter("@name", Name)));
                int i = file.LastIndexOfAny(new[] { '\\', '/' });
                return i < 0 ? file : file.Substring(0, i);
            }
        }

        public void Create()
        {
            _server.ExecuteNonQuery("CREATE DATABASE " + Server.QuoteName(Name));
            _server.Databases.Refresh();
        }

        public void Drop()
        {
            _server.ExecuteNonQuery("DROP DATABASE " + Server.QuoteName(Name));
            _server.Databases.Refresh();
        }
    }

    public static class SmoApplication
    {
        /// <summary>
        /// The SQL Servers that answer: this machine's default instance when its TDS port
        /// (1433) accepts a connection.
        /// </summary>
        public static DataTable EnumAvailableSqlServers()
        {
            var dt = new DataTable();
            dt.Columns.Add("Name", typeof(string));
            dt.Columns.Add("Server", typeof(string));
            dt.Columns.Add("Instance", typeof(string));
            dt.Columns.Add("IsClustered", typeof(bool));
            dt.Columns.Add("Version", typeof(string));
            dt.Columns.Add("IsLocal", typeof(bool));
            try
            {
                // This stub only probes this machine's default port 1433, waits up to two seconds,
                // and gives at most one row with empty Instance and Version; SMO's method looks
                // for instances across the network, named instances included.
                using (var tcp = new TcpClient())
                {
                    if (tcp.ConnectAsync("127.0.0.1", 1433).Wait(2000) && tcp.Connected)
                        dt.Rows.Add(Environment.MachineName, Environment.MachineName, "", false, "", true);
                }
            }
            catch (Exception)
            {
                // nothing listens: no server
            }
            return dt;
        }
    }
}
