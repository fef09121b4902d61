// Stand-in for the ADODB COM interop (Microsoft ActiveX Data Objects), which is not served here.
// Only the members 019_ImpostaUtenza calls. The Access archive named by "Dbq" in the ODBC
// connection string is, on this machine, an SQLite file read and written through Mono.Data.Sqlite;
// the workgroup file (SystemDB), Uid and Pwd are not checked.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace ADODB
{
    public enum CursorTypeEnum
    {
        adOpenKeyset = 1
    }

    public enum LockTypeEnum
    {
        adLockOptimistic = 3
    }

    public interface Connection
    {
        void Open(string ConnectionString, string UserID, string Password, int Options);
        void Execute(string CommandText, out object RecordsAffected, int Options);
        void Close();
    }

    public class ConnectionClass : Connection
    {
        internal SqliteConnection Db;

        public void Open(string ConnectionString, string UserID, string Password, int Options)
        {
            DbConnectionStringBuilder odbc = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
            string file = (string)odbc["Dbq"];
            if (!System.IO.File.Exists(file))
                throw new System.IO.FileNotFoundException("Archivio non trovato", file);
            Db = new SqliteConnection("Data Source=" + file);
            Db.Open();
        }

        public void Execute(string CommandText, out object RecordsAffected, int Options)
        {
            using (SqliteCommand cmd = new SqliteCommand(Jet(CommandText), Db))
                RecordsAffected = cmd.ExecuteNonQuery();
        }

        public void Close()
        {
            Db.Close();
        }

        // Access SQL that SQLite writes otherwise: "DELETE * FROM" is "DELETE FROM".
        internal static string Jet(string sql)
        {
            return Regex.Replace(sql, @"^\s*DELETE\s+\*\s+FROM", "DELETE FROM", RegexOptions.IgnoreCase);
        }
    }

    public class Field
    {
        public object Value { get; internal set; }
    }

    public class Fields
    {
        internal Dictionary<string, Field> ByName = new Dictionary<string, Field>(StringComparer.OrdinalIgnoreCase);

        public Field this[object Index]
        {
            // Only a field name works here: an ordinal index throws InvalidCastException, whereas
            // ADO's Fields collection also accepts a position.
            get { return ByName[(string)Index]; }
        }
    }

    public interface Recordset
    {
        bool EOF { get; }
        Fields Fields { get; }
        void Open(object Source, object ActiveConnection, CursorTypeEnum CursorType, LockTypeEnum LockType, int Options = -1);
        void MoveNext();
        void AddNew(object FieldList, object Values);
        void Update(object Fields, object Values);
        void Close();
    }

    // Keyset: the rows (with their rowid) are read at Open; AddNew and Update write at once.
    public class RecordsetClass : Recordset
    {
        private SqliteConnection db;
        private string table;
        private List<object[]> rows;
        private string[] names;
        private int pos;

        public bool EOF
        {
            get { return pos >= rows.Count; }
        }

        public Fields Fields
        {
            get
            {
                Fields f = new Fields();
                for (int i = 1; i < names.Length; i++)
                    f.ByName[names[i]] = new Field { Value = rows[pos][i] };
                return f;
            }
        }

        public void Open(object Source, object ActiveConnection, CursorTypeEnum CursorType, LockTypeEnum LockType, int Options = -1)
        {
            db = ((ConnectionClass)ActiveConnection).Db;
            string sql = (string)Source;
            table = Regex.Match(sql, @"\bFROM\s+(\w+)", RegexOptions.IgnoreCase).Groups[1].Value;
            sql = Regex.Replace(sql, @"^\s*SELECT\s+\*", "SELECT rowid AS __rowid__, *", RegexOptions.IgnoreCase);
            rows = new List<object[]>();
            pos = 0;
            using (SqliteCommand cmd = new SqliteCommand(sql, db))
            using (SqliteDataReader r = cmd.ExecuteReader())
            {
                names = new string[r.FieldCount];
                for (int i = 0; i < r.FieldCount; i++)
                    names[i] = r.GetName(i);
                while (r.Read())
                {
                    object[] row = new object[r.FieldCount];
                    for (int i = 0; i < r.FieldCount; i++)
                    {
                        row[i] = r.GetValue(i);
                        // Access "Single" columns come back as Single, as from Jet.
                        if (!(row[i] is DBNull) && string.Equals(r.GetDataTypeName(i), "SINGLE", StringComparison.OrdinalIgnoreCase))
                            row[i] = Convert.ToSingle(row[i]);
                    }
                    rows.Add(row);
                }
            }
        }

        /// <summary>
        /// At EOF this only moves further past the end and never fails, while ADO raises an error
        /// for MoveNext when EOF is already true.
        /// </summary>
        public void MoveNext()
        {
            pos++;
        }

        /// <summary>
        /// The row is inserted at once, but it is not added to the rows read at Open, so it does
        /// not become the current record as it does after ADO's AddNew.
        /// </summary>
        public void AddNew(object FieldList, object Values)
        {
            object[] fieldNames = (object[])FieldList;
            object[] values = (object[])Values;
            string[] placeholders = new string[fieldNames.Length];
            for (int i = 0; i < fieldNames.Length; i++)
                placeholders[i] = "@p" + i;
            Write("INSERT INTO " + table + " (" + string.Join(", ", fieldNames) + ") VALUES (" + string.Join(", ", placeholders) + ")", values, null);
        }

        public void Update(object Fields, object Values)
        {
            object[] fieldNames = (object[])Fields;
            object[] values = (object[])Values;
            string[] assignments = new string[fieldNames.Length];
            for (int i = 0; i < fieldNames.Length; i++)
                assignments[i] = fieldNames[i] + " = @p" + i;
            Write("UPDATE " + table + " SET " + string.Join(", ", assignments) + " WHERE rowid = @rowid", values, rows[pos][0]);
        }

        private void Write(string sql, object[] values, object rowid)
        {
            using (SqliteCommand cmd = new SqliteCommand(sql, db))
            {
                for (int i = 0; i < values.Length; i++)
                    cmd.Parameters.AddWithValue("@p" + i, values[i]);
                if (rowid != null)
                    cmd.Parameters.AddWithValue("@rowid", rowid);
                cmd.ExecuteNonQuery();
            }
        }

        public void Close()
        {
            rows = null;
        }
    }
}
