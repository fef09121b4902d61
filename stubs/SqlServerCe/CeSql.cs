// Stand-in for SQL Server Compact 3.5's query processor: rewrites the SQL CE statements that the
// callers send (002's document queries, 011's catalog queries and schema changes, System.Data.Linq's
// CREATE TABLE and foreign keys) into SQLite's dialect. Covered: [quoted] names, N'' literals,
// TOP (n), '+' joining strings, IDENTITY columns, text columns compared without case (SQL CE's
// default collation), INFORMATION_SCHEMA.TABLES/COLUMNS/REFERENTIAL_CONSTRAINTS, and the ALTER
// TABLE forms SQLite lacks (ADD CONSTRAINT ... FOREIGN KEY, ADD of a NOT NULL or key column), done
// by rebuilding the table. The tokenizer and the rebuild are the SQL Server stand-in's (stubs/SqlServer).
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;
using static SqlServerStandIn.Translator;
using static SqlServerStandIn.SqliteSchema;
using Kind = SqlServerStandIn.TokKind;
using Tok = SqlServerStandIn.Tok;

namespace System.Data.SqlServerCe
{
    internal static class CeSql
    {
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
                int typeEnd = c.Count > 2 && c[2].IsSym("(") ? Close(c, 2) : 1;
                c.RemoveRange(1, typeEnd);
                c.Insert(1, new Tok(Kind.Word, "INTEGER", true));
            }
            string type = c[1].Text.ToLowerInvariant();
            if (type.Contains("char") || type.Contains("text"))
            {
                int at = c.Count > 2 && c[2].IsSym("(") ? Close(c, 2) + 1 : 2;
                c.InsertRange(at, new[] { new Tok(Kind.Word, "COLLATE", true), new Tok(Kind.Word, "NOCASE", true) });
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
                else if (k.Kind == Kind.Ident) text = QuoteName(k.Text);
                else if (k.IsSym("+") && ((i > 0 && t[i - 1].Kind == Kind.Str) || (i + 1 < t.Count && t[i + 1].Kind == Kind.Str))) text = "||";
                if (sb.Length > 0 && (k.SpaceBefore || k.Kind == Kind.Word)) sb.Append(' ');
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
                var cols = Args(t, open + 1, close).Select(ColumnDef).ToList();
                var body = new List<Tok>();
                foreach (var c in cols) { if (body.Count > 0) body.Add(new Tok(Kind.Sym, ",", false)); body.AddRange(c); }
                t = t.Take(open + 1).Concat(body).Concat(t.Skip(close)).ToList();
            }
            if (t.Any(x => x.Is("INFORMATION_SCHEMA"))) FillCatalog(conn);
            return Render(t);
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
    }
}
