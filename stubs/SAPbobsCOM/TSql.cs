// Stand-in of the host's SQL Server dialect on SQLite, for the company database of the DI API stand-in:
// TSql.Translate turns a T-SQL statement or batch into SQLite SQL, and the SQLite functions registered here
// do what SQL Server's built-in functions do (GETDATE, DATEADD, DATEDIFF, CONVERT, STUFF, LEN, LEFT, ...).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SAPbobsCOM
{
    internal static class TSql
    {
        private class Tok
        {
            public string Pre = " ";
            public string Text;
            public char Kind; // S string, W word, Q quoted identifier, N number, V @variable, P punctuation
            public string Up { get { return Kind == 'W' ? Text.ToUpperInvariant() : Text; } }
            public bool Is(string s) { return (Kind == 'W' || Kind == 'P') && string.Equals(Text, s, StringComparison.OrdinalIgnoreCase); }
        }

        private static Tok T(string text, char kind) { return new Tok { Text = text, Kind = kind }; }
        private static Tok Str(string value) { return T("'" + value.Replace("'", "''") + "'", 'S'); }
        private static string StrValue(Tok t) { return t.Text.Substring(1, t.Text.Length - 2).Replace("''", "'"); }

        private static List<Tok> Tokenize(string sql)
        {
            var toks = new List<Tok>();
            int i = 0, n = sql.Length;
            var pre = new StringBuilder();
            while (i < n)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { pre.Append(c); i++; continue; }
                if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; pre.Append(' '); continue; }
                if (c == '/' && i + 1 < n && sql[i + 1] == '*') { int e = sql.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; pre.Append(' '); continue; }
                int s = i;
                char kind;
                if ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\'') { i++; s = i; c = '\''; }
                if (c == '\'')
                {
                    i++;
                    while (i < n) { if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') i += 2; else break; } else i++; }
                    i++; kind = 'S';
                }
                else if (c == '[') { int e = sql.IndexOf(']', i); i = e < 0 ? n : e + 1; kind = 'Q'; }
                else if (c == '"') { int e = sql.IndexOf('"', i + 1); i = e < 0 ? n : e + 1; kind = 'Q'; }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
                {
                    while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    if (i < n && (sql[i] == 'e' || sql[i] == 'E') && i + 1 < n && (char.IsDigit(sql[i + 1]) || sql[i + 1] == '-' || sql[i + 1] == '+')) { i += 2; while (i < n && char.IsDigit(sql[i])) i++; }
                    kind = 'N';
                }
                else if (char.IsLetter(c) || c == '_' || c == '@' || c == '#' || c == '$')
                {
                    i++;
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++;
                    kind = c == '@' ? 'V' : 'W';
                }
                else
                {
                    i++;
                    if (i < n && ((c == '<' && (sql[i] == '>' || sql[i] == '=')) || (c == '>' && sql[i] == '=') || (c == '!' && (sql[i] == '=' || sql[i] == '<' || sql[i] == '>')) || (c == '|' && sql[i] == '|'))) i++;
                    kind = 'P';
                }
                if (i > n) i = n;
                toks.Add(new Tok { Pre = pre.ToString(), Text = sql.Substring(s, i - s), Kind = kind });
                pre.Clear();
            }
            return toks;
        }

        private static int Match(List<Tok> t, int open)
        {
            int d = 0;
            for (int i = open; i < t.Count; i++)
            {
                if (t[i].Is("(")) d++;
                else if (t[i].Is(")")) { d--; if (d == 0) return i; }
            }
            return t.Count - 1;
        }

        private static bool Next(List<Tok> t, int i, string s) { return i + 1 < t.Count && t[i + 1].Is(s); }

        private static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "UPDLOCK", "HOLDLOCK", "ROWLOCK", "NOLOCK", "READPAST", "TABLOCK", "TABLOCKX", "XLOCK", "PAGLOCK" };
        private static readonly HashSet<string> DateParts = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "DATEADD", "DATEDIFF", "DATEPART", "DATENAME" };
        private static readonly HashSet<string> Boundaries = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "AS", "WHEN", "THEN", "ELSE", "END", "CASE", "IN", "LIKE", "IS", "BETWEEN",
            "ORDER", "GROUP", "BY", "HAVING", "UNION", "ALL", "SET", "VALUES", "INTO", "JOIN", "INNER", "OUTER", "LEFT", "RIGHT", "DISTINCT",
            "TOP", "DESC", "ASC", "UPDATE", "INSERT", "DELETE", "EXISTS", "LIMIT", "CROSS", "FULL" };
        private static readonly HashSet<string> StrFuncs = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "LEFTSTR", "RIGHTSTR", "SUBSTRING", "SUBSTR", "UPPER", "LOWER", "LTRIM", "RTRIM", "TRIM", "REPLACE", "STUFF", "SPACE", "REPLICATE", "CHAR", "NCHAR" };
        private static readonly HashSet<string> StrTypes = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT" };
        private static readonly HashSet<string> DateTypes = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2" };

        /// <summary>T-SQL (SQL Server) statement or batch -> SQLite SQL.</summary>
        public static string Translate(string tsql) { return Translate(tsql, null); }

        /// <summary>Translate; with the tables' columns known, a bare column of a JOIN's ON condition is also resolved as
        /// SQL Server does (among the tables joined so far only).</summary>
        public static string Translate(string tsql, Func<string, ICollection<string>> columns)
        {
            if (tsql == null) return null;
            var t = Tokenize(tsql);
            var vars = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < t.Count; i++)
            {
                var k = t[i];
                // dbo. prefix, table hints
                if ((k.Is("dbo") || (k.Kind == 'Q' && (k.Text.Equals("[dbo]", StringComparison.OrdinalIgnoreCase) || k.Text.Equals("\"dbo\"", StringComparison.OrdinalIgnoreCase)))) && Next(t, i, ".")) { t[i + 2].Pre = k.Pre; t.RemoveRange(i, 2); i--; continue; }
                if (k.Kind == 'W' && Hints.Contains(k.Text) && !Next(t, i, "(")) { t.RemoveAt(i); i--; continue; }
                if (k.Is("WITH") && Next(t, i, "(") && i + 2 < t.Count && t[i + 2].Kind == 'W' && Hints.Contains(t[i + 2].Text)) { t.RemoveRange(i, Match(t, i + 1) - i + 1); i--; continue; }
                if (k.Is("ISNULL") && Next(t, i, "(")) { k.Text = "IFNULL"; continue; }
                if ((k.Is("LEFT") || k.Is("RIGHT")) && Next(t, i, "(")) { k.Text = k.Up + "STR"; continue; } // LEFT/RIGHT are join words in SQLite
                if (k.Kind == 'W' && DateParts.Contains(k.Text) && Next(t, i, "(") && i + 2 < t.Count && t[i + 2].Kind == 'W')
                { var p = Str(t[i + 2].Text); p.Pre = t[i + 2].Pre; t[i + 2] = p; continue; }
                if (k.Is("CONVERT") && Next(t, i, "(") && i + 2 < t.Count && t[i + 2].Kind == 'W')
                {
                    int e = i + 3; string type = t[i + 2].Text;
                    if (e < t.Count && t[e].Is("(")) { int m = Match(t, e); for (int j = e; j <= m; j++) type += t[j].Text; e = m + 1; }
                    var p = Str(type); p.Pre = t[i + 2].Pre;
                    t.RemoveRange(i + 2, e - (i + 2)); t.Insert(i + 2, p);
                    continue;
                }
                if (k.Is("CAST") && Next(t, i, "("))
                {
                    int m = Match(t, i + 1), d = 0, asAt = -1;
                    for (int j = i + 1; j < m; j++) { if (t[j].Is("(")) d++; else if (t[j].Is(")")) d--; else if (d == 1 && t[j].Is("AS")) asAt = j; }
                    if (asAt > 0 && asAt + 1 < m && DateTypes.Contains(t[asAt + 1].Text)) { k.Text = "TODATE"; t.RemoveRange(asAt, m - asAt); }
                    else if (asAt > 0 && asAt + 2 < m && (t[asAt + 1].Is("NUMERIC") || t[asAt + 1].Is("DECIMAL")) && t[asAt + 2].Is("("))
                    {   // CAST(x AS NUMERIC(p,s)) rounds to s decimals: CONVERT('numeric(p,s)', x)
                        string type = "";
                        for (int j = asAt + 1; j < m; j++) type += t[j].Text;
                        t.RemoveRange(asAt, m - asAt);
                        k.Text = "CONVERT";
                        t.Insert(i + 2, T(",", 'P'));
                        t.Insert(i + 2, Str(type));
                    }
                    continue;
                }
                if (k.Kind == 'S')
                {
                    var v = StrValue(k);
                    // Any 8-digit string literal that reads as a yyyyMMdd date is rewritten here
                    // to yyyy-MM-dd, also where it is only compared as text, so '20240115' becomes
                    // '2024-01-15'; SQL Server keeps a literal as it is typed.
                    if (Regex.IsMatch(v, @"^(19|20)\d\d(0[1-9]|1[0-2])(0[1-9]|[12]\d|3[01])$")) k.Text = "'" + v.Substring(0, 4) + "-" + v.Substring(4, 2) + "-" + v.Substring(6, 2) + "'";
                    continue;
                }
                if (k.Is("DECLARE")) vars.Add("");
            }
            Statements(t);
            if (columns != null) OnScope(t, columns);
            Concat(t, 0, t.Count);
            Top(t);
            if (vars.Count > 0 || HasTran(t)) t = Batch(t);
            var sb = new StringBuilder();
            foreach (var k in t) sb.Append(k.Pre).Append(k.Text);
            return sb.ToString().Trim();
        }

        // T-SQL needs no ';' between statements, nor INTO after INSERT
        private static void Statements(List<Tok> t)
        {
            int d = 0;
            for (int i = 0; i < t.Count; i++)
            {
                if (t[i].Is("(")) d++; else if (t[i].Is(")")) d--;
                if (d != 0 || !(t[i].Is("INSERT") || t[i].Is("UPDATE") || t[i].Is("DELETE"))) continue;
                if (i > 0 && !t[i - 1].Is(";") && !t[i - 1].Is("ON") && !t[i - 1].Is("FOR") && !t[i - 1].Is("AFTER") && !t[i - 1].Is("OF") && !t[i - 1].Is("INSTEAD") && !t[i - 1].Is("BEFORE") && !t[i - 1].Is(","))
                    t.Insert(i++, T(";", 'P'));
                if (t[i].Is("INSERT") && i + 1 < t.Count && !t[i + 1].Is("INTO") && !t[i + 1].Is("OR")) t.Insert(i + 1, T("INTO", 'W'));
            }
        }

        private static string Bare(string s) { return s.Trim('[', ']', '"'); }

        // FROM a [x] JOIN b [y] ON cond ...: in cond, a bare column that a later table of the FROM also has is qualified
        // with the one table joined so far that has it (SQLite would look at all the tables and call it ambiguous).
        private static void OnScope(List<Tok> t, Func<string, ICollection<string>> columns)
        {
            for (int i = 0; i < t.Count; i++)
            {
                if (!t[i].Is("FROM")) continue;
                int d = 0, end = t.Count;
                var tables = new List<KeyValuePair<string, string>>(); // table, name to qualify with
                var ons = new List<KeyValuePair<int, int>>(); // [start, end) of each ON condition, with the tables before it
                var onTables = new List<int>();
                int onStart = -1;
                for (int j = i + 1; j < t.Count; j++)
                {
                    var k = t[j];
                    if (k.Is("(")) { d++; continue; }
                    if (k.Is(")")) { if (d == 0) { end = j; break; } d--; continue; }
                    if (d > 0) continue;
                    if (k.Is("WHERE") || k.Is("GROUP") || k.Is("ORDER") || k.Is("HAVING") || k.Is("UNION") || k.Is(";") || k.Is("LIMIT") || k.Is("EXCEPT") || k.Is("INTERSECT")) { end = j; break; }
                    bool tableStart = (j == i + 1 || k.Is("JOIN") || k.Is(",")) && j + 1 < t.Count;
                    if (tableStart)
                    {
                        if (onStart >= 0) { ons.Add(new KeyValuePair<int, int>(onStart, j)); onStart = -1; }
                        int n = k.Is("JOIN") || k.Is(",") ? j + 1 : j;
                        if (n >= t.Count || (t[n].Kind != 'W' && t[n].Kind != 'Q') || Next(t, n, "(") || Next(t, n, ".")) continue;
                        string name = Bare(t[n].Text), alias = name;
                        int a = n + 1;
                        if (a < t.Count && t[a].Is("AS")) a++;
                        if (a < t.Count && (t[a].Kind == 'W' || t[a].Kind == 'Q') && !Boundaries.Contains(t[a].Text) && !t[a].Is("ON")) alias = Bare(t[a].Text);
                        tables.Add(new KeyValuePair<string, string>(name, alias));
                    }
                    else if (k.Is("ON")) { onStart = j + 1; onTables.Add(tables.Count); }
                }
                if (onStart >= 0) ons.Add(new KeyValuePair<int, int>(onStart, end));
                if (ons.Count == 0) continue;
                var cols = new List<ICollection<string>>();
                foreach (var tb in tables) cols.Add(columns(tb.Key) ?? new string[0]);
                for (int o = 0; o < ons.Count && o < onTables.Count; o++)
                {
                    int inScope = onTables[o];
                    for (int j = ons[o].Key; j < ons[o].Value; j++)
                    {
                        var k = t[j];
                        if ((k.Kind != 'W' && k.Kind != 'Q') || (j > 0 && t[j - 1].Is(".")) || Next(t, j, ".") || Next(t, j, "(") || (k.Kind == 'W' && Boundaries.Contains(k.Text))) continue;
                        string c = Bare(k.Text);
                        int owner = -1, owners = 0; bool later = false;
                        for (int x = 0; x < tables.Count; x++)
                            if (cols[x].Contains(c)) { if (x < inScope) { owner = x; owners++; } else later = true; }
                        if (later && owners == 1) k.Text = "[" + tables[owner].Value + "]." + k.Text;
                    }
                }
            }
        }

        private static bool HasTran(List<Tok> t)
        {
            for (int i = 0; i < t.Count; i++)
                if ((t[i].Is("BEGIN") && i + 1 < t.Count && (t[i + 1].Is("TRAN") || t[i + 1].Is("TRANSACTION"))) || t[i].Is("COMMIT") || (t[i].Is("ROLLBACK") && !Next(t, i, "TO"))) return true;
            return false;
        }

        // '+' between strings: every '+' of a chain that holds a string operand becomes '||'.
        private static void Concat(List<Tok> t, int s, int e)
        {
            var plus = new List<int>();
            bool str = false;
            for (int i = s; i < e; i++)
            {
                var k = t[i];
                if (k.Is("("))
                {
                    int m = Match(t, i);
                    Concat(t, i + 1, m);
                    i = m; continue;
                }
                bool boundary = (k.Kind == 'P' && !k.Is("+") && !k.Is("-") && !k.Is("*") && !k.Is("/") && !k.Is("%") && !k.Is("."))
                    || (k.Kind == 'W' && Boundaries.Contains(k.Text) && !Next(t, i, "("));
                if (boundary)
                {
                    if (str) foreach (var p in plus) t[p].Text = "||";
                    plus.Clear(); str = false; continue;
                }
                if (k.Is("+")) { plus.Add(i); continue; }
                if (IsString(t, i)) str = true;
            }
            if (str) foreach (var p in plus) t[p].Text = "||";
        }

        private static bool IsString(List<Tok> t, int i)
        {
            var k = t[i];
            if (k.Kind == 'S') return true;
            if (k.Kind != 'W' || !Next(t, i, "(")) return false;
            if (StrFuncs.Contains(k.Text)) return true;
            int m = Match(t, i + 1), d = 0;
            if (k.Is("CONVERT")) return i + 2 < t.Count && t[i + 2].Kind == 'S' && StrTypes.Contains(Regex.Replace(StrValue(t[i + 2]), @"\(.*", ""));
            for (int j = i + 1; j < m; j++)
            {
                if (t[j].Is("(")) d++; else if (t[j].Is(")")) d--;
                else if (d == 1 && k.Is("CAST") && t[j].Is("AS")) return j + 1 < m && StrTypes.Contains(t[j + 1].Text);
                else if (d == 1 && (k.Is("IFNULL") || k.Is("COALESCE") || k.Is("NULLIF")) && IsString(t, j)) return true;
            }
            return false;
        }

        // SELECT [DISTINCT] TOP n ... -> SELECT [DISTINCT] ... LIMIT n (at the end of that SELECT's scope)
        private static void Top(List<Tok> t)
        {
            for (int i = 0; i < t.Count; i++)
            {
                if (!t[i].Is("SELECT")) continue;
                int j = i + 1;
                if (j < t.Count && (t[j].Is("DISTINCT") || t[j].Is("ALL"))) j++;
                if (j >= t.Count || !t[j].Is("TOP")) continue;
                string n; int len;
                if (j + 1 < t.Count && t[j + 1].Kind == 'N') { n = t[j + 1].Text; len = 2; }
                else if (j + 3 < t.Count && t[j + 1].Is("(") && t[j + 3].Is(")")) { n = t[j + 2].Text; len = 4; }
                else continue;
                if (j + len < t.Count) t[j + len].Pre = t[j].Pre;
                t.RemoveRange(j, len);
                int d = 0, end = t.Count;
                for (int q = i + 1; q < t.Count; q++)
                {
                    if (t[q].Is("(")) d++;
                    else if (t[q].Is(")")) { if (d == 0) { end = q; break; } d--; }
                    else if (d == 0 && t[q].Is(";")) { end = q; break; }
                }
                t.Insert(end, T(n, 'N'));
                t.Insert(end, T("LIMIT", 'W'));
            }
        }

        // A batch: BEGIN TRAN/COMMIT/ROLLBACK become a savepoint (so that it also nests in an open transaction),
        // DECLAREd @variables live in a temporary table.
        private const string VarTable = "_tsql_vars";
        internal const string TranName = "tsql_tran";
        private static string VarRef(string name) { return "(SELECT value FROM " + VarTable + " WHERE name='" + name + "')"; }

        private static List<Tok> Batch(List<Tok> t)
        {
            var stmts = new List<List<Tok>>();
            var cur = new List<Tok>();
            int d = 0;
            // statements end at ';', and also (T-SQL needs no ';') where BEGIN TRAN, COMMIT, ROLLBACK or DECLARE stand
            for (int i = 0; i < t.Count; i++)
            {
                var k = t[i];
                if (k.Is("(")) d++; else if (k.Is(")")) d--;
                bool tranWord = i + 1 < t.Count && (t[i + 1].Is("TRAN") || t[i + 1].Is("TRANSACTION"));
                if (d == 0 && (k.Is("DECLARE") || k.Is("COMMIT") || k.Is("ROLLBACK") || (k.Is("BEGIN") && tranWord)) && cur.Count > 0) { stmts.Add(cur); cur = new List<Tok>(); }
                if (d == 0 && k.Is(";")) { if (cur.Count > 0) stmts.Add(cur); cur = new List<Tok>(); continue; }
                cur.Add(k);
                if (d == 0 && (k.Is("COMMIT") || k.Is("ROLLBACK") || (k.Is("BEGIN") && tranWord)))
                {
                    if (tranWord) cur.Add(t[++i]);
                    stmts.Add(cur); cur = new List<Tok>();
                }
            }
            if (cur.Count > 0) stmts.Add(cur);
            var vars = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var outp = new StringBuilder();
            foreach (var s in stmts)
            {
                string sql;
                if (s[0].Is("BEGIN") && s.Count >= 2 && (s[1].Is("TRAN") || s[1].Is("TRANSACTION"))) sql = "SAVEPOINT " + TranName;
                else if (s[0].Is("COMMIT")) sql = "RELEASE " + TranName;
                else if (s[0].Is("ROLLBACK")) sql = "ROLLBACK TO " + TranName + "; RELEASE " + TranName;
                else if (s[0].Is("DECLARE"))
                {
                    // A DECLAREd variable here always starts NULL and any initial value after it
                    // (DECLARE @x INT = 5) is dropped, while SQL Server assigns that value.
                    var sb = new StringBuilder("CREATE TEMP TABLE IF NOT EXISTS " + VarTable + " (name TEXT PRIMARY KEY COLLATE NOCASE, value)");
                    for (int i = 1; i < s.Count; i++)
                        if (s[i].Kind == 'V') { vars.Add(s[i].Text.Substring(1)); sb.Append("; INSERT OR REPLACE INTO " + VarTable + " VALUES ('" + s[i].Text.Substring(1) + "', NULL)"); }
                    sql = sb.ToString();
                }
                else if ((s[0].Is("SELECT") || s[0].Is("SET")) && s.Count > 2 && s[1].Kind == 'V' && s[2].Is("=") && vars.Contains(s[1].Text.Substring(1)))
                {
                    string name = s[1].Text.Substring(1);
                    var rest = s.GetRange(3, s.Count - 3);
                    sql = "INSERT OR REPLACE INTO " + VarTable + " SELECT '" + name + "', " + Join(rest, vars);
                }
                else sql = Join(s, vars);
                if (outp.Length > 0) outp.Append(";\n");
                outp.Append(sql);
            }
            return new List<Tok> { T(outp.ToString(), 'W') };
        }

        private static string Join(List<Tok> s, HashSet<string> vars)
        {
            var sb = new StringBuilder();
            foreach (var k in s)
            {
                sb.Append(k.Pre);
                sb.Append(k.Kind == 'V' && vars.Contains(k.Text.Substring(1)) ? VarRef(k.Text.Substring(1)) : k.Text);
            }
            return sb.ToString().Trim();
        }

        // ---- values ----

        internal static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        private static readonly string[] DateFormats = { "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm" };

        /// <summary>How the company database stores a date: yyyy-MM-dd, with the time only when there is one.</summary>
        public static string DateText(DateTime d)
        {
            return d.TimeOfDay == TimeSpan.Zero ? d.ToString("yyyy-MM-dd", Inv) : d.ToString("yyyy-MM-dd HH:mm:ss", Inv);
        }

        public static bool TryDate(object v, out DateTime d, int style = 0)
        {
            d = DateTime.MinValue;
            if (v == null || v is DBNull) return false;
            if (v is DateTime) { d = (DateTime)v; return true; }
            var s = Convert.ToString(v, Inv).Trim();
            if (DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.None, out d)) return true;
            string[] dmy = style == 101 ? new[] { "MM/dd/yyyy", "M/d/yyyy" } : new[] { "dd/MM/yyyy", "d/M/yyyy", "dd/MM/yyyy HH:mm:ss", "dd.MM.yyyy", "dd-MM-yyyy" };
            return DateTime.TryParseExact(s, dmy, Inv, DateTimeStyles.None, out d);
        }

        private static DateTime Date(object v)
        {
            DateTime d;
            if (TryDate(v, out d)) return d;
            if (v is long || v is int || v is double) return new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v, Inv)); // SQL Server: a number is days since 1900-01-01
            throw new FormatException("Conversion failed when converting date and/or time from character string.");
        }

        private static bool Null(object v) { return v == null || v is DBNull; }

        private static string Part(object p)
        {
            switch (Convert.ToString(p, Inv).ToLowerInvariant())
            {
                case "yy": case "yyyy": case "year": return "y";
                case "q": case "qq": case "quarter": return "q";
                case "m": case "mm": case "month": return "m";
                case "d": case "dd": case "day": case "y": case "dy": case "dayofyear": return "d";
                case "wk": case "ww": case "week": return "w";
                case "dw": case "weekday": return "dw";
                case "hh": case "hour": return "h";
                case "mi": case "n": case "minute": return "mi";
                case "s": case "ss": case "second": return "s";
                // Millisecond parts such as ms or millisecond fall here and throw in this stub,
                // whereas SQL Server accepts them in DATEADD, DATEDIFF and DATEPART.
                default: throw new ArgumentException("'" + p + "' is not a recognized datepart option.");
            }
        }

        public static object DateAdd(object part, object n, object date)
        {
            if (Null(n) || Null(date)) return null;
            var d = Date(date); double x = Convert.ToDouble(n, Inv); int i = (int)Math.Truncate(x);
            switch (Part(part))
            {
                case "y": d = d.AddYears(i); break;
                case "q": d = d.AddMonths(3 * i); break;
                case "m": d = d.AddMonths(i); break;
                case "d": case "dw": d = d.AddDays(i); break;
                case "w": d = d.AddDays(7 * i); break;
                case "h": d = d.AddHours(i); break;
                case "mi": d = d.AddMinutes(i); break;
                default: d = d.AddSeconds(i); break;
            }
            return DateText(d);
        }

        public static object DateDiff(object part, object a, object b)
        {
            if (Null(a) || Null(b)) return null;
            DateTime x = Date(a), y = Date(b);
            switch (Part(part))
            {
                case "y": return (long)(y.Year - x.Year);
                case "q": return (long)((y.Year - x.Year) * 4 + (y.Month - 1) / 3 - (x.Month - 1) / 3);
                case "m": return (long)((y.Year - x.Year) * 12 + y.Month - x.Month);
                case "d": case "dw": return (long)(y.Date - x.Date).TotalDays;
                case "w": // Sunday boundaries crossed
                    var sunday = new DateTime(1899, 12, 31);
                    return (long)(Math.Floor((y.Date - sunday).TotalDays / 7) - Math.Floor((x.Date - sunday).TotalDays / 7));
                case "h": return (long)((y.Date.AddHours(y.Hour) - x.Date.AddHours(x.Hour)).TotalHours);
                case "mi": return (long)((Trunc(y, 60) - Trunc(x, 60)).TotalMinutes);
                default: return (long)((Trunc(y, 1) - Trunc(x, 1)).TotalSeconds);
            }
        }

        private static DateTime Trunc(DateTime d, int seconds) { return new DateTime(d.Ticks - d.Ticks % (TimeSpan.TicksPerSecond * seconds)); }

        public static object DatePart(object part, object date)
        {
            if (Null(date)) return null;
            var d = Date(date);
            switch (Part(part))
            {
                case "y": return (long)d.Year;
                case "q": return (long)((d.Month - 1) / 3 + 1);
                case "m": return (long)d.Month;
                // Part maps dayofyear, dy and y to "d", so DATEPART(dayofyear, ...) gives the day
                // of the month here, unlike SQL Server, which gives the day of the year.
                case "d": return (long)d.Day;
                // Sunday is always 1 here, as under SQL Server's DATEFIRST 7; SQL Server itself
                // numbers weekdays after the session's SET DATEFIRST, so other settings give other
                // values there.
                case "dw": return (long)d.DayOfWeek + 1;
                case "w": return (long)((d.DayOfYear + (int)new DateTime(d.Year, 1, 1).DayOfWeek - 1) / 7 + 1);
                case "h": return (long)d.Hour;
                case "mi": return (long)d.Minute;
                default: return (long)d.Second;
            }
        }

        public static object ConvertTo(object type, object v, object style)
        {
            if (Null(v)) return null;
            var m = Regex.Match(Convert.ToString(type, Inv), @"^\s*(\w+)\s*(?:\(\s*(\d+|max)\s*(?:,\s*(\d+)\s*)?\))?", RegexOptions.IgnoreCase);
            string ty = m.Groups[1].Value.ToUpperInvariant();
            int st = Null(style) ? 0 : Convert.ToInt32(style, Inv);
            int len; if (!int.TryParse(m.Groups[2].Value, out len)) len = StrTypes.Contains(ty) && m.Groups[2].Value == "" ? 30 : int.MaxValue;
            if (StrTypes.Contains(ty))
            {
                // A float becomes its full round-trip text here, whereas SQL Server's CONVERT to a
                // character type with style 0 keeps at most six digits and switches to scientific
                // notation when needed.
                string s; DateTime d;
                if (st != 0 && !(v is long) && !(v is double) && TryDate(v, out d)) s = FormatDate(d, st);
                else if (v is double) s = ((double)v).ToString(Inv);
                else s = Convert.ToString(v, Inv);
                return s.Length > len ? s.Substring(0, len) : s;
            }
            if (DateTypes.Contains(ty))
            {
                DateTime d;
                if (TryDate(v, out d, st)) return DateText(d);
                return DateText(Date(v));
            }
            // Text is read as a double and then truncated here, so '2.5' gives 2; SQL Server fails
            // to convert a varchar such as '2.5' to an integer type.
            if (ty == "INT" || ty == "INTEGER" || ty == "BIGINT" || ty == "SMALLINT" || ty == "TINYINT")
                return Convert.ToInt64(Math.Truncate(Convert.ToDouble(v, Inv)));
            if (ty == "NUMERIC" || ty == "DECIMAL" || ty == "MONEY")
            {
                int scale; double x = Convert.ToDouble(v, Inv);
                // Without a scale, Math.Round rounds halves to even, so 2.5 gives 2 and MONEY
                // rounds its fourth decimal the same way, while SQL Server rounds halves away from
                // zero, giving 3 for CAST(2.5 AS NUMERIC).
                return int.TryParse(m.Groups[3].Value, out scale) ? Math.Round(x, scale, MidpointRounding.AwayFromZero) : (ty == "MONEY" ? Math.Round(x, 4) : Math.Round(x));
            }
            if (ty == "FLOAT" || ty == "REAL") return Convert.ToDouble(v, Inv);
            return v;
        }

        private static string FormatDate(DateTime d, int style)
        {
            switch (style)
            {
                case 1: return d.ToString("MM/dd/yy", Inv);
                case 3: return d.ToString("dd/MM/yy", Inv);
                case 4: return d.ToString("dd.MM.yy", Inv);
                case 101: return d.ToString("MM/dd/yyyy", Inv);
                case 103: return d.ToString("dd/MM/yyyy", Inv);
                case 104: return d.ToString("dd.MM.yyyy", Inv);
                case 105: return d.ToString("dd-MM-yyyy", Inv);
                case 108: case 8: return d.ToString("HH:mm:ss", Inv);
                case 112: return d.ToString("yyyyMMdd", Inv);
                case 20: case 120: return d.ToString("yyyy-MM-dd HH:mm:ss", Inv);
                case 23: return d.ToString("yyyy-MM-dd", Inv);
                // Any style not listed above, such as 2 or 102, falls to this style 0 pattern,
                // while SQL Server has its own format for each of those styles.
                default: return d.ToString("MMM d yyyy h:mmtt", Inv);
            }
        }

        // ---- SQLite functions that SQL Server has and SQLite lacks ----

        internal static void Register()
        {
            foreach (var ty in typeof(TSql).GetNestedTypes(System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public))
                if (ty.IsSubclassOf(typeof(SqliteFunction))) SqliteFunction.RegisterFunction(ty);
        }

        /// <summary>
        /// The time is cut to whole seconds here; SQL Server's GETDATE keeps fractions of a second.
        /// </summary>
        [SqliteFunction(Name = "GETDATE", Arguments = 0, FuncType = FunctionType.Scalar)]
        public class FGetDate : SqliteFunction { public override object Invoke(object[] a) { return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Inv); } }

        [SqliteFunction(Name = "HOST_NAME", Arguments = 0, FuncType = FunctionType.Scalar)]
        public class FHostName : SqliteFunction { public override object Invoke(object[] a) { return Environment.MachineName; } }

        [SqliteFunction(Name = "DATEADD", Arguments = 3, FuncType = FunctionType.Scalar)]
        public class FDateAdd : SqliteFunction { public override object Invoke(object[] a) { return DateAdd(a[0], a[1], a[2]); } }

        [SqliteFunction(Name = "DATEDIFF", Arguments = 3, FuncType = FunctionType.Scalar)]
        public class FDateDiff : SqliteFunction { public override object Invoke(object[] a) { return DateDiff(a[0], a[1], a[2]); } }

        [SqliteFunction(Name = "DATEPART", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class FDatePart : SqliteFunction { public override object Invoke(object[] a) { return DatePart(a[0], a[1]); } }

        [SqliteFunction(Name = "YEAR", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FYear : SqliteFunction { public override object Invoke(object[] a) { return DatePart("yyyy", a[0]); } }

        [SqliteFunction(Name = "MONTH", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FMonth : SqliteFunction { public override object Invoke(object[] a) { return DatePart("m", a[0]); } }

        [SqliteFunction(Name = "DAY", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FDay : SqliteFunction { public override object Invoke(object[] a) { return DatePart("d", a[0]); } }

        [SqliteFunction(Name = "TODATE", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FToDate : SqliteFunction { public override object Invoke(object[] a) { return ConvertTo("datetime", a[0], null); } }

        [SqliteFunction(Name = "CONVERT", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class FConvert2 : SqliteFunction { public override object Invoke(object[] a) { return ConvertTo(a[0], a[1], null); } }

        [SqliteFunction(Name = "CONVERT", Arguments = 3, FuncType = FunctionType.Scalar)]
        public class FConvert3 : SqliteFunction { public override object Invoke(object[] a) { return ConvertTo(a[0], a[1], a[2]); } }

        [SqliteFunction(Name = "LEN", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FLen : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? null : (object)(long)Convert.ToString(a[0], Inv).TrimEnd(' ').Length; } }

        [SqliteFunction(Name = "LEFTSTR", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class FLeft : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0]) || Null(a[1])) return null;
                // A negative length gives an empty string here, whereas SQL Server's LEFT raises
                // an invalid length error.
                var s = Convert.ToString(a[0], Inv); int n = Math.Max(0, Convert.ToInt32(a[1], Inv));
                return n >= s.Length ? s : s.Substring(0, n);
            }
        }

        [SqliteFunction(Name = "RIGHTSTR", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class FRight : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0]) || Null(a[1])) return null;
                // A negative length gives an empty string here, whereas SQL Server's RIGHT raises
                // an invalid length error.
                var s = Convert.ToString(a[0], Inv); int n = Math.Max(0, Convert.ToInt32(a[1], Inv));
                return n >= s.Length ? s : s.Substring(s.Length - n);
            }
        }

        [SqliteFunction(Name = "STUFF", Arguments = 4, FuncType = FunctionType.Scalar)]
        public class FStuff : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0]) || Null(a[1]) || Null(a[2])) return null;
                var s = Convert.ToString(a[0], Inv); int start = Convert.ToInt32(a[1], Inv), len = Convert.ToInt32(a[2], Inv);
                if (start < 1 || start > s.Length || len < 0) return null;
                len = Math.Min(len, s.Length - start + 1);
                return s.Substring(0, start - 1) + (Null(a[3]) ? "" : Convert.ToString(a[3], Inv)) + s.Substring(start - 1 + len);
            }
        }

        [SqliteFunction(Name = "CHARINDEX", Arguments = -1, FuncType = FunctionType.Scalar)]
        public class FCharIndex : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0]) || Null(a[1])) return null;
                int start = a.Length > 2 && !Null(a[2]) ? Math.Max(1, Convert.ToInt32(a[2], Inv)) : 1;
                var s = Convert.ToString(a[1], Inv);
                if (start > s.Length) return 0L;
                return (long)(s.IndexOf(Convert.ToString(a[0], Inv), start - 1, StringComparison.OrdinalIgnoreCase) + 1);
            }
        }

        [SqliteFunction(Name = "UPPER", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FUpper : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? null : Convert.ToString(a[0], Inv).ToUpperInvariant(); } }

        [SqliteFunction(Name = "LOWER", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FLower : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? null : Convert.ToString(a[0], Inv).ToLowerInvariant(); } }

        /// <summary>
        /// Always returns a double here, so FLOOR(5) gives 5.0, while SQL Server returns the type
        /// of its argument; CEILING below does the same here.
        /// </summary>
        [SqliteFunction(Name = "FLOOR", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FFloor : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? null : (object)Math.Floor(Convert.ToDouble(a[0], Inv)); } }

        [SqliteFunction(Name = "CEILING", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FCeiling : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? null : (object)Math.Ceiling(Convert.ToDouble(a[0], Inv)); } }

        /// <summary>
        /// A negative count gives an empty string here, while SQL Server's SPACE returns NULL for
        /// it.
        /// </summary>
        [SqliteFunction(Name = "SPACE", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class FSpace : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? null : new string(' ', Math.Max(0, Convert.ToInt32(a[0], Inv))); } }

        /// <summary>
        /// A negative count runs the loop zero times and gives an empty string, while SQL Server's
        /// REPLICATE returns NULL for it.
        /// </summary>
        [SqliteFunction(Name = "REPLICATE", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class FReplicate : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0]) || Null(a[1])) return null;
                var sb = new StringBuilder(); for (int i = 0; i < Convert.ToInt32(a[1], Inv); i++) sb.Append(Convert.ToString(a[0], Inv));
                return sb.ToString();
            }
        }
    }
}
