// Stand-in for System.Data.SqlServerCe.SqlCeCommand and SqlCeDataReader (SQL Server Compact 3.5
// is not served here): the command text, in SQL CE's dialect, goes through CeSql into SQLite's
// dialect and runs on the connection's SQLite database; parameters (@name) bind by name. A reader
// holds its whole result, so the connection stays free for other commands while it is open, as
// SQL CE's in-process readers leave it.
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    /// <summary>
    /// Runs SQL CE command text on the connection's SQLite database: ExecuteNonQuery first lets
    /// CeSql take the ALTER TABLE forms it rebuilds, and any other text is turned into SQLite's
    /// dialect by CeSql.Prepare and run on one reused SqliteCommand. CommandType always reads Text
    /// and ignores what is set, unlike SQL CE, which also accepts TableDirect. The Transaction set
    /// here is only kept and is never given to the SQLite command.
    /// </summary>
    public sealed class SqlCeCommand : DbCommand
    {
        readonly SqliteCommand _inner = new SqliteCommand();
        SqlCeConnection _connection;
        DbTransaction _transaction;

        public SqlCeCommand() { }

        public SqlCeCommand(string commandText, SqlCeConnection connection)
        {
            CommandText = commandText;
            _connection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get { return CommandType.Text; } set { } }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }

        protected override DbConnection DbConnection
        {
            get { return _connection; }
            set { _connection = (SqlCeConnection)value; }
        }

        protected override DbParameterCollection DbParameterCollection { get { return _inner.Parameters; } }

        protected override DbTransaction DbTransaction
        {
            get { return _transaction; }
            set { _transaction = value; }
        }

        protected override DbParameter CreateDbParameter() { return _inner.CreateParameter(); }

        public override void Cancel() { }
        public override void Prepare() { }

        SqliteCommand Translated()
        {
            if (_connection == null || _connection.Inner == null)
                throw new InvalidOperationException("ExecuteReader requires an open and available Connection. The connection's current state is closed.");
            _inner.Connection = _connection.Inner;
            _inner.CommandText = CeSql.Prepare(_connection.Inner, CommandText);
            return _inner;
        }

        public override int ExecuteNonQuery()
        {
            int special;
            if (CeSql.TryAlterTable(_connection == null ? null : _connection.Inner, CommandText, out special)) return special;
            return Translated().ExecuteNonQuery();
        }

        public override object ExecuteScalar()
        {
            using (var r = ExecuteDbDataReader(CommandBehavior.Default))
                return r.Read() && r.FieldCount > 0 ? r.GetValue(0) : null;
        }

        /// <summary>
        /// The behavior argument is ignored, so CloseConnection and the other flags have no effect
        /// here, unlike SQL CE.
        /// </summary>
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            using (var r = Translated().ExecuteReader())
                return new SqlCeDataReader(r);
        }
    }

    /// <summary>The rows of one result, read to the end when the command ran.</summary>
    public sealed class SqlCeDataReader : DbDataReader
    {
        readonly string[] _names;
        readonly Type[] _types;
        readonly string[] _typeNames;
        readonly List<object[]> _rows = new List<object[]>();
        readonly int _recordsAffected;
        int _current = -1;
        bool _closed;

        internal SqlCeDataReader(SqliteDataReader r)
        {
            int n = r.FieldCount;
            _names = new string[n]; _types = new Type[n]; _typeNames = new string[n];
            for (int i = 0; i < n; i++) { _names[i] = r.GetName(i); _types[i] = r.GetFieldType(i); _typeNames[i] = r.GetDataTypeName(i); }
            while (r.Read())
            {
                var row = new object[n];
                r.GetValues(row);
                if (_rows.Count == 0)
                    for (int i = 0; i < n; i++) _types[i] = r.GetFieldType(i);
                _rows.Add(row);
            }
            _recordsAffected = r.RecordsAffected;
        }

        object Cell(int i) { return _rows[_current][i]; }

        public override int Depth { get { return 0; } }
        public override int FieldCount { get { return _names.Length; } }
        public override bool HasRows { get { return _rows.Count > 0; } }
        public override bool IsClosed { get { return _closed; } }
        public override int RecordsAffected { get { return _recordsAffected; } }
        public override object this[int ordinal] { get { return GetValue(ordinal); } }
        public override object this[string name] { get { return GetValue(GetOrdinal(name)); } }

        public override bool Read() { return ++_current < _rows.Count; }
        public override bool NextResult() { _current = _rows.Count; return false; }
        /// <summary>
        /// Close only sets the flag, so rows stay readable afterwards, unlike SQL CE, whose reader
        /// throws once it is closed.
        /// </summary>
        public override void Close() { _closed = true; }
        /// <summary>
        /// Returns null, unlike SQL CE, which returns a table describing the result's columns.
        /// </summary>
        public override DataTable GetSchemaTable() { return null; }

        public override string GetName(int ordinal) { return _names[ordinal]; }
        public override int GetOrdinal(string name)
        {
            for (int i = 0; i < _names.Length; i++)
                if (string.Equals(_names[i], name, StringComparison.OrdinalIgnoreCase)) return i;
            throw new IndexOutOfRangeException(name);
        }
        public override Type GetFieldType(int ordinal) { return _types[ordinal]; }
        public override string GetDataTypeName(int ordinal) { return _typeNames[ordinal]; }
        public override object GetValue(int ordinal) { return Cell(ordinal); }
        public override int GetValues(object[] values)
        {
            int n = Math.Min(values.Length, _names.Length);
            Array.Copy(_rows[_current], values, n);
            return n;
        }
        public override bool IsDBNull(int ordinal) { return Cell(ordinal) == null || Cell(ordinal) is DBNull; }

        public override bool GetBoolean(int ordinal) { return Convert.ToBoolean(Cell(ordinal)); }
        public override byte GetByte(int ordinal) { return Convert.ToByte(Cell(ordinal)); }
        public override char GetChar(int ordinal) { return Convert.ToChar(Cell(ordinal)); }
        public override DateTime GetDateTime(int ordinal) { return Convert.ToDateTime(Cell(ordinal)); }
        public override decimal GetDecimal(int ordinal) { return Convert.ToDecimal(Cell(ordinal)); }
        public override double GetDouble(int ordinal) { return Convert.ToDouble(Cell(ordinal)); }
        public override float GetFloat(int ordinal) { return Convert.ToSingle(Cell(ordinal)); }
        public override Guid GetGuid(int ordinal) { var v = Cell(ordinal); return v is Guid ? (Guid)v : new Guid(v.ToString()); }
        public override short GetInt16(int ordinal) { return Convert.ToInt16(Cell(ordinal)); }
        public override int GetInt32(int ordinal) { return Convert.ToInt32(Cell(ordinal)); }
        public override long GetInt64(int ordinal) { return Convert.ToInt64(Cell(ordinal)); }
        public override string GetString(int ordinal) { return Convert.ToString(Cell(ordinal)); }

        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
        {
            var b = (byte[])Cell(ordinal);
            if (buffer == null) return b.Length;
            int n = (int)Math.Min(length, b.Length - dataOffset);
            Array.Copy(b, dataOffset, buffer, bufferOffset, n);
            return n;
        }

        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
        {
            var s = GetString(ordinal);
            if (buffer == null) return s.Length;
            int n = (int)Math.Min(length, s.Length - dataOffset);
            s.CopyTo((int)dataOffset, buffer, bufferOffset, n);
            return n;
        }

        public override IEnumerator GetEnumerator() { return new DbEnumerator(this); }
    }
}
