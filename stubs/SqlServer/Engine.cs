// Stand-in for the SQL Server instance (not SQL Server): runs the statements of a session on
// SQLite (Mono.Data.Sqlite over the system libsqlite3), one SQLite file per database, and turns
// the rows it reads back into typed result sets. Also the few system procedures and views the
// callers use (sp_databases, sp_tables, extended properties, information_schema, sys.databases,
// sys.objects and sys.foreign_keys with OBJECT_ID) and foreign keys added by rebuilding the table.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    public class SqlError : Exception
    {
        public int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }

    /// <summary>One result of a statement: a row set, a row count, or a change of database.</summary>
    public class Result
    {
        public List<Column> Cols;
        public List<object[]> Rows;
        public long Count = -1;
        public string NewDatabase, OldDatabase;
    }

    public class Session : IDisposable
    {
        readonly Server server;
        public string Database { get; private set; }
        SqliteConnection conn;
        bool inTran;
        long rowcount;
        HashSet<string> textColumns;

        public Session(Server server) { this.server = server; }

        /// <summary>The database named at login, to which a pooled connection's reset goes back.</summary>
        public string LoginDatabase;

        public void Reset()
        {
            if (inTran) { try { Run("ROLLBACK"); } catch { } inTran = false; }
            if (Database != server.Canonical(LoginDatabase)) Use(LoginDatabase);
        }

        public void Use(string db)
        {
            // A missing database always gives error 4060, the login failure, also for USE, where
            // SQL Server answers with error 911 instead.
            if (!server.Exists(db)) throw new SqlError(4060, "Cannot open database \"" + db + "\" requested by the login. The login failed.");
            if (conn != null) conn.Dispose();
            Database = server.Canonical(db);
            bool master = Database == "master";
            // A session in master works on an in-memory SQLite database, so tables made there
            // vanish when the session changes database or is disposed, unlike SQL Server, whose
            // master keeps them.
            conn = new SqliteConnection("Data Source=" + (master ? ":memory:" : server.PathOf(Database)) + ";Version=3;");
            conn.Open();
            inTran = false;
            textColumns = null;
            Run("PRAGMA busy_timeout = 10000");
            Run("PRAGMA foreign_keys = ON");
            {
                Run("CREATE TEMP TABLE sys_databases (name nvarchar(128), database_id int, create_date datetime, compatibility_level tinyint, state_desc nvarchar(60))");
                Run("CREATE TEMP TABLE sys_master_files (database_id int, file_id int, type tinyint, type_desc nvarchar(60), name nvarchar(128), physical_name nvarchar(260), size int, is_read_only bit)");
                Run("CREATE TEMP TABLE sys_objects (object_id INTEGER PRIMARY KEY, name nvarchar(128) COLLATE NOCASE, type char(2))");
                Run("CREATE TEMP TABLE sys_foreign_keys (name nvarchar(128) COLLATE NOCASE, object_id int, parent_object_id int, referenced_object_id int)");
            }
            if (!master)
                Run("CREATE TABLE IF NOT EXISTS __extended_properties (objtype nvarchar(128) COLLATE NOCASE, objname nvarchar(128) COLLATE NOCASE, name nvarchar(128) COLLATE NOCASE, value nvarchar)");
            Run("CREATE TEMP VIEW information_schema_tables AS SELECT " + Translator.Quote(Database) + " AS table_catalog, 'dbo' AS table_schema, name AS table_name, " +
                "CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS table_type FROM main.sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%' AND substr(name,1,2) <> '__'");
            Run("CREATE TEMP VIEW information_schema_columns AS SELECT " + Translator.Quote(Database) + " AS table_catalog, 'dbo' AS table_schema, m.name AS table_name, p.name AS column_name, " +
                "p.cid + 1 AS ordinal_position, p.dflt_value AS column_default, CASE WHEN p.\"notnull\" THEN 'NO' ELSE 'YES' END AS is_nullable, " +
                "lower(trim(CASE WHEN instr(p.type,'(') > 0 THEN substr(p.type,1,instr(p.type,'(')-1) ELSE p.type END)) AS data_type, " +
                "CASE WHEN instr(p.type,'(') > 0 THEN CAST(substr(p.type,instr(p.type,'(')+1) AS INTEGER) END AS character_maximum_length " +
                "FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite%' AND substr(m.name,1,2) <> '__'");
        }

        void Run(string sql)
        {
            using (var c = new SqliteCommand(sql, conn)) c.ExecuteNonQuery();
        }

        bool IsText(string column)
        {
            if (textColumns == null)
            {
                textColumns = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                if (Database != "master")
                    foreach (var r in Query("SELECT p.name, p.type FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'", null).Rows)
                    {
                        var ty = Convert.ToString(r[1]).ToLowerInvariant();
                        if (ty.Contains("char") || ty.Contains("text")) textColumns.Add(Convert.ToString(r[0]));
                    }
            }
            return textColumns.Contains(column);
        }

        /// <summary>Runs a T-SQL batch; parameters come from an RPC call (sp_executesql).</summary>
        public List<Result> ExecuteBatch(string sql, IDictionary<string, object> prms)
        {
            var results = new List<Result>();
            var stmts = Translator.Parse(Translator.Tokenize(sql));
            bool tranAtStart = inTran;
            try
            {
                foreach (var s in stmts) Exec(s, prms, results);
            }
            catch
            {
                // A failing statement ends the whole batch and rolls back a transaction the batch
                // itself began; SQL Server, with XACT_ABORT off, ends only the statement for most
                // errors and leaves the transaction open.
                if (inTran && !tranAtStart) { try { Run("ROLLBACK"); } catch { } inTran = false; }
                throw;
            }
            return results;
        }

        void Exec(Stmt s, IDictionary<string, object> prms, List<Result> results)
        {
            if (s.Block != null) { foreach (var b in s.Block) Exec(b, prms, results); return; }
            if (s.IsIf)
            {
                var cond = Query("SELECT CASE WHEN " + Translator.ToSqlite(s.Toks, IsText, rowcount) + " THEN 1 ELSE 0 END", prms);
                if (Convert.ToInt64(cond.Rows[0][0]) == 1) Exec(s.Then, prms, results);
                else if (s.Else != null) Exec(s.Else, prms, results);
                return;
            }
            var t = s.Toks;
            if (t.Count == 0) return;
            string kw = s.Keyword;
            string second = t.Count > 1 ? t[1].Text.ToUpperInvariant() : "";
            switch (kw)
            {
                case "BEGIN":
                    // Transactions do not nest: a second BEGIN is only acknowledged and the first
                    // COMMIT commits everything, whereas SQL Server counts @@TRANCOUNT and commits
                    // only when it falls back to zero.
                    if (!inTran) { Run("BEGIN"); inTran = true; }
                    results.Add(new Result()); return;
                case "COMMIT":
                    if (inTran) { Run("COMMIT"); inTran = false; }
                    results.Add(new Result()); return;
                case "ROLLBACK":
                    if (inTran) { Run("ROLLBACK"); inTran = false; }
                    results.Add(new Result()); return;
                // SET options take no effect, DECLARE creates no variable and PRINT sends no
                // message here; a GO sent to SQL Server itself is a syntax error, since only
                // client tools treat it as a batch separator.
                case "SET": case "DECLARE": case "PRINT": case "GO":
                    results.Add(new Result()); return;
                case "USE":
                    {
                        string old = Database;
                        Use(t[1].Text);
                        results.Add(new Result { NewDatabase = Database, OldDatabase = old });
                        return;
                    }
                case "EXEC": case "EXECUTE":
                    results.Add(Procedure(t.Skip(1).ToList(), prms)); return;
            }
            if (kw == "CREATE" && second == "DATABASE") { server.Create(t[2].Text); results.Add(new Result()); return; }
            if (kw == "DROP" && second == "DATABASE") { server.Drop(t[2].Text); results.Add(new Result()); return; }
            // ALTER DATABASE is accepted and changes nothing, unlike SQL Server, which applies it.
            if (kw == "ALTER" && second == "DATABASE") { results.Add(new Result()); return; }
            if (kw == "ALTER" && second == "TABLE" && t.Count > 4 && t[3].Is("ADD") && t[4].Is("CONSTRAINT"))
            {
                // SQLite adds no constraint with ALTER TABLE: the table is rebuilt with it
                try { SqliteSchema.Rebuild(conn, t[2].Text, Translator.ToSqlite(t.Skip(4).ToList(), IsText, rowcount)); }
                catch (SqliteException e) { throw Translate(e); }
                results.Add(new Result()); return;
            }

            var triggers = new List<string>();
            string sqlite = Translator.ToSqlite(t, IsText, rowcount, triggers);
            if (sqlite.IndexOf("sys_databases", StringComparison.OrdinalIgnoreCase) >= 0 || sqlite.IndexOf("sys_master_files", StringComparison.OrdinalIgnoreCase) >= 0)
                RefreshSysTables();
            if (sqlite.IndexOf("sys_objects", StringComparison.OrdinalIgnoreCase) >= 0 || sqlite.IndexOf("sys_foreign_keys", StringComparison.OrdinalIgnoreCase) >= 0)
                RefreshSysObjects();
            var r = Query(sqlite, prms);
            foreach (var tr in triggers) Run(tr);
            if (kw == "CREATE" || kw == "ALTER" || kw == "DROP") textColumns = null;
            if (r.Cols != null) rowcount = r.Rows.Count;
            else rowcount = Math.Max(0, r.Count);
            if (r.Cols == null && !(kw == "INSERT" || kw == "UPDATE" || kw == "DELETE" || kw == "TRUNCATE")) r.Count = -1;
            results.Add(r);
        }

        static readonly Regex ParamRx = new Regex(@"@[A-Za-z0-9_#$@]+");

        public static object ToStorage(object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is Guid) return Translator.GuidText((Guid)v);
            if (v is DateTime) return Translator.DateText((DateTime)v);
            if (v is bool) return (bool)v ? 1L : 0L;
            // Decimal parameters are stored as double, so values past about 15 significant digits
            // lose precision, unlike SQL Server's exact decimal.
            if (v is decimal) return (double)(decimal)v;
            if (v is string) return Translator.CanonicalGuid((string)v);
            return v;
        }

        /// <summary>Runs one SQLite statement and reads back all its rows, typed as the table declares them.</summary>
        Result Query(string sql, IDictionary<string, object> prms)
        {
            try
            {
                using (var cmd = new SqliteCommand(sql, conn))
                {
                    if (prms != null)
                        foreach (Match m in ParamRx.Matches(sql))
                        {
                            object v;
                            if (!cmd.Parameters.Contains(m.Value) && prms.TryGetValue(m.Value, out v))
                                cmd.Parameters.Add(new SqliteParameter(m.Value, ToStorage(v)));
                        }
                    using (var rd = cmd.ExecuteReader())
                    {
                        if (rd.FieldCount == 0) return new Result { Count = rd.RecordsAffected };
                        var rows = new List<object[]>();
                        var decl = new string[rd.FieldCount];
                        while (rd.Read())
                        {
                            var row = new object[rd.FieldCount];
                            for (int i = 0; i < row.Length; i++)
                            {
                                if (rows.Count == 0) decl[i] = rd.GetDataTypeName(i);
                                try { row[i] = rd.GetValue(i); }
                                catch (Exception) { row[i] = RawValue(rd, i); }
                            }
                            rows.Add(row);
                        }
                        var cols = new List<Column>();
                        for (int i = 0; i < rd.FieldCount; i++)
                        {
                            if (rows.Count == 0) decl[i] = rd.GetDataTypeName(i);
                            cols.Add(TypeColumn(Regex.IsMatch(rd.GetName(i), @"^[\w$#@]+$") ? rd.GetName(i) : "", decl[i], rows, i));
                        }
                        return new Result { Cols = cols, Rows = rows };
                    }
                }
            }
            catch (SqliteException e) { throw Translate(e); }
        }

        static object RawValue(SqliteDataReader rd, int i)
        {
            try { return rd.GetString(i); } catch { }
            try { return rd.GetInt64(i); } catch { }
            try { return rd.GetDouble(i); } catch { }
            return null;
        }

        static SqlError Translate(SqliteException e)
        {
            var message = e.Message;
            var match = Regex.Match(message, @"no such table: (?:main\.)?(\S+)");
            if (match.Success) return new SqlError(208, "Invalid object name '" + match.Groups[1].Value + "'.");
            match = Regex.Match(message, @"(?:no such column|has no column named):? (\S+)");
            if (match.Success) return new SqlError(207, "Invalid column name '" + match.Groups[1].Value + "'.");
            if (message.Contains("UNIQUE constraint failed")) return new SqlError(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. (" + message.Replace("\r", " ").Replace("\n", " ") + ")");
            if (message.Contains("NOT NULL constraint failed")) return new SqlError(515, "Cannot insert the value NULL into column. (" + message.Replace("\r", " ").Replace("\n", " ") + ")");
            if (message.Contains("FOREIGN KEY constraint failed") || message.Contains("existing rows of")) return new SqlError(547, "The statement conflicted with a FOREIGN KEY constraint. (" + message.Replace("\r", " ").Replace("\n", " ") + ")");
            // The message for error 2714 does not name the object, as SQL Server's does; it
            // carries the SQLite text in brackets instead.
            if (message.Contains("already exists")) return new SqlError(2714, "There is already an object named in the database. (" + message.Replace("\r", " ").Replace("\n", " ") + ")");
            return new SqlError(102, "Incorrect syntax or statement the stand-in cannot run: " + message.Replace("\r", " ").Replace("\n", " "));
        }

        /// <summary>The column's type comes from its declared T-SQL type; an expression's from its values.</summary>
        static Column TypeColumn(string name, string decl, List<object[]> rows, int i)
        {
            var c = new Column { Name = name };
            string d = (decl ?? "").ToLowerInvariant();
            if (d.Contains("uniqueidentifier") || d.Contains("guid")) c.Type = ColType.Guid;
            else if (d.Contains("date") || d.Contains("time") && !d.Contains("timestamp")) c.Type = ColType.DateTime;
            else if (d == "bit" || d == "bool" || d == "boolean") c.Type = ColType.Bit;
            else if (d.Contains("bigint")) c.Type = ColType.BigInt;
            else if (d.Contains("smallint")) c.Type = ColType.SmallInt;
            else if (d.Contains("tinyint")) c.Type = ColType.TinyInt;
            else if (d == "int" || d == "integer") c.Type = ColType.Int;
            else if (d.Contains("float") || d.Contains("real") || d.Contains("double")) c.Type = ColType.Float;
            else if (d.Contains("money")) { c.Type = ColType.Decimal; c.Scale = 4; }
            else if (d.Contains("decimal") || d.Contains("numeric"))
            {
                c.Type = ColType.Decimal;
                var m = Regex.Match(d, @"\(\s*(\d+)\s*(?:,\s*(\d+))?\s*\)");
                // Precision is always reported as 38, whatever the declaration says, where SQL
                // Server reports the declared precision; the scale does follow the declaration.
                if (m.Success) { c.Precision = 38; c.Scale = m.Groups[2].Success ? byte.Parse(m.Groups[2].Value) : (byte)0; }
            }
            else if (d.Contains("char") || d.Contains("text") || d.Contains("xml")) c.Type = ColType.NVarChar;
            else if (d.Contains("binary") || d.Contains("image") || d.Contains("blob") || d.Contains("timestamp")) c.Type = ColType.VarBinary;
            else
            {
                // expression: from the values
                var vals = rows.Select(r => r[i]).Where(v => v != null && !(v is DBNull)).ToList();
                if (vals.Count == 0) c.Type = ColType.NVarChar;
                else if (vals.All(v => v is long || v is int)) c.Type = vals.All(v => Convert.ToInt64(v) >= int.MinValue && Convert.ToInt64(v) <= int.MaxValue) ? ColType.Int : ColType.BigInt;
                else if (vals.All(v => v is long || v is int || v is double)) c.Type = ColType.Float;
                else if (vals.All(v => v is byte[])) c.Type = ColType.VarBinary;
                else if (vals.All(v => v is DateTime)) c.Type = ColType.DateTime;
                else if (vals.All(v => v is Guid)) c.Type = ColType.Guid;
                else if (vals.All(v => v is bool)) c.Type = ColType.Bit;
                else c.Type = ColType.NVarChar;
            }
            if (d == "" && c.Type == ColType.NVarChar)
            {
                // text that holds a stored datetime or guid keeps its type (e.g. GETDATE(), MAX(data))
                var vals = rows.Select(r => r[i]).Where(v => v != null && !(v is DBNull)).ToList();
                if (vals.Count > 0 && vals.All(v => v is string && Regex.IsMatch((string)v, @"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$"))) c.Type = ColType.DateTime;
            }
            for (int r = 0; r < rows.Count; r++)
            {
                object v;
                if (!Coerce(c, rows[r][i], out v))
                {
                    c.Type = ColType.NVarChar;
                    for (int q = 0; q < rows.Count; q++) rows[q][i] = AsText(rows[q][i]);
                    return c;
                }
                rows[r][i] = v;
            }
            return c;
        }

        static object AsText(object v)
        {
            if (v == null || v is DBNull) return null;
            if (v is DateTime) return Translator.DateText((DateTime)v);
            if (v is Guid) return Translator.GuidText((Guid)v);
            if (v is byte[]) return Encoding.UTF8.GetString((byte[])v);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        static readonly string[] DateFormats = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss" };

        static bool Coerce(Column c, object v, out object r)
        {
            r = null;
            if (v == null || v is DBNull) return true;
            try
            {
                switch (c.Type)
                {
                    case ColType.Guid:
                        if (v is Guid) { r = v; return true; }
                        if (v is byte[] && ((byte[])v).Length == 16) { r = new Guid((byte[])v); return true; }
                        Guid g; if (v is string && Guid.TryParse((string)v, out g)) { r = g; return true; }
                        return false;
                    case ColType.DateTime:
                        if (v is DateTime) { r = v; return true; }
                        DateTime d; if (v is string && DateTime.TryParseExact((string)v, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) { r = d; return true; }
                        return false;
                    case ColType.Bit:
                        if (v is bool) { r = v; return true; }
                        if (v is string) { var s = ((string)v).Trim().ToLowerInvariant(); if (s == "true" || s == "1") r = true; else if (s == "false" || s == "0") r = false; else return false; return true; }
                        r = Convert.ToDouble(v, CultureInfo.InvariantCulture) != 0; return true;
                    case ColType.Int: case ColType.BigInt: case ColType.SmallInt: case ColType.TinyInt:
                        {
                            if (v is string || v is byte[] || v is DateTime || v is Guid) return false;
                            var dv = Convert.ToDouble(v, CultureInfo.InvariantCulture);
                            if (dv != Math.Floor(dv)) return false;
                            long l = Convert.ToInt64(v, CultureInfo.InvariantCulture);
                            if (c.Type == ColType.Int && (l < int.MinValue || l > int.MaxValue)) c.Type = ColType.BigInt;
                            if (c.Type == ColType.SmallInt && (l < short.MinValue || l > short.MaxValue)) return false;
                            if (c.Type == ColType.TinyInt && (l < 0 || l > 255)) return false;
                            r = l; return true;
                        }
                    case ColType.Float:
                        if (v is string || v is byte[] || v is DateTime || v is Guid) return false;
                        r = Convert.ToDouble(v, CultureInfo.InvariantCulture); return true;
                    case ColType.Decimal:
                        if (v is byte[] || v is DateTime || v is Guid) return false;
                        r = Convert.ToDecimal(v, CultureInfo.InvariantCulture); return true;
                    case ColType.NVarChar: r = AsText(v); return true;
                    case ColType.VarBinary:
                        if (v is byte[]) { r = v; return true; }
                        if (v is string) { r = Encoding.UTF8.GetBytes((string)v); return true; }
                        return false;
                }
            }
            catch (Exception) { return false; }
            return false;
        }

        void RefreshSysTables()
        {
            Run("DELETE FROM sys_databases"); Run("DELETE FROM sys_master_files");
            // database_id is numbered from 5 in the order the server lists the databases, and
            // compatibility level, state and file layout are fixed values; SQL Server keeps each
            // database's own id and settings.
            int id = 4;
            foreach (var name in server.List())
            {
                id++;
                var fi = new FileInfo(server.PathOf(name));
                using (var c = new SqliteCommand("INSERT INTO sys_databases VALUES (@n, @id, @d, 150, 'ONLINE')", conn))
                {
                    c.Parameters.Add(new SqliteParameter("@n", name)); c.Parameters.Add(new SqliteParameter("@id", id));
                    c.Parameters.Add(new SqliteParameter("@d", Translator.DateText(fi.CreationTime)));
                    c.ExecuteNonQuery();
                }
                using (var c = new SqliteCommand("INSERT INTO sys_master_files VALUES (@id, 1, 0, 'ROWS', @n, @p, @s, 0)", conn))
                {
                    c.Parameters.Add(new SqliteParameter("@n", name)); c.Parameters.Add(new SqliteParameter("@id", id));
                    c.Parameters.Add(new SqliteParameter("@p", fi.FullName)); c.Parameters.Add(new SqliteParameter("@s", (fi.Length + 8191) / 8192));
                    c.ExecuteNonQuery();
                }
            }
        }

        /// <summary>sys.objects (the tables and their foreign keys) and sys.foreign_keys, from the
        /// constraints written in each table's definition; OBJECT_ID reads sys.objects.</summary>
        void RefreshSysObjects()
        {
            // Object ids are handed out afresh on each refresh, starting again from 1 in table
            // order, so an OBJECT_ID value may change between statements once tables are added or
            // dropped, unlike SQL Server's stable ids.
            Run("DELETE FROM sys_objects"); Run("DELETE FROM sys_foreign_keys");
            Run("INSERT INTO sys_objects (name, type) SELECT name, 'U' FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND substr(name,1,2) <> '__'");
            foreach (var row in SqliteSchema.Rows(conn, "SELECT name, sql FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'"))
                foreach (Match m in SqliteSchema.ForeignKeyRx.Matches(row[1].ToString()))
                {
                    SqliteSchema.Run(conn, "INSERT INTO sys_objects (name, type) VALUES (@v0, 'F')", SqliteSchema.Unquote(m.Groups[1].Value));
                    SqliteSchema.Run(conn, "INSERT INTO sys_foreign_keys SELECT @v0, last_insert_rowid(), (SELECT object_id FROM sys_objects WHERE name = @v1 AND type = 'U'), " +
                        "(SELECT object_id FROM sys_objects WHERE name = @v2 AND type = 'U')", SqliteSchema.Unquote(m.Groups[1].Value), row[0], SqliteSchema.Unquote(m.Groups[2].Value));
                }
        }

        /// <summary>EXEC name args: the system procedures the callers use.</summary>
        public Result Procedure(List<Tok> t, IDictionary<string, object> prms)
        {
            var name = new StringBuilder();
            int p = 0;
            while (p < t.Count && (t[p].Kind == TokKind.Word || t[p].Kind == TokKind.Ident || t[p].IsSym("."))) name.Append(t[p++].Text);
            string proc = name.ToString().ToLowerInvariant();
            if (proc.StartsWith("sys.")) proc = proc.Substring(4);
            if (proc.StartsWith("dbo.")) proc = proc.Substring(4);
            var args = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            var positional = new List<object>();
            while (p < t.Count)
            {
                if (t[p].IsSym(",")) { p++; continue; }
                string key = null;
                if (t[p].Kind == TokKind.Var && p + 1 < t.Count && t[p + 1].IsSym("=")) { key = t[p].Text; p += 2; }
                var k = t[p++];
                object v = k.Kind == TokKind.Str ? k.Text : k.Kind == TokKind.Num ? (object)double.Parse(k.Text, CultureInfo.InvariantCulture) : k.Is("NULL") ? null : k.Kind == TokKind.Var && prms != null && prms.ContainsKey(k.Text) ? prms[k.Text] : (object)k.Text;
                if (key != null) args[key] = v; else positional.Add(v);
            }
            Func<string, int, string> arg = (n, i) => args.ContainsKey(n) ? Convert.ToString(args[n]) : i < positional.Count ? Convert.ToString(positional[i]) : null;
            switch (proc)
            {
                case "sp_databases":
                    {
                        var cols = new List<Column> { new Column { Name = "DATABASE_NAME", Type = ColType.NVarChar }, new Column { Name = "DATABASE_SIZE", Type = ColType.Int }, new Column { Name = "REMARKS", Type = ColType.NVarChar } };
                        var rows = server.List().Select(n => new object[] { n, (new FileInfo(server.PathOf(n)).Length + 1023) / 1024, null }).ToList();
                        return new Result { Cols = cols, Rows = rows };
                    }
                case "sp_tables":
                    {
                        // Only user tables and views are listed, all with owner dbo, while SQL
                        // Server's sp_tables also lists the system views.
                        var r = Query("SELECT " + Translator.Quote(Database) + " AS TABLE_QUALIFIER, 'dbo' AS TABLE_OWNER, table_name AS TABLE_NAME, CASE table_type WHEN 'VIEW' THEN 'VIEW' ELSE 'TABLE' END AS TABLE_TYPE, NULL AS REMARKS FROM information_schema_tables ORDER BY 4, 3", null);
                        r.Cols[4].Type = ColType.NVarChar;
                        return r;
                    }
                case "sp_addextendedproperty":
                case "sp_updateextendedproperty":
                case "sp_dropextendedproperty":
                    {
                        // Properties are told apart only by object name and property name: the
                        // level 0 arguments and any level 2 column name are ignored, so a column's
                        // property collides with its table's property of the same name, which SQL
                        // Server keeps apart.
                        var ps = new Dictionary<string, object> { { "@t", arg("@level1type", 4) }, { "@o", arg("@level1name", 5) }, { "@n", arg("@name", 0) }, { "@v", arg("@value", 1) } };
                        if (proc == "sp_addextendedproperty")
                        {
                            if (Convert.ToInt64(Query("SELECT COUNT(*) FROM __extended_properties WHERE objname = @o AND name = @n", ps).Rows[0][0]) > 0)
                                throw new SqlError(15233, "Property cannot be added. Property '" + ps["@n"] + "' already exists for 'dbo." + ps["@o"] + "'.");
                            return Query("INSERT INTO __extended_properties (objtype, objname, name, value) VALUES (@t, @o, @n, @v)", ps);
                        }
                        var r = Query(proc == "sp_updateextendedproperty" ? "UPDATE __extended_properties SET value = @v WHERE objname = @o AND name = @n" : "DELETE FROM __extended_properties WHERE objname = @o AND name = @n", ps);
                        if (r.Count == 0) throw new SqlError(15217, "Property cannot be updated or deleted. Property '" + ps["@n"] + "' does not exist for 'dbo." + ps["@o"] + "'.");
                        return r;
                    }
            }
            throw new SqlError(2812, "Could not find stored procedure '" + name + "'.");
        }

        public void Dispose() { if (conn != null) conn.Dispose(); conn = null; }
    }
}
