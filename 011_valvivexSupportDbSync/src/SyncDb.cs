using System;
using System.Data.Linq.Mapping;
using System.Data.Linq;
using System.Data.SqlServerCe;

namespace valvivex.Support.DbSync
{
    /// <summary>
    /// Entry point: creates the whole database if it is missing, otherwise syncs its schema against
    /// the context's attribute mapping.
    /// </summary>
    public class SyncDB
    {
        DbMode _dbMode;
        System.Data.Linq.DataContext _dc;

        /// <summary>
        /// This constructor is for nonambiguous context classes. If the entity context class is ambiguous 
        /// with any other class present on the parent app domain or the target assembly, specify the complete namespace 
        /// qualified name of the context class.
        /// For example if the context class is Nwind and it also exists on a Different.dll then pass "Samples.Nwind".
        /// </summary>
        /// <param name="dataContextAssembly">Path to the file that contains the entity and the context class</param>
        /// <param name="dataContextType">Name of the Context class. This should be an exact match and the name is case sensitive</param>
        /// <param name="connStr">Connection String</param>
        public SyncDB(string dataContextAssembly, string dataContextType, string connStr, DbMode mode)
        {
            _dbMode = mode;
            // LoadFrom loads the assembly into the current AppDomain, where it stays until the
            // domain unloads.
            System.Reflection.Assembly assembly = System.Reflection.Assembly.LoadFrom(dataContextAssembly);

            // Passing true makes a missing type throw instead of returning null.
            System.Type ctxType = assembly.GetType(dataContextType, true);
            // The context type must have a constructor that takes a single connection string; the
            // as cast leaves _dc null for a type that is not a DataContext.
            _dc = Activator.CreateInstance(ctxType, new object[] { connStr }) as System.Data.Linq.DataContext;

        }

        /// <summary>
        /// Use this constructor if the context class exists on the current AppDomain.
        /// </summary>     
        /// <param name="dc">DataContext</param>
        public SyncDB(System.Data.Linq.DataContext dc, DbMode mode)
        {
            _dc = dc;
            _dbMode = mode;
        }

        public void Execute()
        {
            try
            {
                // CreateDatabase builds the full schema, so the sync runs only when the database
                // already exists.
                if (_dc.DatabaseExists())
                {
                    AttributeMappingSource mb = new AttributeMappingSource();
                    // Mapping is read from attributes only; external XML mappings on the context
                    // are not used.
                    MetaModel mapping = mb.GetModel(_dc.GetType());

                    // A separate connection is opened from the context's connection string, so the
                    // schema changes run outside the context's own connection.
                    DbBuilder builder = new DbBuilder(_dc.Connection.ConnectionString, _dbMode);
                    builder.SyncDatabase(mapping);
                }
                else
                    _dc.CreateDatabase();
            }
            catch (Exception ex)
            { throw ex; }
        }
    }
}
