// Stand-in plumbing of the host's DI API business objects (SAPbobsCOM), for the add-on: a row of a company-database
// table (with its user fields), the lines of an object, and GetByKey/Add/Update that read and write those rows.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace SAPbobsCOM
{
    /// <summary>One row of a table: its columns (with their kinds) and values.</summary>
    internal class Row
    {
        private static readonly Dictionary<string, List<KeyValuePair<string, char>>> schemas = new Dictionary<string, List<KeyValuePair<string, char>>>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, char> kinds = new Dictionary<string, char>(StringComparer.OrdinalIgnoreCase);
        public readonly string Table;
        public readonly List<string> Columns = new List<string>();

        public Row(Company co, string table)
        {
            Table = table;
            foreach (var c in Schema(co.Cn, table)) { Columns.Add(c.Key); kinds[c.Key] = c.Value; values[c.Key] = DBNull.Value; }
        }

        internal static void Forget(string table) { lock (schemas) schemas.Remove(table); }
        internal static void ForgetAll() { lock (schemas) schemas.Clear(); }

        internal static List<KeyValuePair<string, char>> Schema(DbConnection cn, string table)
        {
            lock (schemas)
            {
                List<KeyValuePair<string, char>> s;
                if (schemas.TryGetValue(table, out s)) return s;
                s = new List<KeyValuePair<string, char>>();
                using (var cmd = cn.CreateCommand())
                {
                    cmd.CommandText = "PRAGMA table_info([" + table + "])";
                    using (var r = cmd.ExecuteReader())
                        while (r.Read()) s.Add(new KeyValuePair<string, char>(r.GetString(1), CompanyDb.Kind(r.IsDBNull(2) ? "" : r.GetString(2))));
                }
                if (s.Count == 0) throw new COMException("Table " + table + " does not exist", -1);
                schemas[table] = s;
                return s;
            }
        }

        public bool Has(string col) { return kinds.ContainsKey(col); }
        public char Kind(string col) { char k; return kinds.TryGetValue(col, out k) ? k : 'T'; }

        public object this[string col]
        {
            get
            {
                object v;
                if (!values.TryGetValue(col, out v)) throw new COMException("Invalid field name '" + col + "' in " + Table, -1);
                return v;
            }
            set
            {
                if (!kinds.ContainsKey(col)) throw new COMException("Invalid field name '" + col + "' in " + Table, -1);
                values[col] = value ?? DBNull.Value;
            }
        }

        public void Set(string col, object v) { this[col] = DiValue.In(v, Kind(col)); }
        public object Get(string col) { return DiValue.Out(this[col], Kind(col)); }
        public string Str(string col) { return Convert.ToString(Get(col)); }
        public int Int(string col) { return Convert.ToInt32(Get(col)); }
        public double Dbl(string col) { return Convert.ToDouble(Get(col)); }
        public DateTime Date(string col) { return (DateTime)Get(col); }
        public bool Empty(string col) { var v = this[col]; return v is DBNull || Convert.ToString(v) == ""; }

        /// <summary>Reads the rows of the table where the columns have these values.</summary>
        public static List<Row> Load(Company co, string table, string where, params object[] args)
        {
            var rows = new List<Row>();
            using (var cmd = co.Cn.CreateCommand())
            {
                cmd.CommandText = "SELECT * FROM [" + table + "] WHERE " + where;
                for (int i = 0; i < args.Length; i++) CompanyDb.Param(cmd, "@p" + i, args[i]);
                using (var r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        var row = new Row(co, table);
                        for (int i = 0; i < r.FieldCount; i++)
                            row.values[r.GetName(i)] = r.IsDBNull(i) ? DBNull.Value : row.Kind(r.GetName(i)) == 'D' ? r.GetString(i) : r.GetValue(i);
                        rows.Add(row);
                    }
            }
            return rows;
        }

        public void Insert(Company co)
        {
            using (var cmd = co.Cn.CreateCommand())
            {
                var cols = Columns.Where(c => !(values[c] is DBNull)).ToList();
                cmd.CommandText = "INSERT INTO [" + Table + "] (" + string.Join(", ", cols.Select(c => "[" + c + "]")) + ") VALUES (" + string.Join(", ", cols.Select((c, i) => "@p" + i)) + ")";
                if (cols.Count == 0) cmd.CommandText = "INSERT INTO [" + Table + "] DEFAULT VALUES";
                for (int i = 0; i < cols.Count; i++) CompanyDb.Param(cmd, "@p" + i, values[cols[i]]);
                cmd.ExecuteNonQuery();
            }
        }

        public int Update(Company co, params string[] keys)
        {
            using (var cmd = co.Cn.CreateCommand())
            {
                var cols = Columns.Where(c => !keys.Contains(c, StringComparer.OrdinalIgnoreCase)).ToList();
                cmd.CommandText = "UPDATE [" + Table + "] SET " + (cols.Count == 0 ? "[" + keys[0] + "] = [" + keys[0] + "]" : string.Join(", ", cols.Select((c, i) => "[" + c + "] = @p" + i))) + // a header of its key alone
                    " WHERE " + string.Join(" AND ", keys.Select((k, i) => "[" + k + "] = @k" + i));
                for (int i = 0; i < cols.Count; i++) CompanyDb.Param(cmd, "@p" + i, values[cols[i]]);
                for (int i = 0; i < keys.Length; i++) CompanyDb.Param(cmd, "@k" + i, values[keys[i]]);
                return cmd.ExecuteNonQuery();
            }
        }

        public Row Copy(Company co)
        {
            var r = new Row(co, Table);
            foreach (var c in Columns) r.values[c] = values[c];
            return r;
        }

        /// <summary>The row as the DI API's XML: one element per property (map: property, column; null: the columns),
        /// then the user fields; dates as yyyyMMdd.</summary>
        public void ToXml(StringBuilder sb, string[,] map, IEnumerable<KeyValuePair<string, string>> always)
        {
            sb.Append("<row>");
            var done = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            if (always != null)
                foreach (var a in always) { Element(sb, a.Key, a.Value); done.Add(a.Key); }
            int n = map == null ? Columns.Count : map.GetLength(0);
            for (int i = 0; i < n; i++)
            {
                string prop = map == null ? Columns[i] : map[i, 0], col = map == null ? Columns[i] : map[i, 1];
                if (done.Contains(prop) || !kinds.ContainsKey(col) || values[col] is DBNull) continue;
                Element(sb, prop, XmlValue(col));
            }
            if (map != null)
                foreach (var c in Columns)
                    if (c.StartsWith("U_", StringComparison.OrdinalIgnoreCase) && !(values[c] is DBNull)) Element(sb, c, XmlValue(c));
            sb.Append("</row>");
        }

        private string XmlValue(string col)
        {
            var v = Get(col);
            return v is DateTime ? ((DateTime)v).ToString("yyyyMMdd", TSql.Inv) : Convert.ToString(v, TSql.Inv);
        }

        private static void Element(StringBuilder sb, string name, string value)
        {
            sb.Append("<").Append(name).Append(">").Append(System.Security.SecurityElement.Escape(value)).Append("</").Append(name).Append(">");
        }

        /// <summary>Reads a row of the DI API's XML: the properties of the map (and the user fields), or the columns.</summary>
        public void FromXml(System.Xml.XmlNode row, string[,] map)
        {
            foreach (System.Xml.XmlNode n in row.ChildNodes)
            {
                string col = null;
                if (map == null || n.Name.StartsWith("U_", StringComparison.OrdinalIgnoreCase)) col = n.Name;
                else for (int i = 0; i < map.GetLength(0); i++) if (string.Equals(map[i, 0], n.Name, StringComparison.OrdinalIgnoreCase)) col = map[i, 1];
                if (col != null && kinds.ContainsKey(col)) values[col] = DiValue.In(n.InnerText, Kind(col));
            }
        }
    }

    /// <summary>A business object stored as a header row of a table, plus optional lines.</summary>
    public abstract class DiObject
    {
        internal readonly Company Co;
        internal readonly string Table, Key;
        internal Row Head;
        internal bool Loaded;

        internal DiObject(Company co, string table, string key)
        {
            Co = co; Table = table; Key = key;
            Head = new Row(co, table);
        }

        public UserFields UserFields { get { return new UserFields(Head); } }

        /// <summary>The object's code in ONNM, where the host keeps its next key (null: none).</summary>
        internal virtual string ObjectCode { get { return null; } }

        /// <summary>The next key when the host assigns it on Add (null: the caller gives the key): ONNM's AutoKey,
        /// or past the highest key when rows were written around it; ONNM then points past it.</summary>
        internal virtual object NextKey()
        {
            int key = (int)NextNumber(Table, Key);
            if (ObjectCode == null) return key;
            var onnm = Row.Load(Co, "ONNM", "ObjectCode = @p0", ObjectCode);
            if (onnm.Count == 0) return key;
            key = Math.Max(key, onnm[0].Int("AutoKey"));
            onnm[0]["AutoKey"] = (long)(key + 1);
            onnm[0].Update(Co, "ObjectCode");
            return key;
        }

        internal object NextNumber(string table, string col)
        {
            var dt = CompanyDb.Query(Co.Cn, "SELECT COALESCE(MAX(CAST([" + col + "] AS INTEGER)), 0) + 1 FROM [" + table + "]");
            return Convert.ToInt32(dt.Rows[0][0]);
        }

        /// <summary>Why the object can't be added or updated (a missing mandatory value...), or null.</summary>
        internal virtual string Check() { return null; }
        internal virtual void LoadLines() { }
        internal virtual void SaveLines() { }
        internal virtual void BeforeSave(bool adding) { }

        internal bool Load(object key)
        {
            if (key == null || key is DBNull || Convert.ToString(key) == "") return false;
            var rows = Row.Load(Co, Table, "[" + Key + "] = @p0", DiValue.In(key, Head.Kind(Key)));
            if (rows.Count == 0) return false;
            Head = rows[0];
            Loaded = true;
            LoadLines();
            return true;
        }

        internal int Save(bool adding)
        {
            if (!adding && !Loaded) return Co.Result(-5002, "No matching records found (ODBC -2028)");
            if (adding && Loaded) return Co.Result(-5002, "The object was read from the database; use Update");
            string sp = "di_" + Guid.NewGuid().ToString("N");
            bool assigned = false, open = false;
            try
            {
                var why = Check();
                if (why != null) return Co.Result(-10, why);
                if (adding && !Head.Empty(Key) && Row.Load(Co, Table, "[" + Key + "] = @p0", Head[Key]).Count > 0)
                    return Co.Result(-2035, "This entry already exists in the following tables (" + Table + ") [" + Key + " = " + Head[Key] + "]");
                CompanyDb.Raw(Co.Cn, "SAVEPOINT " + sp);
                open = true;
                if (adding && Head.Empty(Key)) { var k = NextKey(); if (k != null) { Head[Key] = k; assigned = true; } }
                if (Head.Empty(Key)) throw new COMException("Enter a value for " + Key + " (" + Table + ")", -10);
                BeforeSave(adding);
                if (adding) Head.Insert(Co); else Head.Update(Co, Key);
                SaveLines();
                CompanyDb.Raw(Co.Cn, "RELEASE " + sp);
            }
            catch (Exception ex) when (ex is DbException || ex is COMException || ex is FormatException || ex is InvalidCastException || ex is System.IO.IOException)
            {
                if (open) try { CompanyDb.Raw(Co.Cn, "ROLLBACK TO " + sp + "; RELEASE " + sp); } catch (DbException) { }
                if (assigned) Head[Key] = DBNull.Value;
                var com = ex as COMException;
                return Co.Result(com != null ? com.ErrorCode : -1, CompanyDb.Message(ex));
            }
            if (adding) { Co.NewKey(Head[Key]); Loaded = true; }
            return Co.Result(0, "");
        }

        public int Add() { return Save(true); }
        public int Update() { return Save(false); }

        // the DI API's XML: the element of the object, its properties (property, column), those written always, its lines
        internal virtual string XmlName { get { return Table; } }
        internal virtual string[,] XmlMap { get { return null; } }
        internal virtual IEnumerable<KeyValuePair<string, string>> XmlAlways() { return null; }
        internal virtual DiLines XmlLines { get { return null; } }
        internal virtual string XmlLinesName { get { return null; } }
        internal virtual string[,] XmlLinesMap { get { return null; } }

        /// <summary>The object as the DI API's XML: BOM/BO with AdmInfo/Object, the object's row, then its lines' rows.</summary>
        public string GetAsXML()
        {
            var sb = new StringBuilder("<?xml version=\"1.0\"?><BOM><BO><AdmInfo><Object>" + (ObjectCode ?? Table) + "</Object></AdmInfo>");
            sb.Append("<" + XmlName + ">");
            Head.ToXml(sb, XmlMap, XmlAlways());
            sb.Append("</" + XmlName + ">");
            if (XmlLines != null)
            {
                sb.Append("<" + XmlLinesName + ">");
                foreach (var r in XmlLines.Rows) if (!XmlLines.IsEmpty(r)) r.ToXml(sb, XmlLinesMap, null);
                sb.Append("</" + XmlLinesName + ">");
            }
            sb.Append("</BO></BOM>");
            return sb.ToString();
        }

        public void SaveToFile(string fileName) { System.IO.File.WriteAllText(fileName, GetAsXML()); }

        /// <summary>Reads the DI API's XML (text, or a file) into this object, as a new object: its key is left out.</summary>
        internal void ReadXml(string xmlOrFile)
        {
            var doc = new System.Xml.XmlDocument();
            if (xmlOrFile.TrimStart().StartsWith("<")) doc.LoadXml(xmlOrFile); else doc.LoadXml(System.IO.File.ReadAllText(xmlOrFile));
            var head = doc.SelectSingleNode("/BOM/BO/" + XmlName + "/row") ?? doc.SelectSingleNode("/BOM/BO/*[2]/row");
            Head = new Row(Co, Table);
            Loaded = false;
            if (head != null) { Head.FromXml(head, XmlMap); Head[Key] = DBNull.Value; }
            if (XmlLines == null) return;
            XmlLines.Rows.Clear();
            var rows = doc.SelectNodes("/BOM/BO/" + XmlLinesName + "/row");
            if (rows.Count == 0) rows = doc.SelectNodes("/BOM/BO/*[3]/row");
            foreach (System.Xml.XmlNode n in rows)
            {
                var r = new Row(Co, XmlLines.Table);
                r.FromXml(n, XmlLinesMap);
                r[XmlLines.Parent] = DBNull.Value;
                XmlLines.Rows.Add(r);
            }
            if (XmlLines.Rows.Count == 0) XmlLines.Rows.Add(new Row(Co, XmlLines.Table));
            XmlLines.Cur = 0;
        }
    }

    /// <summary>The lines of a business object: rows of a line table, one of them current.</summary>
    public abstract class DiLines
    {
        internal readonly DiObject Owner;
        internal readonly string Table, Parent, LineCol;
        internal List<Row> Rows = new List<Row>();
        internal int Cur;

        internal DiLines(DiObject owner, string table, string parent, string lineCol)
        {
            Owner = owner; Table = table; Parent = parent; LineCol = lineCol;
            Rows.Add(new Row(owner.Co, table));
        }

        internal Row R { get { return Rows[Cur]; } }

        public int Count { get { return Rows.Count; } }

        public void SetCurrentLine(int lineNum)
        {
            if (lineNum < 0 || lineNum >= Rows.Count) throw new COMException("Invalid row " + lineNum, -1);
            Cur = lineNum;
        }

        public void Add() { Rows.Add(new Row(Owner.Co, Table)); Cur = Rows.Count - 1; }

        public UserFields UserFields { get { return new UserFields(R); } }

        /// <summary>A line without any of these values is left out when saving.</summary>
        internal abstract bool IsEmpty(Row r);

        internal virtual int FirstLine { get { return 0; } }

        internal void Load(object key)
        {
            Rows = Row.Load(Owner.Co, Table, "[" + Parent + "] = @p0 ORDER BY [" + LineCol + "]", key);
            if (Rows.Count == 0) Rows.Add(new Row(Owner.Co, Table));
            Cur = 0;
        }

        /// <summary>
        /// All the parent's lines are deleted and the non-empty ones are written again, numbered
        /// from FirstLine in list order, so a line kept across an Update can get a new line number;
        /// in the DI API a saved document line keeps its LineNum.
        /// </summary>
        internal void Save()
        {
            var key = Owner.Head[Owner.Key];
            using (var cmd = Owner.Co.Cn.CreateCommand())
            {
                cmd.CommandText = "DELETE FROM [" + Table + "] WHERE [" + Parent + "] = @p0";
                CompanyDb.Param(cmd, "@p0", key);
                cmd.ExecuteNonQuery();
            }
            int n = FirstLine;
            foreach (var r in Rows)
            {
                if (IsEmpty(r)) continue;
                r[Parent] = key;
                r[LineCol] = (long)n++;
                r.Insert(Owner.Co);
            }
        }
    }
}
