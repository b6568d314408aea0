// Stand-in of the host's company database (SQL Server behind SAP Business One), for the DI API stand-in and
// every other way into the company data (UI API data tables and grids, ADO.NET, ADODB): one SQLite file per
// database, opened once, with the host's tables (schema.sql) and the T-SQL dialect translated in one place.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

namespace SAPbobsCOM
{
    public static class CompanyDb
    {
        private static string dataDir, companyName, userName;
        private static readonly Dictionary<string, SqliteConnection> connections = new Dictionary<string, SqliteConnection>(StringComparer.OrdinalIgnoreCase);
        private static bool registered;
        private static readonly HashSet<string> ready = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private static Company session;

        // the add-on names the DI API's types by the host's interop assembly (Type.GetType("SAPbobsCOM.Documents,Interop.SAPbobsCOM"))
        static CompanyDb()
        {
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
                new System.Reflection.AssemblyName(e.Name).Name == "Interop.SAPbobsCOM" ? typeof(CompanyDb).Assembly : null;
        }

        private static string Env(string name, string dflt)
        {
            var v = Environment.GetEnvironmentVariable(name);
            return string.IsNullOrEmpty(v) ? dflt : v;
        }

        /// <summary>Folder of the databases: SBO_DATA_DIR, else sbo-data beside the program.</summary>
        public static string DataDir
        {
            get { return dataDir ?? (dataDir = Env("SBO_DATA_DIR", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sbo-data"))); }
            set { dataDir = value; }
        }

        /// <summary>The company database's name: SBO_COMPANY, else SBODEMO.</summary>
        public static string CompanyName
        {
            get { return companyName ?? (companyName = Env("SBO_COMPANY", "SBODEMO")); }
            set { companyName = value; }
        }

        /// <summary>The user of the host session: SBO_USER, else manager.</summary>
        public static string UserName
        {
            get { return userName ?? (userName = Env("SBO_USER", "manager")); }
            set { userName = value; }
        }

        public static string FilePath(string database) { return Path.Combine(DataDir, database + ".sqlite"); }

        public static string Translate(string tsql) { return TSql.Translate(TSqlCatalog.Rewrite(tsql)); }

        /// <summary>Translate, for that connection (ALTER TABLE .. ALTER COLUMN reads the table's definition there).</summary>
        public static string Translate(DbConnection cn, string tsql)
        {
            return TSql.Translate(TSqlCatalog.Rewrite(cn, tsql), table =>
            {
                try { var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase); foreach (var c in Row.Schema(cn, table)) set.Add(c.Key); return set; }
                catch (System.Runtime.InteropServices.COMException) { return null; }
            });
        }

        /// <summary>The one shared open connection to that file.</summary>
        public static DbConnection Connect(string path)
        {
            lock (connections)
            {
                SqliteConnection cn;
                path = Path.GetFullPath(path);
                if (connections.TryGetValue(path, out cn)) return cn;
                if (!registered) { TSql.Register(); registered = true; }
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                cn = new SqliteConnection("Data Source=" + path + ";Version=3;DateTimeFormat=ISO8601");
                cn.Open();
                connections[path] = cn;
                return cn;
            }
        }

        /// <summary>The company database's connection; its tables are created on first use.</summary>
        public static DbConnection Connection
        {
            get
            {
                var path = Path.GetFullPath(FilePath(CompanyName));
                var cn = Connect(path);
                lock (connections)
                {
                    if (!ready.Add(path)) return cn;
                    using (var cmd = cn.CreateCommand())
                    {
                        cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type='table' AND name='OADM'";
                        if (Convert.ToInt64(cmd.ExecuteScalar()) == 0) CreateSchema(cn);
                        // the session's user is a user of the company, as on the host: one not met yet is added (no superuser)
                        cmd.CommandText = "INSERT INTO OUSR (INTERNAL_K, USER_CODE, U_NAME) SELECT (SELECT MAX(USERID) + 1 FROM OUSR), @user, @user " +
                            "WHERE NOT EXISTS (SELECT 1 FROM OUSR WHERE USER_CODE = @user)";
                        Param(cmd, "@user", UserName);
                        cmd.ExecuteNonQuery();
                    }
                }
                return cn;
            }
        }

        private static void CreateSchema(DbConnection cn)
        {
            string sql;
            using (var s = typeof(CompanyDb).Assembly.GetManifestResourceStream("SAPbobsCOM.schema.sql"))
            using (var r = new StreamReader(s)) sql = r.ReadToEnd();
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = "BEGIN; " + sql + "; COMMIT;";
                cmd.ExecuteNonQuery();
            }
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = "UPDATE OADM SET CompnyName = @name; INSERT OR IGNORE INTO OUSR (USERID, INTERNAL_K, USER_CODE, U_NAME, SUPERUSER) VALUES (1, 1, @user, @user, 'Y')";
                Param(cmd, "@name", CompanyName);
                Param(cmd, "@user", UserName);
                cmd.ExecuteNonQuery();
            }
            // the user fields that the schema already holds are recorded as such (CUFD)
            var tables = new List<string>();
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table'";
                using (var r = cmd.ExecuteReader()) while (r.Read()) tables.Add(r.GetString(0));
            }
            foreach (var t in tables)
            {
                int id = 0;
                foreach (var c in Row.Schema(cn, t))
                {
                    if (!c.Key.StartsWith("U_") || t == "OUSR") continue;
                    using (var cmd = cn.CreateCommand())
                    {
                        cmd.CommandText = "INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, SizeID, EditSize) VALUES (@t, @id, @a, @a, @ty, 100, 100)";
                        Param(cmd, "@t", t);
                        Param(cmd, "@id", id++);
                        Param(cmd, "@a", c.Key.Substring(2));
                        Param(cmd, "@ty", c.Value == 'D' ? "D" : c.Value == 'I' ? "N" : c.Value == 'R' ? "B" : "A");
                        cmd.ExecuteNonQuery();
                    }
                }
            }
        }

        /// <summary>Forgets the shared connections (and the session), e.g. after DataDir changed.</summary>
        public static void Reset()
        {
            lock (connections)
            {
                foreach (var cn in connections.Values) cn.Dispose();
                connections.Clear();
                ready.Clear();
                Row.ForgetAll();
                session = null;
            }
        }

        /// <summary>The host session's DI company, connected to the company database.</summary>
        public static Company Session
        {
            get { return session ?? (session = new Company()); }
        }

        /// <summary>The database's message without the provider's heading.</summary>
        internal static string Message(Exception ex) { return System.Text.RegularExpressions.Regex.Replace(ex.Message, @"^SQLite error\s*", ""); }

        internal static void Param(DbCommand cmd, string name, object value)
        {
            var p = cmd.CreateParameter();
            p.ParameterName = name;
            p.Value = value is DateTime ? TSql.DateText((DateTime)value) : (value ?? DBNull.Value);
            cmd.Parameters.Add(p);
        }

        /// <summary>Runs a T-SQL query; the table holds one result set (the first one with columns).
        /// Columns declared as dates give DateTime values; a column's DataType is that of its declared type when there is one.</summary>
        public static DataTable Query(DbConnection cn, string tsql)
        {
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = Translate(cn, tsql);
                Ddl(cmd.CommandText);
                try { return Load(cmd); }
                catch (DbException) { Undo(cn, cmd.CommandText); throw; }
            }
        }

        internal static DataTable Load(DbCommand cmd)
        {
            var dt = new DataTable();
            using (var r = cmd.ExecuteReader())
            {
                while (r.FieldCount == 0 && r.NextResult()) { }
                if (r.FieldCount == 0) return dt;
                var kinds = new char[r.FieldCount];
                for (int i = 0; i < r.FieldCount; i++)
                {
                    string decl = DeclType(r, i);
                    kinds[i] = Kind(decl);
                    var type = kinds[i] == 'D' ? typeof(DateTime) : kinds[i] == 'I' ? typeof(int) : kinds[i] == 'R' ? typeof(double) : kinds[i] == 'T' ? typeof(string) : typeof(object);
                    string name = r.GetName(i);
                    for (int n = 1; dt.Columns.Contains(name); n++) name = r.GetName(i) + n;
                    dt.Columns.Add(name, type).Caption = r.GetName(i);
                }
                var vals = new object[r.FieldCount];
                while (r.Read())
                {
                    for (int i = 0; i < r.FieldCount; i++) vals[i] = Value(r, i, kinds[i]);
                    dt.Rows.Add(vals);
                }
                while (r.NextResult()) { } // the statements after the first result set run too
            }
            return dt;
        }

        private static string DeclType(DbDataReader r, int i)
        {
            var sr = r as SqliteDataReader;
            try { return sr != null ? sr.GetDataTypeName(i) : null; } catch { return null; }
        }

        // D date, I integer, R real, T text, O unknown (an expression)
        internal static char Kind(string decl)
        {
            if (string.IsNullOrEmpty(decl)) return 'O';
            decl = decl.ToUpperInvariant();
            if (decl.Contains("DATE") || decl.Contains("TIME")) return 'D';
            if (decl.Contains("INT")) return 'I';
            if (decl.Contains("CHAR") || decl.Contains("TEXT") || decl.Contains("CLOB")) return 'T';
            if (decl.Contains("REAL") || decl.Contains("FLOA") || decl.Contains("DOUB") || decl.Contains("NUM") || decl.Contains("DEC")) return 'R';
            return 'O';
        }

        private static object Value(DbDataReader r, int i, char kind)
        {
            if (r.IsDBNull(i)) return DBNull.Value;
            object v;
            try { v = kind == 'D' ? r.GetString(i) : r.GetValue(i); } catch (FormatException) { v = r.GetString(i); }
            switch (kind)
            {
                case 'D':
                    DateTime d;
                    return TSql.TryDate(v, out d) ? (object)d : DBNull.Value;
                case 'I':
                    long l;
                    if (v is long) return (int)(long)v;
                    if (v is double) return (int)(double)v;
                    return long.TryParse(Convert.ToString(v, TSql.Inv), out l) ? (object)(int)l : DBNull.Value;
                case 'R':
                    double x;
                    if (v is double) return v;
                    if (v is long) return (double)(long)v;
                    if (v is decimal) return (double)(decimal)v;
                    return double.TryParse(Convert.ToString(v, TSql.Inv), System.Globalization.NumberStyles.Any, TSql.Inv, out x) ? (object)x : DBNull.Value;
                case 'T':
                    return Convert.ToString(v, TSql.Inv);
                default:
                    if (v is long && (long)v >= int.MinValue && (long)v <= int.MaxValue) return (int)(long)v;
                    return v;
            }
        }

        // a statement that changes tables: the columns that the business objects know are read again
        private static void Ddl(string sql)
        {
            if (System.Text.RegularExpressions.Regex.IsMatch(sql, @"\b(ALTER|CREATE|DROP)\s+TABLE\b|writable_schema", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) Row.ForgetAll();
        }

        // a batch that failed after its BEGIN TRAN: its work is undone, so that no transaction stays open
        private static void Undo(DbConnection cn, string sql)
        {
            if (!sql.StartsWith("SAVEPOINT " + TSql.TranName)) return;
            try { Raw(cn, "ROLLBACK TO " + TSql.TranName + "; RELEASE " + TSql.TranName); } catch (DbException) { }
        }

        /// <summary>Runs SQLite SQL as it is (the stand-in's own transaction statements).</summary>
        internal static void Raw(DbConnection cn, string sql)
        {
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = sql;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>Runs a T-SQL statement or batch; the number of rows changed.</summary>
        public static int Execute(DbConnection cn, string tsql)
        {
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = Translate(cn, tsql);
                Ddl(cmd.CommandText);
                try { return cmd.ExecuteNonQuery(); }
                catch (DbException) { Undo(cn, cmd.CommandText); throw; }
            }
        }
    }
}
