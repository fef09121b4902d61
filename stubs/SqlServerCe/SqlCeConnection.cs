// Stand-in for System.Data.SqlServerCe.SqlCeConnection (SQL Server Compact 3.5 is not served here):
// opens the .sdf file named by Data Source as a SQLite database through Mono.Data.Sqlite. As with
// SQL CE, a missing file is not created on Open (SqlCeEngine.CreateDatabase creates it), foreign
// keys are enforced, and the password and size settings of the connection string are not used.
using System.Data;
using System.Data.Common;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public sealed class SqlCeConnection : DbConnection
    {
        string _connectionString;
        internal SqliteConnection Inner;

        public SqlCeConnection() { }

        public SqlCeConnection(string connectionString)
        {
            _connectionString = connectionString;
        }

        public override string ConnectionString
        {
            get { return _connectionString; }
            set { _connectionString = value; }
        }

        /// <summary>The file path given as Data Source.</summary>
        public override string DataSource
        {
            get
            {
                var b = new DbConnectionStringBuilder { ConnectionString = _connectionString ?? "" };
                object v;
                return b.TryGetValue("Data Source", out v) ? v.ToString().Trim() : null;
            }
        }

        public override string Database { get { return DataSource; } }
        public override string ServerVersion { get { return "3.5.8080.0"; } }
        public override ConnectionState State { get { return Inner == null ? ConnectionState.Closed : ConnectionState.Open; } }

        public override void Open()
        {
            if (Inner != null) throw new InvalidOperationException("The connection is already open.");
            var c = new SqliteConnection("Data Source=" + DataSource + ";Version=3;FailIfMissing=True");
            c.Open();
            using (var cmd = new SqliteCommand("PRAGMA foreign_keys = ON", c)) cmd.ExecuteNonQuery();
            Inner = c;
            OnStateChange(new StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open));
        }

        public override void Close()
        {
            if (Inner == null) return;
            Inner.Dispose();
            Inner = null;
            OnStateChange(new StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed));
        }

        public override void ChangeDatabase(string databaseName)
        {
            throw new NotSupportedException("SQL Server Compact has one database per file.");
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            // No caller opens a transaction.
            throw new NotSupportedException();
        }

        protected override DbCommand CreateDbCommand()
        {
            return new SqlCeCommand(null, this);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }
    }
}
