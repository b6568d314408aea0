// Stand-in of the SAP Business One UI API (SAPbouiCOM): a form's data sources (user data
// sources, DB data sources, data tables), conditions and choose-from-lists. Their queries run on
// the company database of the DI API stand-in, through its one T-SQL translation place
// (SAPbobsCOM.CompanyDb); the values of conditions go to the database as parameters.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using System.Text;
using SD = System.Data;

namespace SAPbouiCOM
{
    public class DataSources
    {
        internal DataSources()
        {
            UserDataSources = new UserDataSources();
            DBDataSources = new DBDataSources();
            DataTables = new DataTables();
        }
        public UserDataSources UserDataSources { get; private set; }
        public DBDataSources DBDataSources { get; private set; }
        public DataTables DataTables { get; private set; }
    }

    public interface IUserDataSource
    {
        string Value { get; set; }
        string ValueEx { get; set; }
    }

    public class UserDataSource : IUserDataSource
    {
        internal UserDataSource(string uid, BoDataType type = BoDataType.dt_SHORT_TEXT) { UID = uid; DataType = type; Value = ""; }
        internal readonly string UID;
        internal readonly BoDataType DataType;
        private string raw = "";
        // A date source keeps the day, yyyyMMdd in ValueEx: it takes the date as the add-on or the
        // user writes it (yyyyMMdd, ddMMyyyy as typed, or as shown) and shows it in Value in the
        // client's short date format.
        public string Value
        {
            get { return DataType == BoDataType.dt_DATE && raw != "" ? DateTime.ParseExact(raw, "yyyyMMdd", CultureInfo.InvariantCulture).ToString("d") : raw; }
            set { ValueEx = value; }
        }
        public string ValueEx
        {
            get { return raw; }
            set
            {
                raw = value ?? "";
                DateTime d;
                if (DataType != BoDataType.dt_DATE || raw == "") return;
                if (DateTime.TryParseExact(raw, new[] { "yyyyMMdd", "ddMMyyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out d) || DateTime.TryParse(raw, out d)) raw = d.ToString("yyyyMMdd");
                else throw new ArgumentException("Invalid date \"" + value + "\"");
            }
        }
    }

    public class UserDataSources
    {
        internal readonly List<UserDataSource> List = new List<UserDataSource>();

        public UserDataSource this[object Index]
        {
            get
            {
                if (!(Index is string)) return List[Convert.ToInt32(Index)];
                foreach (var u in List) if (string.Equals(u.UID, (string)Index, StringComparison.OrdinalIgnoreCase)) return u;
                throw new ArgumentException("UserDataSource \"" + Index + "\" not found");
            }
        }

        public UserDataSource Add(string UID, BoDataType DataType, int Length = 0)
        {
            return Add(UID, DataType);
        }

        internal UserDataSource Add(string uid, BoDataType type = BoDataType.dt_SHORT_TEXT)
        {
            foreach (var u in List) if (string.Equals(u.UID, uid, StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("UserDataSource \"" + uid + "\" already exists");
            var n = new UserDataSource(uid, type);
            List.Add(n);
            return n;
        }
    }

    public class DBDataSources
    {
        internal readonly List<DBDataSource> List = new List<DBDataSource>();

        public DBDataSource this[object Index]
        {
            get
            {
                if (!(Index is string)) return List[Convert.ToInt32(Index)];
                foreach (var d in List) if (string.Equals(d.TableName, (string)Index, StringComparison.OrdinalIgnoreCase)) return d;
                throw new ArgumentException("DBDataSource \"" + Index + "\" not found");
            }
        }

        internal DBDataSource Add(string TableName)
        {
            foreach (var d in List) if (string.Equals(d.TableName, TableName, StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("DBDataSource \"" + TableName + "\" already exists");
            var n = new DBDataSource(TableName);
            List.Add(n);
            return n;
        }
    }

    /// <summary>Rows of one table of the company database, with a current row (Offset).</summary>
    public class DBDataSource
    {
        internal SD.DataTable T;
        internal DBDataSource(string table) { TableName = table; }
        public string TableName { get; private set; }
        public int Offset { get; set; }
        public int Size { get { return Rows.Rows.Count; } }

        private SD.DataTable Rows
        {
            get { return T ?? (T = Db.Select(TableName, " WHERE 1=0", new List<object>())); }
        }

        /// <summary>Loads the rows that meet the conditions (all rows without conditions).</summary>
        public void Query(Conditions Conditions = null)
        {
            var args = new List<object>();
            string where = Conditions == null ? "" : Conditions.Where(args);
            T = Db.Select(TableName, where == "" ? "" : " WHERE " + where, args);
            Offset = 0;
        }

        public string GetValue(object Index, int RecordNumber)
        {
            var r = Row(RecordNumber);
            object v = Index is string ? r[(string)Index] : r[Convert.ToInt32(Index)];
            return Db.Text(v);
        }

        public void SetValue(object Index, int RecordNumber, string Value)
        {
            var r = Row(RecordNumber);
            var c = Index is string ? Rows.Columns[(string)Index] : Rows.Columns[Convert.ToInt32(Index)];
            if (c == null) throw new ArgumentException("Column \"" + Index + "\" not in " + TableName);
            c.ReadOnly = false;
            r[c] = c.DataType == typeof(DateTime) ? Db.Date(Value) : string.IsNullOrEmpty(Value) ? (object)DBNull.Value : Value;
        }

        internal void InsertRecord(int RecordNumber)
        {
            foreach (SD.DataColumn c in Rows.Columns) { c.AllowDBNull = true; c.ReadOnly = false; }
            Rows.Rows.InsertAt(Rows.NewRow(), RecordNumber);
        }

        internal void Clear() { Rows.Rows.Clear(); Offset = 0; }

        private SD.DataRow Row(int n)
        {
            if (n < 0 || n >= Rows.Rows.Count) throw new ArgumentException("Record " + n + " out of range in " + TableName);
            return Rows.Rows[n];
        }
    }

    public class DataTables
    {
        internal readonly List<DataTable> List = new List<DataTable>();

        public DataTable this[object Index]
        {
            get
            {
                if (!(Index is string)) return List[Convert.ToInt32(Index)];
                foreach (var d in List) if (d.UniqueID == (string)Index) return d;
                throw new ArgumentException("DataTable \"" + Index + "\" not found");
            }
        }

        /// <summary>The data table an item bound to that name shows (none when a DB data source has the name).</summary>
        internal DataTable Bound(string uid, DataSources ds)
        {
            if (ds.DBDataSources.List.Exists(d => string.Equals(d.TableName, uid, StringComparison.OrdinalIgnoreCase))) return null;
            return List.Find(d => d.UniqueID == uid);
        }

        public DataTable Add(string UID)
        {
            foreach (var d in List) if (d.UniqueID == UID) throw new ArgumentException("DataTable \"" + UID + "\" already exists");
            var n = new DataTable(UID);
            List.Add(n);
            return n;
        }
    }

    public interface IDataTable
    {
        object GetValue(object Column, int rowIndex);
    }

    /// <summary>A table of values, filled by a query on the company database.</summary>
    public class DataTable : IDataTable
    {
        internal SD.DataTable T = new SD.DataTable();
        internal DataTable(string uid) { UniqueID = uid; Rows = new DataRows(this); }
        public string UniqueID { get; private set; }
        public DataRows Rows { get; private set; }

        private bool empty;

        /// <summary>Runs the query.</summary>
        public void ExecuteQuery(string Query)
        {
            T = SAPbobsCOM.CompanyDb.Query(SAPbobsCOM.CompanyDb.Connection, Query);
            empty = T.Rows.Count == 0;
            if (empty) T.Rows.Add(T.NewRow()); // the client keeps one empty row: Rows.Count = 1, IsEmpty = True
        }

        /// <summary>True when the last query gave no row.</summary>
        public bool IsEmpty { get { return empty || T.Rows.Count == 0; } }

        /// <summary>What an item bound to the column shows: row 0, as text ("" when empty).</summary>
        internal string Cell(string column)
        {
            var c = Col(column);
            return T.Rows.Count == 0 ? "" : Db.Text(T.Rows[0][c]);
        }

        /// <summary>What an item bound to the column writes: row 0 (added when there is none).</summary>
        internal void SetCell(string column, string value)
        {
            var c = Col(column);
            if (T.Rows.Count == 0) T.Rows.Add(T.NewRow());
            c.ReadOnly = false;
            T.Rows[0][c] = string.IsNullOrEmpty(value) ? DBNull.Value : c.DataType == typeof(DateTime) ? Db.Date(value) : value;
        }

        /// <summary>The cell's value; an empty cell gives "" (text), 0 (number) or 1899-12-30 (date).</summary>
        public object GetValue(object Column, int rowIndex)
        {
            var c = Col(Column);
            // a query without result leaves the client's one empty row: row 0 reads as ""
            if (rowIndex < 0 || rowIndex >= Math.Max(T.Rows.Count, 1)) throw new ArgumentException("Row " + rowIndex + " out of range in " + UniqueID);
            if (T.Rows.Count == 0) return "";
            object v = T.Rows[rowIndex][c];
            if (v != DBNull.Value) return v;
            if (c.DataType == typeof(string) || c.DataType == typeof(object)) return "";
            if (c.DataType == typeof(DateTime)) return new DateTime(1899, 12, 30);
            return Convert.ChangeType(0, c.DataType);
        }

        public void SetValue(object Column, int rowIndex, object Value)
        {
            var c = Col(Column);
            c.ReadOnly = false;
            // writing the empty row left by a query without result makes it a row of the table
            if (rowIndex == 0 && T.Rows.Count == 0) T.Rows.Add(T.NewRow());
            T.Rows[rowIndex][c] = Value ?? DBNull.Value;
        }

        private SD.DataColumn Col(object column)
        {
            var c = column is string ? T.Columns[(string)column] : T.Columns.Count > Convert.ToInt32(column) ? T.Columns[Convert.ToInt32(column)] : null;
            if (c == null) throw new ArgumentException("Column \"" + column + "\" not in " + UniqueID);
            return c;
        }
    }

    public class DataRows
    {
        private readonly DataTable table;
        internal DataRows(DataTable t) { table = t; }
        public int Count { get { return table.T.Rows.Count; } }
    }

    // ---- conditions and choose-from-lists ----

    public class Condition
    {
        public string Alias { get; set; }
        public BoConditionOperation Operation { get; set; }
        public string CondVal { get; set; }
        public BoConditionRelationship Relationship { get; set; }
        public int BracketOpenNum { get; set; }
        public int BracketCloseNum { get; set; }
    }

    public class Conditions
    {
        internal readonly List<Condition> List = new List<Condition>();

        public Condition Add()
        {
            var c = new Condition();
            List.Add(c);
            return c;
        }

        public int Count { get { return List.Count; } }

        public Condition this[object Index] { get { return List[Convert.ToInt32(Index)]; } }

        /// <summary>The WHERE text, values taken as parameters (appended to args).</summary>
        internal string Where(List<object> args)
        {
            var sb = new StringBuilder();
            foreach (var c in List)
            {
                sb.Append(new string('(', c.BracketOpenNum));
                string col = "[" + (c.Alias ?? "").Replace("]", "]]") + "]";
                string p = "@p" + args.Count;
                switch ((int)c.Operation)
                {
                    case 1: sb.Append(col + " = " + p); args.Add(c.CondVal); break;
                    case 2: sb.Append(col + " > " + p); args.Add(c.CondVal); break;
                    case 3: sb.Append(col + " < " + p); args.Add(c.CondVal); break;
                    case 4: sb.Append(col + " >= " + p); args.Add(c.CondVal); break;
                    case 5: sb.Append(col + " <= " + p); args.Add(c.CondVal); break;
                    case 6: sb.Append(col + " <> " + p); args.Add(c.CondVal); break;
                    case 7: sb.Append(col + " LIKE " + p); args.Add("%" + c.CondVal + "%"); break;
                    case 13: sb.Append(col + " IS NULL"); break;
                    case 14: sb.Append(col + " IS NOT NULL"); break;
                    default: throw new NotSupportedException("Condition operation " + (int)c.Operation);
                }
                sb.Append(new string(')', c.BracketCloseNum));
                if (c.Relationship == BoConditionRelationship.cr_AND) sb.Append(" AND ");
                else if (c.Relationship == BoConditionRelationship.cr_OR) sb.Append(" OR ");
            }
            return sb.ToString();
        }
    }

    /// <summary>A list of the rows of a business object's table that the user picks from.</summary>
    public class ChooseFromList
    {
        private Conditions conditions = new Conditions();
        internal ChooseFromList(string uid, string objectType) { UniqueID = uid; ObjectType = objectType; }
        internal readonly string UniqueID, ObjectType;

        public void SetConditions(Conditions Conditions) { conditions = Conditions ?? new Conditions(); }

        // Object type -> table of the company database.
        private static readonly Dictionary<string, string> Tables = new Dictionary<string, string>
        {
            { "2", "OCRD" }, { "4", "OITM" }, { "13", "OINV" }, { "15", "ODLN" }, { "17", "ORDR" }, { "23", "OQUT" },
            { "176", "OINS" }, { "190", "OCTR" }, { "191", "OSCL" }, { "197", "OCTT" }
        };

        /// <summary>The rows picked: those whose first column is one of the keys; the first row
        /// when no key is given; Nothing when the user closes the list (keys Nothing).</summary>
        internal DataTable Pick(string[] keys)
        {
            if (keys == null) return null;
            string table;
            if (!Tables.TryGetValue(ObjectType, out table))
            {
                if (ObjectType.StartsWith("@") || ObjectType.Length > 0 && !char.IsDigit(ObjectType[0])) table = "@" + ObjectType.TrimStart('@');
                else throw new NotSupportedException("Choose-from-list of object type " + ObjectType);
            }
            var args = new List<object>();
            string where = conditions.Where(args);
            var all = Db.Select(table, where == "" ? "" : " WHERE " + where, args);
            var dt = new DataTable(UniqueID) { T = all.Clone() };
            foreach (SD.DataRow r in all.Rows)
            {
                if (keys.Length == 0 ? dt.T.Rows.Count == 0 : Array.IndexOf(keys, Db.Text(r[0])) >= 0) dt.T.ImportRow(r);
            }
            return dt.T.Rows.Count == 0 ? null : dt;
        }
    }

    internal static class Db
    {
        /// <summary>SELECT * FROM the table with a WHERE whose values are parameters @p0, @p1...</summary>
        internal static SD.DataTable Select(string table, string where, List<object> args)
        {
            DbConnection cn = SAPbobsCOM.CompanyDb.Connection;
            string sql = SAPbobsCOM.CompanyDb.Translate("SELECT * FROM [" + table.Replace("]", "]]") + "]" + where);
            using (DbCommand cmd = cn.CreateCommand())
            {
                cmd.CommandText = sql;
                for (int i = 0; i < args.Count; i++)
                {
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@p" + i;
                    p.Value = args[i] ?? DBNull.Value;
                    cmd.Parameters.Add(p);
                }
                var t = new SD.DataTable(table);
                using (var rd = cmd.ExecuteReader())
                {
                    // Columns declared as dates hold DateTime values, whatever text the database keeps.
                    for (int i = 0; i < rd.FieldCount; i++)
                    {
                        string decl = (rd.GetDataTypeName(i) ?? "").ToUpperInvariant();
                        t.Columns.Add(rd.GetName(i), decl.Contains("DATE") || decl.Contains("TIME") ? typeof(DateTime) : typeof(object));
                    }
                    while (rd.Read())
                    {
                        var vals = new object[rd.FieldCount];
                        for (int i = 0; i < rd.FieldCount; i++)
                        {
                            object v = rd.IsDBNull(i) ? DBNull.Value : rd.GetValue(i);
                            if (t.Columns[i].DataType == typeof(DateTime) && !(v is DateTime) && v != DBNull.Value) v = Date(Convert.ToString(v, CultureInfo.InvariantCulture));
                            vals[i] = v;
                        }
                        t.Rows.Add(vals);
                    }
                }
                return t;
            }
        }

        /// <summary>A date as the client or the database writes it (yyyyMMdd, yyyy-MM-dd...); "" is no date.</summary>
        internal static object Date(string v)
        {
            if (string.IsNullOrEmpty(v)) return DBNull.Value;
            DateTime d;
            if (DateTime.TryParseExact(v, new[] { "yyyyMMdd", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
            return DateTime.Parse(v, CultureInfo.InvariantCulture);
        }

        /// <summary>A value as the client shows it in a data source: dates yyyyMMdd, numbers invariant.</summary>
        internal static string Text(object v)
        {
            if (v == null || v == DBNull.Value) return "";
            if (v is DateTime) return ((DateTime)v).ToString("yyyyMMdd");
            if (v is IFormattable) return ((IFormattable)v).ToString(null, CultureInfo.InvariantCulture);
            return v.ToString();
        }
    }
}
