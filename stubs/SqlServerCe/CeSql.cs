// Stand-in for SQL Server Compact 3.5's query processor: rewrites the SQL CE statements that the
// callers send (002's document queries, 011's catalog queries and schema changes, System.Data.Linq's
// CREATE TABLE and foreign keys) into SQLite's dialect. Covered: [quoted] names, N'' literals,
// TOP (n), '+' joining strings, IDENTITY columns, text columns compared without case (SQL CE's
// default collation), INFORMATION_SCHEMA.TABLES/COLUMNS/REFERENTIAL_CONSTRAINTS, and the ALTER
// TABLE forms SQLite lacks (ADD CONSTRAINT ... FOREIGN KEY, ADD of a NOT NULL or key column), done
// by rebuilding the table.
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    internal static class CeSql
    {
        enum Kind { Word, Name, Str, Num, Param, Sym }

        sealed class Tok
        {
            public Kind Kind; public string Text; public bool Space;
            public bool Is(string w) { return Kind == Kind.Word && string.Equals(Text, w, StringComparison.OrdinalIgnoreCase); }
            public bool IsSym(string s) { return Kind == Kind.Sym && Text == s; }
        }

        static List<Tok> Tokenize(string sql)
        {
            var r = new List<Tok>();
            int i = 0, n = sql.Length; bool sp = false;
            while (i < n)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { sp = true; i++; continue; }
                int st = i;
                Kind k;
                string text;
                if ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'')
                {
                    var sb = new StringBuilder(); i++;
                    while (i < n) { if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; } sb.Append(sql[i++]); }
                    k = Kind.Str; text = sb.ToString();
                }
                else if (c == '[' || c == '"')
                {
                    char close = c == '[' ? ']' : '"';
                    int e = sql.IndexOf(close, i + 1); if (e < 0) e = n;
                    k = Kind.Name; text = sql.Substring(i + 1, e - i - 1); i = e + 1;
                }
                else if (char.IsDigit(c)) { while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++; k = Kind.Num; text = sql.Substring(st, i - st); }
                else if (c == '@') { i++; while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_')) i++; k = Kind.Param; text = sql.Substring(st, i - st); }
                else if (char.IsLetter(c) || c == '_') { while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_')) i++; k = Kind.Word; text = sql.Substring(st, i - st); }
                else
                {
                    string two = i + 1 < n ? sql.Substring(i, 2) : "";
                    if (two == "<>" || two == "<=" || two == ">=" || two == "!=") { i += 2; text = two; } else { i++; text = c.ToString(); }
                    k = Kind.Sym;
                }
                r.Add(new Tok { Kind = k, Text = text, Space = sp });
                sp = false;
            }
            return r;
        }

        static string Quote(string s) { return "'" + s.Replace("'", "''") + "'"; }
        static string QuoteName(string s) { return "\"" + s.Replace("\"", "\"\"") + "\""; }

        static int Close(List<Tok> t, int open)
        {
            int d = 0;
            for (int i = open; i < t.Count; i++) { if (t[i].IsSym("(")) d++; if (t[i].IsSym(")") && --d == 0) return i; }
            return t.Count - 1;
        }

        static List<List<Tok>> SplitCommas(List<Tok> t, int from, int to)
        {
            var r = new List<List<Tok>> { new List<Tok>() }; int d = 0;
            for (int i = from; i < to; i++)
            {
                if (t[i].IsSym("(")) d++; if (t[i].IsSym(")")) d--;
                if (d == 0 && t[i].IsSym(",")) { r.Add(new List<Tok>()); continue; }
                r[r.Count - 1].Add(t[i]);
            }
            return r;
        }

        /// <summary>A column definition in SQLite terms: IDENTITY makes an INTEGER (rowid) column,
        /// text types compare without case.</summary>
        static List<Tok> ColumnDef(List<Tok> c)
        {
            c = new List<Tok>(c);
            if (c.Count < 2 || c[0].Is("CONSTRAINT") || c[0].Is("PRIMARY") || c[0].Is("UNIQUE") || c[0].Is("FOREIGN")) return c;
            int id = c.FindIndex(x => x.Is("IDENTITY"));
            if (id >= 0)
            {
                int e = id + 1 < c.Count && c[id + 1].IsSym("(") ? Close(c, id + 1) : id;
                c.RemoveRange(id, e - id + 1);
                int te = c.Count > 2 && c[2].IsSym("(") ? Close(c, 2) : 1;
                c.RemoveRange(1, te);
                c.Insert(1, new Tok { Kind = Kind.Word, Text = "INTEGER", Space = true });
            }
            string type = c[1].Text.ToLowerInvariant();
            if (type.Contains("char") || type.Contains("text"))
            {
                int at = c.Count > 2 && c[2].IsSym("(") ? Close(c, 2) + 1 : 2;
                c.InsertRange(at, new[] { new Tok { Kind = Kind.Word, Text = "COLLATE", Space = true }, new Tok { Kind = Kind.Word, Text = "NOCASE", Space = true } });
            }
            return c;
        }

        static string Render(List<Tok> t)
        {
            var sb = new StringBuilder();
            string limit = null;
            int depth = 0;
            for (int i = 0; i < t.Count; i++)
            {
                var k = t[i];
                string text = k.Text;
                if (k.IsSym("(")) depth++;
                if (k.IsSym(")")) depth--;
                if (k.Is("TOP") && depth == 0 && i > 0 && t[i - 1].Is("SELECT") && limit == null)
                {
                    if (t[i + 1].IsSym("(")) { limit = t[i + 2].Text; i += 3; } else { limit = t[i + 1].Text; i++; }
                    continue;
                }
                if (k.Is("INFORMATION_SCHEMA") && i + 2 < t.Count && t[i + 1].IsSym("."))
                {
                    text = "INFORMATION_SCHEMA_" + t[i + 2].Text.ToUpperInvariant(); i += 2;
                }
                else if (k.Kind == Kind.Str) text = Quote(k.Text);
                else if (k.Kind == Kind.Name) text = QuoteName(k.Text);
                else if (k.IsSym("+") && ((i > 0 && t[i - 1].Kind == Kind.Str) || (i + 1 < t.Count && t[i + 1].Kind == Kind.Str))) text = "||";
                if (sb.Length > 0 && (k.Space || k.Kind == Kind.Word)) sb.Append(' ');
                sb.Append(text);
            }
            if (limit != null) sb.Append(" LIMIT " + limit);
            return sb.ToString();
        }

        /// <summary>The SQLite text of a statement; before a catalog query, the catalog tables are
        /// filled from the database's current schema.</summary>
        public static string Prepare(SqliteConnection conn, string sql)
        {
            var t = Tokenize(sql);
            if (t.Count > 2 && t[0].Is("CREATE") && t[1].Is("TABLE"))
            {
                int open = t.FindIndex(x => x.IsSym("("));
                int close = Close(t, open);
                var cols = SplitCommas(t, open + 1, close).Select(ColumnDef).ToList();
                var body = new List<Tok>();
                foreach (var c in cols) { if (body.Count > 0) body.Add(new Tok { Kind = Kind.Sym, Text = "," }); body.AddRange(c); }
                t = t.Take(open + 1).Concat(body).Concat(t.Skip(close)).ToList();
            }
            if (t.Any(x => x.Is("INFORMATION_SCHEMA"))) FillCatalog(conn);
            return Render(t);
        }

        static readonly Regex ForeignKeyRx = new Regex(@"CONSTRAINT\s+(""[^""]+""|\S+)\s+FOREIGN\s+KEY\s*\([^)]*\)\s*REFERENCES\s+(""[^""]+""|[^\s(]+)", RegexOptions.IgnoreCase);

        static string Unquote(string s) { return s.Length > 1 && s[0] == '"' ? s.Substring(1, s.Length - 2).Replace("\"\"", "\"") : s; }

        static void Run(SqliteConnection conn, string sql, params object[] values)
        {
            using (var c = new SqliteCommand(sql, conn))
            {
                for (int i = 0; i < values.Length; i++) c.Parameters.Add(new SqliteParameter("@v" + i, values[i]));
                c.ExecuteNonQuery();
            }
        }

        static List<object[]> Rows(SqliteConnection conn, string sql, params object[] values)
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

        /// <summary>INFORMATION_SCHEMA as SQL CE names its columns, from sqlite_master, the columns'
        /// table_info and the constraint names written in each table's definition.</summary>
        static void FillCatalog(SqliteConnection conn)
        {
            Run(conn, "DROP TABLE IF EXISTS temp.INFORMATION_SCHEMA_TABLES");
            Run(conn, "DROP TABLE IF EXISTS temp.INFORMATION_SCHEMA_COLUMNS");
            Run(conn, "DROP TABLE IF EXISTS temp.INFORMATION_SCHEMA_REFERENTIAL_CONSTRAINTS");
            Run(conn, "CREATE TEMP TABLE INFORMATION_SCHEMA_TABLES (TABLE_NAME nvarchar COLLATE NOCASE, TABLE_TYPE nvarchar)");
            Run(conn, "CREATE TEMP TABLE INFORMATION_SCHEMA_COLUMNS (TABLE_NAME nvarchar COLLATE NOCASE, COLUMN_NAME nvarchar COLLATE NOCASE, ORDINAL_POSITION int, IS_NULLABLE nvarchar, DATA_TYPE nvarchar)");
            Run(conn, "CREATE TEMP TABLE INFORMATION_SCHEMA_REFERENTIAL_CONSTRAINTS (CONSTRAINT_NAME nvarchar COLLATE NOCASE, CONSTRAINT_TABLE_NAME nvarchar COLLATE NOCASE, UNIQUE_CONSTRAINT_TABLE_NAME nvarchar COLLATE NOCASE)");
            Run(conn, "INSERT INTO temp.INFORMATION_SCHEMA_TABLES SELECT name, 'TABLE' FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'");
            Run(conn, "INSERT INTO temp.INFORMATION_SCHEMA_COLUMNS SELECT m.name, p.name, p.cid + 1, CASE WHEN p.\"notnull\" THEN 'NO' ELSE 'YES' END, lower(p.type) " +
                "FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite%'");
            foreach (var row in Rows(conn, "SELECT name, sql FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'"))
                foreach (Match m in ForeignKeyRx.Matches(row[1].ToString()))
                    Run(conn, "INSERT INTO temp.INFORMATION_SCHEMA_REFERENTIAL_CONSTRAINTS VALUES (@v0, @v1, @v2)", Unquote(m.Groups[1].Value), row[0], Unquote(m.Groups[2].Value));
        }

        /// <summary>ALTER TABLE t ADD CONSTRAINT ... and ALTER TABLE t ADD of a column SQLite can't add
        /// in place (NOT NULL without default, PRIMARY KEY, UNIQUE): the table is rebuilt with the
        /// addition and its rows copied, which fails as SQL CE fails when existing rows break the new
        /// column or key.</summary>
        public static bool TryAlterTable(SqliteConnection conn, string sql, out int result)
        {
            result = 0;
            if (conn == null) return false;
            var t = Tokenize(sql);
            if (t.Count < 5 || !t[0].Is("ALTER") || !t[1].Is("TABLE") || !t[3].Is("ADD")) return false;
            var addition = t.Skip(4).ToList();
            bool constraint = addition[0].Is("CONSTRAINT");
            if (!constraint)
            {
                addition = ColumnDef(addition);
                bool notNull = addition.Where((x, i) => x.Is("NOT") && i + 1 < addition.Count && addition[i + 1].Is("NULL")).Any() && !addition.Any(x => x.Is("DEFAULT"));
                if (!notNull && !addition.Any(x => x.Is("PRIMARY") || x.Is("UNIQUE")))
                {
                    result = Run(conn, "ALTER TABLE " + QuoteName(t[2].Text) + " ADD COLUMN " + Render(addition));
                    return true;
                }
            }
            Rebuild(conn, t[2].Text, Render(addition));
            return true;
        }

        static int Run(SqliteConnection conn, string sql)
        {
            using (var c = new SqliteCommand(sql, conn)) return c.ExecuteNonQuery();
        }

        static readonly Regex CreateNameRx = new Regex(@"^\s*CREATE\s+TABLE\s+(""[^""]+""|\[[^\]]+\]|[^\s(]+)", RegexOptions.IgnoreCase);

        /// <summary>SQLite's way to change a table's definition: a new table with the definition,
        /// the rows copied, the old table dropped and the new one renamed, in one transaction with
        /// foreign keys checked at the end.</summary>
        static void Rebuild(SqliteConnection conn, string table, string addition)
        {
            var def = Rows(conn, "SELECT name, sql FROM main.sqlite_master WHERE type = 'table' AND name = @v0 COLLATE NOCASE", table);
            if (def.Count == 0) throw new SqliteException("The specified table does not exist. [ " + table + " ]");
            table = def[0][0].ToString();
            string sql = def[0][1].ToString();
            int close = sql.LastIndexOf(')');
            string temp = "__rebuild_" + table;
            string created = CreateNameRx.Replace(sql.Substring(0, close), "CREATE TABLE " + QuoteName(temp)) + ", " + addition + sql.Substring(close);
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
