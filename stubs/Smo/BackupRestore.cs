// Stand-in for SMO's Backup and Restore (Microsoft.SqlServer.Management.Smo): BACKUP DATABASE,
// RESTORE FILELISTONLY and RESTORE DATABASE statements sent through System.Data.SqlClient, with
// the server's "percent processed" messages (3211) raised as PercentComplete and its last
// message as Complete.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Text;
using Microsoft.SqlServer.Management.Common;

namespace Microsoft.SqlServer.Management.Smo
{
    public enum DeviceType
    {
        File = 2
    }

    public enum BackupActionType
    {
        Database = 0
    }

    public enum BackupTruncateLogType
    {
        TruncateOnly = 0
    }

    public class BackupDeviceItem
    {
        public BackupDeviceItem(string name, DeviceType deviceType)
        {
            Name = name;
            DeviceType = deviceType;
        }
        public string Name { get; private set; }
        public DeviceType DeviceType { get; private set; }
    }

    public class BackupDeviceList : List<BackupDeviceItem>
    {
        public void AddDevice(string name, DeviceType deviceType)
        {
            Add(new BackupDeviceItem(name, deviceType));
        }
    }

    public class RelocateFile
    {
        public RelocateFile(string logicalFileName, string physicalFileName)
        {
            LogicalFileName = logicalFileName;
            PhysicalFileName = physicalFileName;
        }
        public string LogicalFileName { get; private set; }
        public string PhysicalFileName { get; private set; }
    }

    public class PercentCompleteEventArgs : EventArgs
    {
        internal PercentCompleteEventArgs(int percent) { Percent = percent; }
        public int Percent { get; private set; }
    }

    public delegate void PercentCompleteEventHandler(object sender, PercentCompleteEventArgs e);

    public abstract class BackupRestoreBase
    {
        protected BackupRestoreBase()
        {
            Devices = new BackupDeviceList();
        }

        public BackupDeviceList Devices { get; private set; }
        public string Database { get; set; }
        public int PercentCompleteNotification { get; set; }

        public event PercentCompleteEventHandler PercentComplete;
        public event ServerMessageEventHandler Complete;

        /// <summary>"DISK = @disk0, DISK = @disk1 ..." with the device names as parameters.</summary>
        internal string DeviceClause(List<SqlParameter> parameters)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < Devices.Count; i++)
            {
                string p = "@disk" + i.ToString(CultureInfo.InvariantCulture);
                if (i > 0) sb.Append(", ");
                sb.Append("DISK = ").Append(p);
                parameters.Add(new SqlParameter(p, Devices[i].Name));
            }
            return sb.ToString();
        }

        /// <summary>Runs the statement, passing the server's messages on as events.</summary>
        internal void Run(Server server, string sql, List<SqlParameter> parameters)
        {
            var last = new ServerMessage(0, "");
            SqlConnection cn = server.ConnectionContext.SqlConnectionObject;
            SqlInfoMessageEventHandler onInfo = (s, e) =>
            {
                foreach (SqlError err in e.Errors)
                {
                    if (err.Number == 3211)
                    {
                        int percent;
                        if (PercentComplete != null && int.TryParse(err.Message.Trim().Split(' ')[0], out percent))
                            PercentComplete(this, new PercentCompleteEventArgs(percent));
                    }
                    else
                        last = new ServerMessage(err.Number, err.Message);
                }
            };
            cn.InfoMessage += onInfo;
            try
            {
                server.ExecuteNonQuery(sql, parameters.ToArray());
            }
            finally
            {
                cn.InfoMessage -= onInfo;
            }
            if (PercentComplete != null) PercentComplete(this, new PercentCompleteEventArgs(100));
            if (Complete != null) Complete(this, new ServerMessageEventArgs(last));
        }

        internal string StatsOption()
        {
            return PercentCompleteNotification > 0
                ? ", STATS = " + PercentCompleteNotification.ToString(CultureInfo.InvariantCulture)
                : "";
        }
    }

    public class Backup : BackupRestoreBase
    {
        public BackupActionType Action { get; set; }
        public bool Initialize { get; set; }
        public bool Checksum { get; set; }
        public bool ContinueAfterError { get; set; }
        public bool Incremental { get; set; }
        public BackupTruncateLogType LogTruncation { get; set; }

        /// <summary>
        /// Action and LogTruncation are never read, so this always issues BACKUP DATABASE. SMO
        /// issues BACKUP LOG when Action is Log.
        /// </summary>
        public void SqlBackup(Server server)
        {
            var parameters = new List<SqlParameter>();
            var sql = new StringBuilder("BACKUP DATABASE ").Append(Server.QuoteName(Database))
                .Append(" TO ").Append(DeviceClause(parameters))
                .Append(Initialize ? " WITH INIT" : " WITH NOINIT");
            if (Incremental) sql.Append(", DIFFERENTIAL");
            if (Checksum) sql.Append(", CHECKSUM");
            if (ContinueAfterError) sql.Append(", CONTINUE_AFTER_ERROR");
            sql.Append(StatsOption());
            Run(server, sql.ToString(), parameters);
        }
    }

    public class Restore : BackupRestoreBase
    {
        public Restore()
        {
            RelocateFiles = new List<RelocateFile>();
        }

        public bool ReplaceDatabase { get; set; }
        public List<RelocateFile> RelocateFiles { get; private set; }

        /// <summary>The backup's files: LogicalName, PhysicalName, Type ... one row per file.</summary>
        public DataTable ReadFileList(Server server)
        {
            var parameters = new List<SqlParameter>();
            string sql = "RESTORE FILELISTONLY FROM " + DeviceClause(parameters);
            return server.ExecuteTable(sql, parameters.ToArray());
        }

        public void SqlRestore(Server server)
        {
            var parameters = new List<SqlParameter>();
            var sql = new StringBuilder("RESTORE DATABASE ").Append(Server.QuoteName(Database))
                .Append(" FROM ").Append(DeviceClause(parameters))
                .Append(ReplaceDatabase ? " WITH REPLACE" : " WITH RECOVERY");
            for (int i = 0; i < RelocateFiles.Count; i++)
            {
                string n = i.ToString(CultureInfo.InvariantCulture);
                sql.Append(", MOVE @move").Append(n).Append(" TO @to").Append(n);
                parameters.Add(new SqlParameter("@move" + n, RelocateFiles[i].LogicalFileName));
                parameters.Add(new SqlParameter("@to" + n, RelocateFiles[i].PhysicalFileName));
            }
            sql.Append(StatsOption());
            Run(server, sql.ToString(), parameters);
        }
    }
}
