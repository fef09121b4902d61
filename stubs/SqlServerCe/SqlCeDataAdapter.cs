// Stand-in for System.Data.SqlServerCe.SqlCeDataAdapter, SqlCeEngine and SqlCeProviderFactory
// (SQL Server Compact 3.5 is not served here): the adapter fills through a SqlCeCommand; the engine
// creates an empty .sdf file (a SQLite database) as System.Data.Linq's CreateDatabase asks; the
// factory is what DbProviderFactories hands System.Data.Linq for "System.Data.SqlServerCe.3.5".
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public sealed class SqlCeDataAdapter : DbDataAdapter
    {
        public SqlCeDataAdapter(string selectCommandText, SqlCeConnection selectConnection)
        {
            SelectCommand = new SqlCeCommand(selectCommandText, selectConnection);
        }
    }

    public sealed class SqlCeEngine : IDisposable
    {
        readonly string _connectionString;

        public SqlCeEngine(string connectionString)
        {
            _connectionString = connectionString;
        }

        public void CreateDatabase()
        {
            string path = new SqlCeConnection(_connectionString).DataSource;
            if (File.Exists(path)) throw new IOException("The database file already exists. [ File name = " + path + " ]");
            using (var c = new SqliteConnection("Data Source=" + path + ";Version=3"))
            {
                c.Open();
                using (var cmd = new SqliteCommand("PRAGMA user_version = 35", c)) cmd.ExecuteNonQuery();
            }
        }

        public void Dispose() { }
    }

    public sealed class SqlCeProviderFactory : DbProviderFactory
    {
        public static readonly SqlCeProviderFactory Instance = new SqlCeProviderFactory();

        public override DbConnection CreateConnection() { return new SqlCeConnection(); }
    }
}
