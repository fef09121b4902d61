// Stand-in for the SQL Server instance (not SQL Server), shared with the SQL Server Compact
// stand-in (stubs/SqlServerCe): the foreign keys written in the tables' definitions, and the
// changes of a table's definition that SQLite's ALTER TABLE can't make, done by rebuilding it.
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    public static class SqliteSchema
    {
        public static readonly Regex ForeignKeyRx = new Regex(@"CONSTRAINT\s+(""[^""]+""|\S+)\s+FOREIGN\s+KEY\s*\([^)]*\)\s*REFERENCES\s+(""[^""]+""|[^\s(]+)", RegexOptions.IgnoreCase);

        public static string Unquote(string s) { return s.Length > 1 && s[0] == '"' ? s.Substring(1, s.Length - 2).Replace("\"\"", "\"") : s; }
        public static string QuoteName(string s) { return "\"" + s.Replace("\"", "\"\"") + "\""; }

        public static int Run(SqliteConnection conn, string sql, params object[] values)
        {
            using (var c = new SqliteCommand(sql, conn))
            {
                for (int i = 0; i < values.Length; i++) c.Parameters.Add(new SqliteParameter("@v" + i, values[i]));
                return c.ExecuteNonQuery();
            }
        }

        public static List<object[]> Rows(SqliteConnection conn, string sql, params object[] values)
        {
            var r = new List<object[]>();
            using (var c = new SqliteCommand(sql, conn))
            {
                for (int i = 0; i < values.Length; i++) c.Parameters.Add(new SqliteParameter("@v" + i, values[i]));
                using (var rd = c.ExecuteReader())
                    while (rd.Read()) { var row = new object[rd.FieldCount]; rd.GetValues(row); r.Add(row); }
            }
            return r;
        }

        static readonly Regex CreateNameRx = new Regex(@"^\s*CREATE\s+TABLE\s+(""[^""]+""|\[[^\]]+\]|[^\s(]+)", RegexOptions.IgnoreCase);

        static readonly Regex TableConstraintRx = new Regex(@"^\s*(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK)\b", RegexOptions.IgnoreCase);

        /// <summary>Where an addition goes in a table's definition: a table constraint at the end, a
        /// column after the last column definition, before the first table constraint (SQLite takes
        /// no column after a constraint). Commas are counted outside quotes and parentheses.</summary>
        static int InsertionPoint(string sql, bool constraint)
        {
            int close = sql.LastIndexOf(')');
            if (constraint) return close;
            int open = sql.IndexOf('('), depth = 0, start = open + 1;
            char quote = '\0';
            for (int i = open + 1; i <= close; i++)
            {
                char ch = i == close ? ',' : sql[i]; // the last element ends at the closing parenthesis
                if (quote != '\0') { if (ch == quote) quote = '\0'; continue; }
                if (ch == '\'' || ch == '"' || ch == '`') quote = ch;
                else if (ch == '[') quote = ']';
                else if (ch == '(') depth++;
                else if (ch == ')') depth--;
                else if (ch == ',' && depth == 0)
                {
                    if (TableConstraintRx.IsMatch(sql.Substring(start, i - start))) return start - 1;
                    start = i + 1;
                }
            }
            return close;
        }

        /// <summary>SQLite's way to change a table's definition: a new table with the definition,
        /// the rows copied, the old table dropped and the new one renamed, in one transaction with
        /// foreign keys checked at the end.</summary>
        public static void Rebuild(SqliteConnection conn, string table, string addition)
        {
            var def = Rows(conn, "SELECT name, sql FROM main.sqlite_master WHERE type = 'table' AND name = @v0 COLLATE NOCASE", table);
            if (def.Count == 0) throw new SqliteException("The specified table does not exist. [ " + table + " ]");
            table = def[0][0].ToString();
            string sql = def[0][1].ToString();
            int at = InsertionPoint(sql, TableConstraintRx.IsMatch(addition));
            string temp = "__rebuild_" + table;
            string created = CreateNameRx.Replace(sql.Substring(0, at), "CREATE TABLE " + QuoteName(temp)) + ", " + addition + sql.Substring(at);
            string columns = string.Join(", ", Rows(conn, "SELECT name FROM pragma_table_info(@v0)", table).Select(r => QuoteName(r[0].ToString())));
            var indexes = Rows(conn, "SELECT sql FROM main.sqlite_master WHERE type = 'index' AND tbl_name = @v0 AND sql IS NOT NULL", table);
            Run(conn, "PRAGMA foreign_keys = OFF");
            try
            {
                Run(conn, "BEGIN");
                try
                {
                    Run(conn, created);
                    Run(conn, "INSERT INTO " + QuoteName(temp) + " (" + columns + ") SELECT " + columns + " FROM " + QuoteName(table));
                    Run(conn, "DROP TABLE " + QuoteName(table));
                    Run(conn, "ALTER TABLE " + QuoteName(temp) + " RENAME TO " + QuoteName(table));
                    foreach (var ix in indexes) Run(conn, ix[0].ToString());
                    if (Rows(conn, "SELECT * FROM pragma_foreign_key_check(@v0)", table).Count > 0)
                        throw new SqliteException("The constraint cannot be created because existing rows of " + table + " break it: " + addition);
                    Run(conn, "COMMIT");
                }
                catch
                {
                    Run(conn, "ROLLBACK");
                    throw;
                }
            }
            finally
            {
                Run(conn, "PRAGMA foreign_keys = ON");
            }
        }
    }
}
