/*
 * Creates SQL Server Compact or SQL Server connections and commands according to a DbMode, so
 * DbBuilder runs the same code against either provider.
 */
using System.Data.SqlServerCe;
using System.Data.SqlClient;
using System.Data;

namespace valvivex.Support.DbSync
{
    public enum DbMode
    {
        Compact35,
        SqlServer
    }

    class DbFactory
    {
        DbMode _type;

        public DbFactory(DbMode dbType)
        {
            _type = dbType;
        }

        /// <summary>
        /// The connection is cast to the provider type of this factory's mode, so a connection
        /// created for the other mode throws InvalidCastException.
        /// </summary>
        public IDbCommand Command(string command, IDbConnection connection)
        {
            if (_type == DbMode.Compact35)  
            {
                return new SqlCeCommand(command, (SqlCeConnection)connection);
            }
            else
            {
                return new SqlCommand(command, (SqlConnection)connection);
            }
        }

        public IDbConnection Connection(string connectionString)
        {
            if (_type == DbMode.Compact35) 
            {
                return new SqlCeConnection(connectionString);
            }
            else
            {
                return new SqlConnection(connectionString);
            }
        }

    }
}
