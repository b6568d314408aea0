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
                cmd.CommandText = "UPDATE [" + Table + "] SET " + string.Join(", ", cols.Select((c, i) => "[" + c + "] = @p" + i)) +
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

        public void ToXml(StringBuilder sb, string element)
        {
            sb.Append("<row>");
            foreach (var c in Columns)
                if (!(values[c] is DBNull)) sb.Append("<").Append(c).Append(">").Append(System.Security.SecurityElement.Escape(Convert.ToString(values[c], TSql.Inv))).Append("</").Append(c).Append(">");
            sb.Append("</row>");
        }

        public void FromXml(System.Xml.XmlNode row)
        {
            foreach (System.Xml.XmlNode n in row.ChildNodes)
                if (kinds.ContainsKey(n.Name)) values[n.Name] = DiValue.In(n.InnerText, Kind(n.Name));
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

        /// <summary>The object as XML (header row, then the rows of its lines).</summary>
        public string GetAsXML()
        {
            var sb = new StringBuilder("<?xml version=\"1.0\"?><BOM><BO><AdmInfo><Object>" + Table + "</Object></AdmInfo><" + Table + ">");
            Head.ToXml(sb, Table);
            sb.Append("</" + Table + ">");
            foreach (var l in AllLines()) { sb.Append("<" + l.Key + ">"); foreach (var r in l.Value) r.ToXml(sb, l.Key); sb.Append("</" + l.Key + ">"); }
            sb.Append("</BO></BOM>");
            return sb.ToString();
        }

        public void SaveToFile(string fileName) { System.IO.File.WriteAllText(fileName, GetAsXML()); }

        internal virtual IEnumerable<KeyValuePair<string, List<Row>>> AllLines() { yield break; }

        /// <summary>Reads an XML written by GetAsXML/SaveToFile into this object (as a new object: keys left out).</summary>
        internal void ReadXml(string xmlOrFile)
        {
            var doc = new System.Xml.XmlDocument();
            if (xmlOrFile.TrimStart().StartsWith("<")) doc.LoadXml(xmlOrFile); else doc.Load(xmlOrFile);
            var head = doc.SelectSingleNode("//BO/*[2]/row");
            Head = new Row(Co, Table);
            Loaded = false;
            if (head != null) { Head.FromXml(head); Head[Key] = DBNull.Value; }
            ReadLines(doc);
        }

        internal virtual void ReadLines(System.Xml.XmlDocument doc) { }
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

        internal void Load(object key)
        {
            Rows = Row.Load(Owner.Co, Table, "[" + Parent + "] = @p0 ORDER BY [" + LineCol + "]", key);
            if (Rows.Count == 0) Rows.Add(new Row(Owner.Co, Table));
            Cur = 0;
        }

        internal void Save()
        {
            var key = Owner.Head[Owner.Key];
            using (var cmd = Owner.Co.Cn.CreateCommand())
            {
                cmd.CommandText = "DELETE FROM [" + Table + "] WHERE [" + Parent + "] = @p0";
                CompanyDb.Param(cmd, "@p0", key);
                cmd.ExecuteNonQuery();
            }
            int n = 0;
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
