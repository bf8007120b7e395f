// Stand-in for AMO's Server and Database (Microsoft.AnalysisServices, SQL Server Analysis Services
// management objects): a "server" is a folder of catalog files, one XML file per OLAP database,
// `<folder>/<DatabaseName>.xml`, in the format of ../CATALOG.md, shared with the XMLA stand-in.
//
// Which folder: Server.Connect(connectionString) takes the connection string's Data Source (or the
// whole string when it is a bare server name). When that is an existing folder, it is the catalog
// folder; otherwise (e.g. the XMLA stand-in's URL http://127.0.0.1:8081/olap/msmdpump.dll, or a
// server name) the folder is the environment variable XMLA_CATALOGS, the same folder the XMLA
// stand-in serves. Neither there: Connect throws, as a server that cannot be reached.
//
// Objects read and write the catalog XML in memory; Update() saves the database's file.
// A backup (.abf) is a copy of the catalog file; Restore copies it back under the database name.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Xml;

namespace Microsoft.AnalysisServices
{
    public enum UpdateOptions { Default, ExpandFull, AlterDependents }

    public class Server
    {
        string folder;
        readonly DatabaseCollection databases = new DatabaseCollection();

        public DatabaseCollection Databases { get { return databases; } }
        public bool Connected { get { return folder != null; } }

        public void Connect(string connectionString)
        {
            string source = connectionString;
            if (connectionString.Contains("="))
            {
                var b = new DbConnectionStringBuilder { ConnectionString = connectionString };
                object v;
                source = b.TryGetValue("Data Source", out v) || b.TryGetValue("DataSource", out v) ? Convert.ToString(v) : "";
            }
            string dir = Directory.Exists(source) ? source : Environment.GetEnvironmentVariable("XMLA_CATALOGS");
            if (string.IsNullOrEmpty(dir) || !Directory.Exists(dir))
                throw new InvalidOperationException("Cannot connect to OLAP server " + source + ": no catalog folder (XMLA_CATALOGS)");
            folder = dir;
            Refresh();
        }

        public void Disconnect()
        {
            folder = null;
            databases.Clear();
        }

        public void Reconnect()
        {
            Refresh();
        }

        /// <summary>Reads the catalog files of the folder again.</summary>
        public void Refresh()
        {
            databases.Clear();
            if (folder == null) return;
            foreach (string file in Directory.GetFiles(folder, "*.xml"))
            {
                var doc = new XmlDocument();
                doc.Load(file);
                if (doc.DocumentElement != null && doc.DocumentElement.Name == "Database")
                    databases.Add(new Database(this, doc, file));
            }
        }

        /// <summary>The server's own properties are not kept; databases save themselves.</summary>
        public void Update()
        {
        }

        public ConnectionState GetConnectionState(bool pingServer)
        {
            return Connected ? ConnectionState.Open : ConnectionState.Closed;
        }

        public void Restore(string file, string databaseName)
        {
            Restore(file, databaseName, false);
        }

        public void Restore(string file, string databaseName, bool allowOverwrite)
        {
            if (folder == null) throw new InvalidOperationException("Not connected");
            string target = Path.Combine(folder, databaseName + ".xml");
            if (File.Exists(target) && !allowOverwrite)
                throw new InvalidOperationException("Database " + databaseName + " already exists");
            var doc = new XmlDocument();
            doc.Load(file);
            doc.DocumentElement.SetAttribute("Name", databaseName);
            doc.Save(target);
            Refresh();
        }

        internal void Removed(Database db)
        {
            databases.Remove(db);
        }
    }

    public class DatabaseCollection : IEnumerable<Database>
    {
        readonly List<Database> items = new List<Database>();

        public int Count { get { return items.Count; } }
        public Database this[int index] { get { return items[index]; } }

        public Database FindByName(string name)
        {
            return items.Find(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public bool ContainsName(string name)
        {
            return FindByName(name) != null;
        }

        internal void Add(Database db) { items.Add(db); }
        internal void Remove(Database db) { items.Remove(db); }
        internal void Clear() { items.Clear(); }

        public IEnumerator<Database> GetEnumerator() { return items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    public class Database : ModelComponent
    {
        readonly Server server;
        readonly string file;

        internal Database(Server server, XmlDocument doc, string file) : base(doc.DocumentElement, null)
        {
            this.server = server;
            this.file = file;
        }

        internal override Database Owner { get { return this; } }

        public DimensionCollection Dimensions { get { return new DimensionCollection(this); } }
        public DataSourceCollection DataSources { get { return new DataSourceCollection(this); } }
        public DataSourceViewCollection DataSourceViews { get { return new DataSourceViewCollection(this); } }

        internal new void Save()
        {
            Element.OwnerDocument.Save(file);
        }

        public void Update()
        {
            Save();
        }

        public void Update(UpdateOptions options)
        {
            Save();
        }

        public void Drop()
        {
            File.Delete(file);
            server.Removed(this);
        }

        public void Backup(string file)
        {
            Backup(file, false);
        }

        public void Backup(string file, bool allowOverwrite)
        {
            File.Copy(this.file, file, allowOverwrite);
        }
    }
}
