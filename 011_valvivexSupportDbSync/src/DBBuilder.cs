/*
 * Brings an existing database schema in line with a LINQ to SQL mapping model. SyncDatabase walks
 * every mapped table. It creates the table when INFORMATION_SCHEMA lists no table of that name, or
 * else adds missing columns and drops columns the model lacks. It then adds the foreign-key
 * constraints that are not yet present. All queries and statements run through ExecuteReader and
 * ExecuteStatement on one lazily opened connection, with DbFactory picking SQL Server Compact or
 * SQL Server types from the DbMode, and ScriptHelper supplying column definitions.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.Linq.Mapping;
using System.Linq;
using System.Text;

namespace valvivex.Support.DbSync
{
    internal class DbBuilder
    {
        /// <summary>
        /// Shared by every command this instance runs; ActiveConnection creates it on first use and
        /// only the finalizer releases it.
        /// </summary>
        IDbConnection _connection;
        string _connectionString;
        DbMode _dbMode;

        public DbBuilder(string connectionString, DbMode dbMode)
        {
            _connectionString = connectionString;
            _dbMode = dbMode;
        }

        /// <summary>
        /// Creates the connection once, then reopens it whenever it is found closed, so callers
        /// always get an open connection of the type chosen by _dbMode.
        /// </summary>
        private IDbConnection ActiveConnection
        {
            get
            {
                if (_connection == null)
                    _connection = new DbFactory(_dbMode).Connection(_connectionString);

                if (_connection.State == ConnectionState.Closed)
                    _connection.Open();

                return _connection;
            }
        }

        /// <summary>
        /// Returns true when the query yields at least one row. On Compact35 both names are
        /// compared directly in INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS; otherwise both are
        /// resolved with OBJECT_ID and matched in sys.foreign_keys.
        /// </summary>
        bool CheckForeignKeyExistsOnDb(string foreignKeyName, string tableName)
        {
            bool found = false;
            string query = string.Empty;
            
            if (_dbMode == DbMode.Compact35)
                query = "SELECT * FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS WHERE CONSTRAINT_NAME = @p0 AND CONSTRAINT_TABLE_NAME = @p1";

            else
                query = "SELECT * FROM sys.foreign_keys WHERE object_id = OBJECT_ID(@p0) AND parent_object_id = OBJECT_ID(@p1)";

            using (DbDataReader reader = ExecuteReader(query, foreignKeyName, tableName))
            {
                found = reader.Read();
            }
            return found;
        }

        bool CheckColumnExistsOnDb(string tableName, string columnName)
        {
            bool found = false;
            using (DbDataReader reader = ExecuteReader("SELECT column_name FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME=@p0 AND COLUMN_NAME=@p1", tableName, columnName))
            {
                found = reader.Read();
            }
            return found;
        }

        /// <summary>
        /// Reads every table name and compares without regard to case, stopping at the first match.
        /// </summary>
        bool CheckTableExists(MetaTable metaTable)
        {
            string tableName = metaTable.TableName; bool found = false;
            using (DbDataReader reader = ExecuteReader("SELECT table_name FROM INFORMATION_SCHEMA.TABLES"))
            {
                while (reader.Read())
                {
                    if (tableName.Equals(reader[0].ToString(), StringComparison.OrdinalIgnoreCase))
                    { found = true; break; }
                }
            }
            return found;
        }

        /// <summary>
        /// Tables and columns are synced first so that the constraints added afterwards reference
        /// tables and key columns that already exist.
        /// </summary>
        public void SyncDatabase(MetaModel metaModel)
        {
            foreach (MetaTable item in metaModel.GetTables())
            {
                SyncTable(item);
            }
            CreateForeignKeyConstraint(metaModel);
        }

        void SyncTable(MetaTable metaTable)
        {
            if (CheckTableExists(metaTable))
                AlterTable(metaTable);
            else
                CreateTable(metaTable);
        }

        /// <summary>
        /// Adds each persistent, non-association member declared anywhere in the row type's
        /// inheritance hierarchy whose mapped column is missing. IsDeclaredBy keeps an inherited
        /// member from being visited again under every subtype. Columns absent from the model are
        /// dropped afterwards.
        /// </summary>
        void AlterTable(MetaTable modelTable)
        {
            string script;

            foreach (MetaType _type in modelTable.RowType.InheritanceTypes)
            {
                foreach (MetaDataMember member in _type.DataMembers)
                {
                    if ((member.IsDeclaredBy(_type) && (!member.IsAssociation && member.IsPersistent)))
                    {
                        if (!CheckColumnExistsOnDb(modelTable.TableName, member.MappedName))
                        {
                            script = string.Format("ALTER TABLE {0} ADD {1}", modelTable.TableName, ScriptHelper.Column(member));
                            try
                            {
                                ExecuteStatement(script);
                            }
                            catch
                            {
                                throw;
                            }
                        }
                    }
                }
            }
            DeleteColumns(modelTable);
        }

        private void DeleteColumns(MetaTable modelTable)
        {
            // The column names are read first and the reader closed before the DROP statements run.
            List<string> dbColumns = new List<string>();
            using (DbDataReader reader = ExecuteReader("SELECT column_name FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME=@p0", modelTable.TableName))
            {
                while (reader.Read())
                    dbColumns.Add(reader[0].ToString());
            }
            foreach (string column in dbColumns)
            {
                if (!CheckColumnExistsOnMeta(modelTable, column))
                {
                    string query = string.Format("ALTER TABLE {0} DROP COLUMN {1}", modelTable.TableName, column);
                    ExecuteStatement(query);
                }
            }
        }

        /// <summary>
        /// Uses the same member filter as AlterTable and CreateTable and compares names
        /// case-insensitively, so a database column "ID" matches a member mapped as "Id".
        /// </summary>
        private bool CheckColumnExistsOnMeta(MetaTable modelTable, string columnName)
        {
            foreach (MetaType _type in modelTable.RowType.InheritanceTypes)
            {
                foreach (MetaDataMember member in _type.DataMembers)
                {
                    if ((member.IsDeclaredBy(_type) && (!member.IsAssociation && member.IsPersistent) && string.Compare(columnName, member.MappedName, true) == 0))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Only associations on the foreign-key side produce a constraint, and only when no
        /// constraint of that name exists on the table, so repeated runs add nothing new.
        /// </summary>
        private void CreateForeignKeyConstraint(MetaModel metaModel)
        {
            foreach (MetaTable item in metaModel.GetTables())
            {
                foreach (MetaType _type in item.RowType.InheritanceTypes)
                {
                    foreach (MetaDataMember member in _type.DataMembers)
                    {
                        if (member.IsDeclaredBy(_type) && member.IsAssociation)
                        {
                            MetaAssociation assoc = member.Association;

                            if (assoc.IsForeignKey)
                            {
                                // The constraint is named after the other member's MappedName, or
                                // the association's own MappedName when there is no other member;
                                // the same name is checked and created.
                                string constraintName = assoc.OtherMember != null ? assoc.OtherMember.MappedName : member.MappedName;
                                if (!CheckForeignKeyExistsOnDb(constraintName, item.TableName))
                                {
                                    string[] thisKey = BuildKey(assoc.ThisKey);
                                    string[] otherKey = BuildKey(assoc.OtherKey);

                                    // For example, a key CustomerID pointing at Customers(ID)
                                    // yields "ALTER TABLE Orders ADD CONSTRAINT <name> FOREIGN KEY
                                    // (CustomerID) REFERENCES Customers(ID)".
                                    string cstrScript = string.Format("ALTER TABLE {0} ADD CONSTRAINT {1} FOREIGN KEY ({2}) REFERENCES {3}({4})",
                                    item.TableName,
                                    constraintName,
                                    ScriptHelper.ConcatWithComma(thisKey),
                                    GetPhisicTableName(metaModel, assoc.OtherType.Name),
                                    ScriptHelper.ConcatWithComma(otherKey));

                                    try
                                    {
                                        ExecuteStatement(cstrScript);
                                    }
                                    catch(Exception ex)
                                    {
                                        // The failing script becomes the exception message, with
                                        // the provider error kept as the inner exception.
                                        throw new ApplicationException(cstrScript, ex);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Keeps the key's member order, so the FOREIGN KEY and REFERENCES column lists pair up by
        /// position.
        /// </summary>
        private string[] BuildKey(IEnumerable<MetaDataMember> members)
        {
            return members.Select(t => t.MappedName).ToArray();
        }

        /// <summary>
        /// Returns the mapped name of the table whose row type's ToString equals the given name.
        /// Returns null when none matches, which string.Format renders as empty text.
        /// </summary>
        private string GetPhisicTableName(MetaModel metaModel, string logicTableName)
        {
            foreach (MetaTable item in metaModel.GetTables())
            {
                if (item.RowType.ToString() == logicTableName)
                    return item.TableName;
            }
            return null;
        }

        /// <summary>
        /// Columns are keyed by member Name, so two members sharing a Name make Dictionary.Add
        /// throw ArgumentException.
        /// </summary>
        void CreateTable(MetaTable modelTable)
        {
            Dictionary<string, string> columns = new Dictionary<string, string>();

            foreach (MetaType _type in modelTable.RowType.InheritanceTypes)
            {
                foreach (MetaDataMember member in _type.DataMembers)
                {
                    if ((member.IsDeclaredBy(_type) && (!member.IsAssociation && member.IsPersistent)))
                        columns.Add(member.Name, ScriptHelper.Column(member));
                }
            }

            StringBuilder sb = new StringBuilder();
            sb.Append("CREATE TABLE " + modelTable.TableName + "(");

            int count = 0;
            foreach (KeyValuePair<string, string> item in columns)
            {
                sb.Append(item.Value);
                // The pre-incremented counter skips the separator after the last column, e.g.
                // "CREATE TABLE T(Id int NOT NULL PRIMARY KEY, Name nvarchar(4000) NULL)".
                if (++count != columns.Count)
                    sb.Append(", ");
            }

            sb.Append(")");
            ExecuteStatement(sb.ToString());
        }

        private DbDataReader ExecuteReader(string commandText, params string[] parameterValues)
        {
            DbCommand command = (DbCommand)new DbFactory(_dbMode).Command(commandText, ActiveConnection);
            for (int i = 0; i < parameterValues.Length; i++)
            {
                DbParameter parameter = command.CreateParameter();
                parameter.ParameterName = "@p" + i;
                parameter.Value = (object)parameterValues[i] ?? DBNull.Value;
                command.Parameters.Add(parameter);
            }
            return command.ExecuteReader();
        }

        private void ExecuteStatement(string commandText)
        {
            try
            {
                DbCommand command = (DbCommand)new DbFactory(_dbMode).Command(commandText, ActiveConnection);
                command.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Closes the shared connection, ignoring any error from Close, disposes it, then forces a
        /// garbage collection and waits for pending finalizers.
        /// </summary>
        ~DbBuilder()
        {
            if (_connection != null)
            {
                try { _connection.Close(); }
                catch { }
                _connection.Dispose(); _connection = null;
                GC.Collect();
                GC.WaitForPendingFinalizers();
            }
        }
    }
}
