// Stand-in for SMO's Microsoft.SqlServer.Management.Common.ServerConnection and its server
// message event: one System.Data.SqlClient connection to the named server, opened on demand.
using System;
using System.Data.SqlClient;

namespace Microsoft.SqlServer.Management.Common
{
    public class ServerConnection
    {
        private readonly string _serverInstance;
        private SqlConnection _connection;

        public ServerConnection(string serverInstance)
        {
            _serverInstance = serverInstance;
            LoginSecure = true;
        }

        public bool LoginSecure { get; set; }
        public string Login { get; set; }
        public string Password { get; set; }

        public bool IsOpen
        {
            get { return _connection != null && _connection.State == System.Data.ConnectionState.Open; }
        }

        public void Connect()
        {
            if (IsOpen) return;
            var csb = new SqlConnectionStringBuilder { DataSource = _serverInstance };
            if (LoginSecure)
                csb.IntegratedSecurity = true;
            else
            {
                csb.UserID = Login ?? "";
                csb.Password = Password ?? "";
            }
            _connection = new SqlConnection(csb.ConnectionString);
            _connection.Open();
        }

        public void Disconnect()
        {
            if (_connection != null)
            {
                _connection.Dispose();
                _connection = null;
            }
        }

        /// <summary>The open connection (connecting first if needed), for the Smo classes.</summary>
        internal SqlConnection SqlConnectionObject
        {
            get { Connect(); return _connection; }
        }
    }

    /// <summary>The message a server sent at the end of a backup or restore (number 0 when none).</summary>
    public class ServerMessage
    {
        internal ServerMessage(int number, string message) { Number = number; Message = message; }
        public int Number { get; private set; }
        public string Message { get; private set; }
    }

    public class ServerMessageEventArgs : EventArgs
    {
        internal ServerMessageEventArgs(ServerMessage error) { Error = error; }
        public ServerMessage Error { get; private set; }
    }

    public delegate void ServerMessageEventHandler(object sender, ServerMessageEventArgs e);
}
