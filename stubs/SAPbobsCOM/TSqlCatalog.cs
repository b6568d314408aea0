// Stand-in of SQL Server's catalog and DDL on SQLite, for the company database of the DI API stand-in (CompanyDb) and
// the generic database helpers (ObsaTix.ADOTools, through the ADODB stand-in): sys.tables/views/objects/columns/
// databases answered from SQLite's own catalog, database qualifiers, IDENTITY, TRUNCATE, CREATE DATABASE, inline table-valued functions and
// ALTER COLUMN. Applied to the T-SQL text before TSql.Translate (CompanyDb.Translate).
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace SAPbobsCOM
{
    internal static class TSqlCatalog
    {
        private const RegexOptions I = RegexOptions.IgnoreCase;
        private const string Id = @"(?:\[[^\]]+\]|""[^""]+""|\w+)";

        private static string Bare(string id) { return id.Trim('[', ']', '"'); }

        // One database per file: a database qualifier names the connection's own database.
        private static readonly Regex DbDotDot = new Regex(Id + @"\s*\.\s*\.\s*", I);
        private static readonly Regex DbSchema = new Regex(Id + @"\s*\.\s*(\[?""?(?:sys|dbo)""?\]?)\s*\.", I);
        private static readonly Regex SysView = new Regex(@"\[?""?sys""?\]?\s*\.\s*\[?""?(tables|views|procedures|objects|columns|databases)""?\]?", I);
        private static readonly Regex ObjFunc = new Regex(@"(?<![""\w\[])(?:OBJECT_NAME|OBJECT_ID)\s*\(", I);
        private static readonly Regex CreateDb = new Regex(@"^\s*CREATE\s+DATABASE\s+(" + Id + @")(?:\s+COLLATE\s+\w+)?\s*;?\s*$", I);
        private static readonly Regex Truncate = new Regex(@"\bTRUNCATE\s+TABLE\b", I);
        private static readonly Regex IdentityInsert = new Regex(@"^\s*SET\s+IDENTITY_INSERT\s+\S+\s+(ON|OFF)\s*;?\s*$", I);
        private static readonly Regex Identity = new Regex(@"\bINT(?:EGER)?\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(?:\s+NOT\s+NULL)?(?:\s+PRIMARY\s+KEY)?", I);
        private static readonly Regex MaxSize = new Regex(@"\(\s*max\s*\)", I);
        private static readonly Regex AlterColumn = new Regex(@"^\s*ALTER\s+TABLE\s+(\S+)\s+ALTER\s+COLUMN\s+(" + Id + @")\s+(.+?)\s*;?\s*$", I | RegexOptions.Singleline);

        private const string Objects = "SELECT name COLLATE NOCASE AS name, name COLLATE NOCASE AS object_id, CASE type WHEN 'view' THEN 'V' ELSE 'U' END AS type FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!'";

        private static string View(string name)
        {
            switch (name.ToLowerInvariant())
            {
                case "tables": return "(" + Objects + " AND type = 'table')";
                case "views": return "(" + Objects + " AND type = 'view')";
                case "objects": return "(" + Objects + ")";
                // sys.procedures is always empty here, unlike SQL Server, which lists the
                // database's stored procedures.
                case "procedures": return "(SELECT NULL AS name, NULL AS object_id WHERE 0)";
                case "columns":
                    return "(SELECT m.name COLLATE NOCASE AS object_id, p.name COLLATE NOCASE AS name, CASE WHEN p.\"notnull\" = 0 THEN 1 ELSE 0 END AS is_nullable," +
                           " CASE WHEN p.pk = 1 AND upper(p.type) = 'INTEGER' AND (SELECT count(*) FROM pragma_table_info(m.name) WHERE pk > 0) = 1 THEN 1 ELSE 0 END AS is_identity" +
                           " FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table')";
                default: // databases: the files of the server's folder
                    var sb = new StringBuilder("(SELECT 'master' COLLATE NOCASE AS name");
                    if (Directory.Exists(CompanyDb.DataDir))
                        foreach (var f in Directory.GetFiles(CompanyDb.DataDir, "*.sqlite"))
                            sb.Append(" UNION SELECT '" + Path.GetFileNameWithoutExtension(f).Replace("'", "''") + "'");
                    return sb.Append(")").ToString();
            }
        }

        public static string Rewrite(string tsql)
        {
            if (tsql == null) return null;
            var m = CreateDb.Match(tsql);
            if (m.Success)
                return "ATTACH DATABASE '" + CompanyDb.FilePath(Bare(m.Groups[1].Value)).Replace("'", "''") + "' AS tsql_newdb; DETACH DATABASE tsql_newdb";
            // SET IDENTITY_INSERT becomes a query that returns no rows, so ON and OFF change
            // nothing. In SQL Server, these settings allow or forbid explicit values in an
            // identity column.
            if (IdentityInsert.IsMatch(tsql)) return "SELECT 0 WHERE 0";
            tsql = DbDotDot.Replace(tsql, "");
            tsql = DbSchema.Replace(tsql, "$1.");
            tsql = SysView.Replace(tsql, x => View(x.Groups[1].Value));
            // Removing OBJECT_ID and OBJECT_NAME leaves only the parenthesised argument, so
            // OBJECT_ID('x') yields 'x' even when no such object exists. SQL Server would give
            // NULL in that case.
            tsql = ObjFunc.Replace(tsql, "(");
            // DELETE FROM keeps SQLite's AUTOINCREMENT counter. SQL Server's TRUNCATE TABLE resets
            // the identity column to its seed.
            tsql = Truncate.Replace(tsql, "DELETE FROM");
            // The seed and increment of IDENTITY(seed, increment) are dropped, so numbering
            // follows SQLite's AUTOINCREMENT. SQL Server instead starts at the seed and steps by
            // the increment.
            tsql = Identity.Replace(tsql, "INTEGER PRIMARY KEY AUTOINCREMENT");
            tsql = MaxSize.Replace(tsql, "(2147483647)");
            return tsql;
        }

        // Inline table-valued functions (CREATE FUNCTION f (@p type, ...) RETURNS TABLE AS RETURN (SELECT ...)): the
        // definition is kept in the table __functions; FROM/JOIN f(args) becomes the SELECT with the arguments put for
        // the parameters.
        private static readonly Regex CreateFunction = new Regex(@"^(?:\s*--[^\n]*\n)*\s*CREATE\s+FUNCTION\s+(?:\[?dbo\]?\.)?(" + Id + @")\s*\((.*?)\)\s*RETURNS\s+TABLE\s+AS\s+RETURN\s*\((.+)\)\s*;?\s*$", I | RegexOptions.Singleline);
        private static readonly Regex FunctionCall = new Regex(@"\b(?:FROM|JOIN)\s+((?:\[?dbo\]?\.)?(\w+))\s*\(", I);

        private static string Functions(DbConnection cn, string tsql)
        {
            var m = CreateFunction.Match(tsql);
            if (m.Success)
            {
                var ps = new List<string>();
                foreach (Match p in Regex.Matches(m.Groups[2].Value, @"@\w+")) ps.Add(p.Value);
                return "CREATE TABLE IF NOT EXISTS __functions (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT); INSERT OR REPLACE INTO __functions VALUES ('" +
                       Bare(m.Groups[1].Value).Replace("'", "''") + "', '" + string.Join(",", ps) + "', '" + m.Groups[3].Value.Replace("'", "''") + "')";
            }
            for (var c = FunctionCall.Match(tsql); c.Success; c = FunctionCall.Match(tsql, c.Index + 1))
            {
                string ps, body;
                using (var q = cn.CreateCommand())
                {
                    q.CommandText = "SELECT params, body FROM __functions WHERE name = '" + c.Groups[2].Value.Replace("'", "''") + "' AND EXISTS (SELECT 1 FROM sqlite_master WHERE name = '__functions')";
                    try { using (var r = q.ExecuteReader()) { if (!r.Read()) continue; ps = r.GetString(0); body = r.GetString(1); } }
                    catch (DbException) { return tsql; } // no function defined
                }
                int open = c.Index + c.Length - 1, depth = 0, start = open + 1, end = open;
                var args = new List<string>();
                for (int i = open; i < tsql.Length; i++)
                {
                    if (tsql[i] == '(') depth++;
                    else if (tsql[i] == ')') { if (--depth == 0) { args.Add(tsql.Substring(start, i - start).Trim()); end = i; break; } }
                    else if (tsql[i] == ',' && depth == 1) { args.Add(tsql.Substring(start, i - start).Trim()); start = i + 1; }
                }
                var names = ps.Split(',');
                for (int i = 0; i < names.Length && i < args.Count; i++)
                    body = Regex.Replace(body, Regex.Escape(names[i]) + @"\b", args[i].Replace("$", "$$"), I);
                tsql = tsql.Substring(0, c.Groups[1].Index) + "(" + body + ")" + tsql.Substring(end + 1);
            }
            return tsql;
        }

        // ALTER COLUMN: SQLite keeps the rows as they are, so only the declared type in the table's CREATE text
        // changes (SQLite's documented writable_schema procedure, with schema_version bumped).
        public static string Rewrite(DbConnection cn, string tsql)
        {
            tsql = Functions(cn, tsql ?? "");
            var m = AlterColumn.Match(tsql);
            if (!m.Success) return Rewrite(tsql);
            string table = Bare(DbSchema.Replace(DbDotDot.Replace(m.Groups[1].Value, ""), "")), col = Bare(m.Groups[2].Value), type = MaxSize.Replace(m.Groups[3].Value, "(2147483647)");
            string sql; long version;
            using (var c = cn.CreateCommand())
            {
                c.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = '" + table.Replace("'", "''") + "' COLLATE NOCASE";
                sql = c.ExecuteScalar() as string;
                c.CommandText = "PRAGMA schema_version";
                version = Convert.ToInt64(c.ExecuteScalar());
            }
            if (sql == null) return "SELECT * FROM [" + table + "]"; // no such table
            int open = sql.IndexOf('('), depth = 0, start = open + 1;
            var defs = new List<string>();
            for (int i = open; i < sql.Length; i++)
            {
                if (sql[i] == '(') depth++;
                else if (sql[i] == ')') { depth--; if (depth == 0) { defs.Add(sql.Substring(start, i - start)); break; } }
                else if (sql[i] == ',' && depth == 1) { defs.Add(sql.Substring(start, i - start)); start = i + 1; }
            }
            bool found = false;
            for (int i = 0; i < defs.Count; i++)
            {
                var d = Regex.Match(defs[i], @"^\s*(" + Id + @")\s*(.*)$", RegexOptions.Singleline);
                if (!string.Equals(Bare(d.Groups[1].Value), col, StringComparison.OrdinalIgnoreCase)) continue;
                string rest = Regex.Replace(d.Groups[2].Value, @"^\w+(\s*\([^)]*\))?", "");
                defs[i] = " " + d.Groups[1].Value + " " + type + (Regex.IsMatch(type, @"\bNULL\b", I) ? Regex.Replace(rest, @"\b(NOT\s+)?NULL\b", "", I) : rest);
                found = true;
            }
            if (!found) return "SELECT [" + col + "] FROM [" + table + "]"; // no such column
            string create = sql.Substring(0, open + 1) + string.Join(",", defs) + ")";
            return "PRAGMA writable_schema = ON; UPDATE sqlite_master SET sql = '" + create.Replace("'", "''") + "' WHERE type = 'table' AND name = '" + table.Replace("'", "''") +
                   "' COLLATE NOCASE; PRAGMA schema_version = " + (version + 1) + "; PRAGMA writable_schema = OFF";
        }
    }
}
