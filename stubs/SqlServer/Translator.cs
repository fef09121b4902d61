// Stand-in for the SQL Server instance (not SQL Server): splits a T-SQL batch into statements
// (IF/ELSE, BEGIN...END, BEGIN/COMMIT TRANSACTION) and rewrites each statement into SQLite's
// dialect, covering only the T-SQL that the callers send.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn
{
    public enum TokKind { Word, Ident, Str, Num, Var, Sym }

    public class Tok
    {
        public TokKind Kind; public string Text;
        public bool SpaceBefore;
        public Tok(TokKind k, string t, bool sp) { Kind = k; Text = t; SpaceBefore = sp; }
        public bool Is(string w) { return Kind == TokKind.Word && string.Equals(Text, w, StringComparison.OrdinalIgnoreCase); }
        public bool IsSym(string s) { return Kind == TokKind.Sym && Text == s; }
        public override string ToString() { return Text; }
    }

    /// <summary>A statement of a batch: a simple statement, an IF, or a BEGIN...END block.</summary>
    public class Stmt
    {
        public List<Tok> Toks = new List<Tok>();   // simple statement, or IF condition
        public Stmt Then, Else;                      // IF
        public List<Stmt> Block;                     // BEGIN ... END
        public bool IsIf { get { return Then != null; } }
        public string Keyword { get { return Toks.Count > 0 ? Toks[0].Text.ToUpperInvariant() : ""; } }
    }

    public static class Translator
    {
        public static List<Tok> Tokenize(string sql)
        {
            var r = new List<Tok>();
            int i = 0, n = sql.Length;
            bool sp = false;
            while (i < n)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { sp = true; i++; continue; }
                if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; sp = true; continue; }
                if (c == '/' && i + 1 < n && sql[i + 1] == '*') { int e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? n : e + 2; sp = true; continue; }
                int st = i;
                if ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'')
                {
                    var sb = new StringBuilder(); i++;
                    while (i < n) { if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; } sb.Append(sql[i++]); }
                    r.Add(new Tok(TokKind.Str, sb.ToString(), sp));
                }
                else if (c == '[') { int e = i + 1; var sb = new StringBuilder(); while (e < n) { if (sql[e] == ']') { if (e + 1 < n && sql[e + 1] == ']') { sb.Append(']'); e += 2; continue; } break; } sb.Append(sql[e++]); } i = e + 1; r.Add(new Tok(TokKind.Ident, sb.ToString(), sp)); }
                else if (c == '"') { int e = sql.IndexOf('"', i + 1); if (e < 0) e = n; r.Add(new Tok(TokKind.Ident, sql.Substring(i + 1, e - i - 1), sp)); i = e + 1; }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
                {
                    while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    if (i < n && (sql[i] == 'e' || sql[i] == 'E') && i + 1 < n && (char.IsDigit(sql[i + 1]) || sql[i + 1] == '-' || sql[i + 1] == '+')) { i += 2; while (i < n && char.IsDigit(sql[i])) i++; }
                    r.Add(new Tok(TokKind.Num, sql.Substring(st, i - st), sp));
                }
                else if (c == '@') { i++; while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++; r.Add(new Tok(TokKind.Var, sql.Substring(st, i - st), sp)); }
                else if (char.IsLetter(c) || c == '_' || c == '#') { while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '$' || sql[i] == '#')) i++; r.Add(new Tok(TokKind.Word, sql.Substring(st, i - st), sp)); }
                else
                {
                    string two = i + 1 < n ? sql.Substring(i, 2) : "";
                    if (two == "<>" || two == "<=" || two == ">=" || two == "!=" || two == "||") { r.Add(new Tok(TokKind.Sym, two, sp)); i += 2; }
                    else { r.Add(new Tok(TokKind.Sym, c.ToString(), sp)); i++; }
                }
                sp = false;
            }
            return r;
        }

        static readonly HashSet<string> Starters = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "SELECT", "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "BEGIN", "END", "COMMIT", "ROLLBACK", "SET", "USE", "EXEC", "EXECUTE",
          "CREATE", "ALTER", "DROP", "DECLARE", "PRINT", "TRUNCATE", "GO", "WHILE", "RETURN" };

        /// <summary>Splits a batch into statements; a batch without EXEC whose first word is a procedure name is an EXEC.</summary>
        public static List<Stmt> Parse(List<Tok> toks)
        {
            int p = 0; var r = new List<Stmt>();
            while (p < toks.Count)
            {
                if (toks[p].IsSym(";")) { p++; continue; }
                // GO is skipped as a separator here, whereas SQL Server itself rejects GO, which
                // only client tools treat as a batch separator.
                if (toks[p].Is("GO")) { p++; continue; }
                r.Add(ParseStmt(toks, ref p));
            }
            if (r.Count > 0 && r[0].Toks.Count > 0 && !r[0].IsIf && r[0].Block == null && r[0].Toks[0].Kind == TokKind.Word && !Starters.Contains(r[0].Toks[0].Text) && !r[0].Toks[0].Is("WITH"))
                r[0].Toks.Insert(0, new Tok(TokKind.Word, "EXEC", false));
            return r;
        }

        static Stmt ParseStmt(List<Tok> t, ref int p)
        {
            var s = new Stmt();
            if (t[p].Is("IF"))
            {
                p++;
                s.Toks = Collect(t, ref p, true);
                while (p < t.Count && t[p].IsSym(";")) p++;
                s.Then = p < t.Count ? ParseStmt(t, ref p) : new Stmt();
                int q = p; while (q < t.Count && t[q].IsSym(";")) q++;
                if (q < t.Count && t[q].Is("ELSE")) { p = q + 1; s.Else = ParseStmt(t, ref p); }
                return s;
            }
            if (t[p].Is("BEGIN") && !(p + 1 < t.Count && (t[p + 1].Is("TRAN") || t[p + 1].Is("TRANSACTION"))))
            {
                p++; s.Block = new List<Stmt>();
                while (p < t.Count && !t[p].Is("END")) { if (t[p].IsSym(";")) { p++; continue; } s.Block.Add(ParseStmt(t, ref p)); }
                p++;
                return s;
            }
            s.Toks = Collect(t, ref p, false);
            return s;
        }

        /// <summary>Takes tokens up to the start of the next statement at parenthesis depth 0.</summary>
        static List<Tok> Collect(List<Tok> t, ref int p, bool condition)
        {
            var r = new List<Tok>();
            int depth = 0, cases = 0;
            string first = condition ? "IF" : t[p].Text.ToUpperInvariant();
            bool setSeen = false, valuesSeen = false;
            while (p < t.Count)
            {
                var k = t[p];
                if (depth == 0 && k.IsSym(";")) break;
                if (depth == 0 && r.Count > 0 && k.Kind == TokKind.Word && Starters.Contains(k.Text) && cases == 0)
                {
                    string w = k.Text.ToUpperInvariant();
                    var prev = r[r.Count - 1];
                    bool cont = false;
                    if (w == "SET" && first == "UPDATE" && !setSeen) { cont = true; setSeen = true; }
                    else if (w == "SELECT" && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || prev.Is("AS") || (first == "INSERT" && !valuesSeen))) cont = true;
                    else if (first == "BEGIN" || first == "COMMIT" || first == "ROLLBACK") cont = r.Count == 1 && (w == "TRAN" || w == "TRANSACTION");
                    else if ((w == "SET" || w == "DROP") && first == "ALTER") cont = true;
                    else if ((first == "CREATE" || first == "ALTER" || first == "DROP") && (w == "SELECT" && prev.Is("AS"))) cont = true;
                    if (!cont) break;
                }
                if (k.IsSym("(")) depth++;
                if (k.IsSym(")")) depth--;
                if (k.Is("CASE")) cases++;
                if (k.Is("END") && cases > 0) cases--;
                if (k.Is("VALUES")) valuesSeen = true;
                r.Add(k); p++;
            }
            return r;
        }

        static readonly Regex GuidRx = new Regex(@"^\{?([0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12})\}?$");
        static readonly string[] DateFormats = {
            "yyyyMMdd", "yyyyMMdd HH:mm", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFFFFFF",
            "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF" };

        /// <summary>The stored form of a datetime: text that sorts in time order.</summary>
        public static string DateText(DateTime d) { return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture); }
        public static string GuidText(Guid g) { return g.ToString("D"); }

        /// <summary>Guid and datetime literals are kept in one canonical text form so they compare as SQL Server compares them.</summary>
        public static string CanonicalGuid(string s)
        {
            var m = GuidRx.Match(s);
            return m.Success ? m.Groups[1].Value.ToLowerInvariant() : s;
        }

        public static string CanonicalLiteral(string s)
        {
            // Any string literal that parses as a GUID or as a date in these formats is rewritten,
            // even where it is meant as plain text, whereas SQL Server keeps literals unchanged
            // and converts them only on use.
            var m = GuidRx.Match(s);
            if (m.Success) return m.Groups[1].Value.ToLowerInvariant();
            if (s.Length >= 8 && s.Length <= 27 && char.IsDigit(s[0]))
            {
                DateTime d;
                if (DateTime.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out d) && d.Year >= 1753 && d.Year <= 2200)
                    return DateText(d);
            }
            return s;
        }

        public const string NowExpr = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')";
        public const string NewIdExpr = "lower(hex(randomblob(4))||'-'||hex(randomblob(2))||'-4'||substr(hex(randomblob(2)),2)||'-'||substr('89ab',1+(abs(random())%4),1)||substr(hex(randomblob(2)),2)||'-'||hex(randomblob(6)))";

        public static string Quote(string s) { return "'" + s.Replace("'", "''") + "'"; }

        /// <summary>Rewrites one statement's tokens into SQLite text. textColumns: names of the columns stored as text (for '+').</summary>
        public static string ToSqlite(List<Tok> src, Func<string, bool> isTextColumn, long rowcount, List<string> identityTriggers = null)
        {
            var t = new List<Tok>(src);
            // dbo. prefixes, table hints, COLLATE clauses, INSERT without INTO
            for (int i = 0; i < t.Count; i++)
            {
                if ((t[i].Is("dbo") || t[i].Kind == TokKind.Ident && t[i].Text.Equals("dbo", StringComparison.OrdinalIgnoreCase)) && i + 1 < t.Count && t[i + 1].IsSym("."))
                { bool dbBefore = i >= 2 && t[i - 1].IsSym("."); t.RemoveRange(i, 2); if (dbBefore) t.RemoveRange(i - 2, 2); i--; continue; }
                // COLLATE clauses and the NOLOCK, ROWLOCK and UPDLOCK hints are dropped without
                // effect, so SQLite's own comparison and locking apply.
                if (t[i].Is("WITH") && i + 2 < t.Count && t[i + 1].IsSym("(") && (t[i + 2].Is("NOLOCK") || t[i + 2].Is("ROWLOCK") || t[i + 2].Is("UPDLOCK")))
                { int e = t.FindIndex(i, x => x.IsSym(")")); t.RemoveRange(i, e - i + 1); i--; continue; }
                if (t[i].Is("COLLATE") && i + 1 < t.Count) { t.RemoveRange(i, 2); i--; continue; }
            }
            for (int i = 0; i + 2 < t.Count; i++)
                if (t[i].Is("EXISTS") && t[i + 1].IsSym("(") && t[i + 2].IsSym("(")) { int e = Close(t, i + 2); t.RemoveAt(e); t.RemoveAt(i + 2); }
            if (t.Count > 1 && t[0].Is("INSERT") && !t[1].Is("INTO")) t.Insert(1, new Tok(TokKind.Word, "INTO", true));
            if (t.Count > 1 && t[0].Is("TRUNCATE") && t[1].Is("TABLE")) { t[0] = new Tok(TokKind.Word, "DELETE", false); t[1] = new Tok(TokKind.Word, "FROM", true); }
            bool create = t.Count > 1 && t[0].Is("CREATE") && t[1].Is("TABLE");
            if (create) CreateTable(t, identityTriggers);
            if (t.Count > 1 && (t[0].Is("CREATE") || t[0].Is("DROP")) && (t[1].Is("NONCLUSTERED") || t[1].Is("CLUSTERED"))) t.RemoveAt(1);
            if (t.Count > 2 && t[0].Is("CREATE") && (t[2].Is("NONCLUSTERED") || t[2].Is("CLUSTERED"))) t.RemoveAt(2);

            // TOP n -> LIMIT n at the end of the same SELECT
            var sb = new StringBuilder();
            int depth = 0;
            var pendingLimit = new Stack<KeyValuePair<int, string>>();
            for (int i = 0; i < t.Count; i++)
            {
                var k = t[i];
                string outText = null;
                if (k.Is("TOP") && i > 0 && (t[i - 1].Is("SELECT") || t[i - 1].Is("DISTINCT")))
                {
                    string n;
                    if (t[i + 1].IsSym("(")) { n = t[i + 2].Text; i += 3; } else { n = t[i + 1].Text; i += 1; }
                    pendingLimit.Push(new KeyValuePair<int, string>(depth, n));
                    continue;
                }
                if (k.IsSym("(")) depth++;
                if (k.IsSym(")"))
                {
                    if (pendingLimit.Count > 0 && pendingLimit.Peek().Key == depth) sb.Append(" LIMIT " + pendingLimit.Pop().Value);
                    depth--;
                }
                switch (k.Kind)
                {
                    case TokKind.Ident: outText = "\"" + k.Text.Replace("\"", "\"\"") + "\""; break;
                    case TokKind.Str: outText = Quote(CanonicalLiteral(k.Text)); break;
                    case TokKind.Var:
                        // @@ERROR and @@TRANCOUNT always give 0 and @@VERSION a fixed text, unlike
                        // SQL Server, which reports the last error, the open transaction count and
                        // its own version.
                        if (k.Text.Equals("@@ROWCOUNT", StringComparison.OrdinalIgnoreCase)) outText = rowcount.ToString(CultureInfo.InvariantCulture);
                        else if (k.Text.Equals("@@ERROR", StringComparison.OrdinalIgnoreCase) || k.Text.Equals("@@TRANCOUNT", StringComparison.OrdinalIgnoreCase)) outText = "0";
                        else if (k.Text.Equals("@@VERSION", StringComparison.OrdinalIgnoreCase)) outText = "'SqlServerStandIn (SQLite " + "' || sqlite_version() || ')'";
                        else outText = k.Text;
                        break;
                    case TokKind.Sym:
                        // '+' is taken as concatenation from the tokens around it, not from the
                        // operand types as in SQL Server; when neither side looks textual by these
                        // rules, it stays numeric addition even if the values are strings at run
                        // time.
                        if (k.Text == "+" && IsConcat(t, i, isTextColumn)) outText = "||";
                        break;
                    case TokKind.Word:
                        {
                            // LEN becomes LENGTH, which counts the trailing spaces that SQL
                            // Server's LEN ignores, and DATALENGTH becomes LENGTH, which counts
                            // characters of text where SQL Server counts bytes.
                            bool call = i + 1 < t.Count && t[i + 1].IsSym("(");
                            string w = k.Text.ToUpperInvariant();
                            // GETDATE, CURRENT_TIMESTAMP and SYSDATETIME give local time to the
                            // millisecond as text, whereas SQL Server's datetime keeps
                            // 1/300-second steps and SYSDATETIME 100-nanosecond steps.
                            if (call && (w == "GETDATE" || w == "CURRENT_TIMESTAMP" || w == "SYSDATETIME") && t[i + 2].IsSym(")")) { outText = NowExpr; i += 2; if (create) outText = "(" + outText + ")"; }
                            else if (call && w == "NEWID" && t[i + 2].IsSym(")")) { outText = NewIdExpr; i += 2; if (create) outText = "(" + outText + ")"; }
                            else if (call && w == "ISNULL") outText = "IFNULL";
                            else if (call && w == "LEN") outText = "LENGTH";
                            else if (call && w == "DATALENGTH") outText = "LENGTH";
                            else if (call && w == "SUBSTRING") outText = "SUBSTR";
                            else if (call && (w == "YEAR" || w == "MONTH" || w == "DAY"))
                            {
                                int e = Close(t, i + 1);
                                var inner = ToSqlite(t.GetRange(i + 2, e - i - 2), isTextColumn, rowcount);
                                outText = "CAST(strftime('" + (w == "YEAR" ? "%Y" : w == "MONTH" ? "%m" : "%d") + "'," + inner + ") AS INTEGER)";
                                i = e;
                            }
                            else if (call && (w == "LEFT" || w == "RIGHT" || w == "CHARINDEX" || w == "CONVERT" || w == "DATEADD" || w == "DATEDIFF"))
                            {
                                int e = Close(t, i + 1);
                                var args = Args(t, i + 2, e).Select(a => ToSqlite(a, isTextColumn, rowcount)).ToList();
                                var raw = Args(t, i + 2, e);
                                // A third start-position argument of CHARINDEX and a style
                                // argument of CONVERT are dropped here, while SQL Server applies
                                // both.
                                if (w == "LEFT") outText = "SUBSTR(" + args[0] + ",1," + args[1] + ")";
                                else if (w == "RIGHT") outText = "SUBSTR(" + args[0] + ",-(" + args[1] + "))";
                                else if (w == "CHARINDEX") outText = "INSTR(" + args[1] + "," + args[0] + ")";
                                else if (w == "CONVERT") outText = "CAST(" + args[1] + " AS " + args[0] + ")";
                                else if (w == "DATEADD")
                                {
                                    string unit = raw[0][0].Text.ToLowerInvariant();
                                    // Only the unit prefixes tested here are told apart; quarter,
                                    // millisecond and SQL Server's other units are not.
                                    string mod = unit.StartsWith("d") ? "days" : unit.StartsWith("mi") || unit == "n" ? "minutes" : unit.StartsWith("m") ? "months" : unit.StartsWith("y") ? "years" : unit.StartsWith("h") ? "hours" : unit.StartsWith("s") ? "seconds" : "days";
                                    string amount = unit.StartsWith("w") ? "(" + args[1] + ")*7" : args[1];
                                    outText = "strftime('%Y-%m-%d %H:%M:%f'," + args[2] + ",(" + amount + ")||' " + mod + "')";
                                }
                                else
                                {
                                    // DATEDIFF counts years, months, minutes and days here; any
                                    // other unit, hour and second included, gives a day count,
                                    // unlike SQL Server.
                                    string unit = raw[0][0].Text.ToLowerInvariant();
                                    string diff = "(julianday(date(" + args[2] + "))-julianday(date(" + args[1] + ")))";
                                    if (unit.StartsWith("y")) outText = "(CAST(strftime('%Y'," + args[2] + ") AS INTEGER)-CAST(strftime('%Y'," + args[1] + ") AS INTEGER))";
                                    else if (unit.StartsWith("mi") || unit == "n") outText = "CAST(round((julianday(" + args[2] + ")-julianday(" + args[1] + "))*1440) AS INTEGER)";
                                    else if (unit.StartsWith("m")) outText = "((CAST(strftime('%Y'," + args[2] + ") AS INTEGER)-CAST(strftime('%Y'," + args[1] + ") AS INTEGER))*12+CAST(strftime('%m'," + args[2] + ") AS INTEGER)-CAST(strftime('%m'," + args[1] + ") AS INTEGER))";
                                    else outText = "CAST(" + diff + " AS INTEGER)";
                                }
                                i = e;
                            }
                            else if (call && w == "OBJECT_ID")
                            {
                                int e = Close(t, i + 1);
                                outText = "(SELECT object_id FROM sys_objects WHERE name = " + ToSqlite(t.GetRange(i + 2, e - i - 2), isTextColumn, rowcount) + ")";
                                i = e;
                            }
                            else if (w == "INFORMATION_SCHEMA" && i + 2 < t.Count && t[i + 1].IsSym(".")) { outText = "information_schema_" + t[i + 2].Text.ToLowerInvariant(); i += 2; }
                            else if (w == "SYS" && i + 2 < t.Count && t[i + 1].IsSym(".")) { outText = "sys_" + t[i + 2].Text.ToLowerInvariant(); i += 2; }
                            else if (call && w == "FN_LISTEXTENDEDPROPERTY")
                            {
                                int e = Close(t, i + 1);
                                var raw = Args(t, i + 2, e);
                                Func<int, string> arg = j => raw.Count > j && raw[j].Count == 1 && raw[j][0].Kind == TokKind.Str ? Quote(raw[j][0].Text) : "NULL";
                                outText = "(SELECT objtype, objname, name, value FROM __extended_properties WHERE (" + arg(0) + " IS NULL OR name = " + arg(0) + ") AND objname = " + arg(4) + ")";
                                i = e;
                            }
                            else if (create && (w == "NVARCHAR" || w == "VARCHAR" || w == "VARBINARY") && i + 3 < t.Count && t[i + 1].IsSym("(") && t[i + 2].Is("MAX")) { outText = k.Text; i += 3; }
                            break;
                        }
                }
                if (sb.Length > 0 && (k.SpaceBefore || k.Kind == TokKind.Word || outText != null)) sb.Append(' ');
                sb.Append(outText ?? k.Text);
            }
            while (pendingLimit.Count > 0) sb.Append(" LIMIT " + pendingLimit.Pop().Value);
            return sb.ToString();
        }

        public static int Close(List<Tok> t, int open)
        {
            int d = 0;
            for (int i = open; i < t.Count; i++) { if (t[i].IsSym("(")) d++; if (t[i].IsSym(")") && --d == 0) return i; }
            return t.Count - 1;
        }

        public static List<List<Tok>> Args(List<Tok> t, int from, int to)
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

        static readonly HashSet<string> TextFunctions = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "CAST", "CONVERT", "LTRIM", "RTRIM", "UPPER", "LOWER", "SUBSTRING", "LEFT", "RIGHT", "REPLACE", "STR" };

        /// <summary>'+' joins strings when an operand is a string literal, a text column or a text function.</summary>
        static bool IsConcat(List<Tok> t, int i, Func<string, bool> isText)
        {
            Func<Tok, bool> textual = k => k.Kind == TokKind.Str || ((k.Kind == TokKind.Word || k.Kind == TokKind.Ident) && isText(k.Text));
            int j = i - 1;
            if (j >= 0 && t[j].IsSym(")"))
            {
                int d = 0;
                for (; j >= 0; j--) { if (t[j].IsSym(")")) d++; if (t[j].IsSym("(") && --d == 0) break; }
                if (j > 0 && t[j - 1].Kind == TokKind.Word && (TextFunctions.Contains(t[j - 1].Text) || ArgsTextual(t, j, textual))) return true;
            }
            else if (j >= 0 && textual(t[j])) return true;
            j = i + 1;
            while (j + 2 < t.Count && (t[j].Kind == TokKind.Word || t[j].Kind == TokKind.Ident) && t[j + 1].IsSym(".")) j += 2;
            if (j < t.Count)
            {
                if (t[j].Kind == TokKind.Word && j + 1 < t.Count && t[j + 1].IsSym("(")) return TextFunctions.Contains(t[j].Text) || ArgsTextual(t, j + 1, textual);
                if (textual(t[j])) return true;
            }
            return false;
        }

        static bool ArgsTextual(List<Tok> t, int open, Func<Tok, bool> textual)
        {
            int e = Close(t, open);
            for (int i = open; i < e; i++) if (textual(t[i])) return true;
            return false;
        }

        /// <summary>CREATE TABLE: IDENTITY columns become nullable and get a trigger; ROWGUIDCOL, CLUSTERED, ON [PRIMARY] go; text columns compare without case.</summary>
        static void CreateTable(List<Tok> t, List<string> triggers)
        {
            string table = t[2].Text;
            int open = t.FindIndex(x => x.IsSym("("));
            int close = Close(t, open);
            if (close + 1 < t.Count) t.RemoveRange(close + 1, t.Count - close - 1); // ON [PRIMARY] TEXTIMAGE_ON ...
            var cols = Args(t, open + 1, close);
            var outToks = new List<Tok>();
            foreach (var c0 in cols)
            {
                var c = new List<Tok>(c0);
                c.RemoveAll(x => x.Is("ROWGUIDCOL") || x.Is("CLUSTERED") || x.Is("NONCLUSTERED"));
                for (int i = 0; i < c.Count; i++)
                {
                    if (c[i].Is("WITH") && i + 1 < c.Count && c[i + 1].IsSym("(")) { int e = Close(c, i + 1); c.RemoveRange(i, e - i + 1); i--; }
                    else if (c[i].Is("ASC") || c[i].Is("DESC")) { c.RemoveAt(i); i--; }
                    else if (c[i].Is("CONSTRAINT") && i + 2 < c.Count && c[i + 2].Is("DEFAULT")) { c.RemoveRange(i, 2); i--; }
                }
                bool isColumn = c.Count > 1 && !c[0].Is("CONSTRAINT") && !c[0].Is("PRIMARY") && !c[0].Is("UNIQUE");
                int id = c.FindIndex(x => x.Is("IDENTITY"));
                if (isColumn && id >= 0)
                {
                    // The IDENTITY seed and increment are dropped, and the trigger fills a missing
                    // value with the table's current maximum plus 1. Unlike in SQL Server, values
                    // can therefore come back after the highest rows are deleted, and explicit
                    // values go in without IDENTITY_INSERT.
                    int e = id + 1 < c.Count && c[id + 1].IsSym("(") ? Close(c, id + 1) : id;
                    c.RemoveRange(id, e - id + 1);
                    int notNull = c.FindIndex(x => x.Is("NOT")); if (notNull >= 0 && notNull + 1 < c.Count && c[notNull + 1].Is("NULL")) c.RemoveRange(notNull, 2);
                    string col = "\"" + c[0].Text + "\"";
                    if (triggers != null) triggers.Add("CREATE TRIGGER \"" + table + "_identity\" AFTER INSERT ON \"" + table + "\" FOR EACH ROW WHEN NEW." + col +
                        " IS NULL BEGIN UPDATE \"" + table + "\" SET " + col + " = (SELECT IFNULL(MAX(" + col + "),0)+1 FROM \"" + table + "\") WHERE rowid = NEW.rowid; END");
                }
                // Text and uniqueidentifier columns get NOCASE whatever collation the definition
                // named, since COLLATE clauses were removed earlier; SQLite's NOCASE folds only
                // ASCII letters, whereas a case-insensitive SQL Server collation folds all
                // letters.
                if (isColumn && c.Count > 1 && (c[1].Text.IndexOf("char", StringComparison.OrdinalIgnoreCase) >= 0 || c[1].Text.IndexOf("text", StringComparison.OrdinalIgnoreCase) >= 0 || c[1].Is("uniqueidentifier")))
                {
                    int at = 2; if (at < c.Count && c[at].IsSym("(")) at = Close(c, at) + 1;
                    c.Insert(at, new Tok(TokKind.Word, "NOCASE", true)); c.Insert(at, new Tok(TokKind.Word, "COLLATE", true));
                }
                if (outToks.Count > 0) outToks.Add(new Tok(TokKind.Sym, ",", false));
                outToks.AddRange(c);
            }
            t.RemoveRange(open + 1, close - open - 1);
            t.InsertRange(open + 1, outToks);
        }
    }
}
