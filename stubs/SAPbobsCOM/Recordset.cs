// Stand-in of the host's DI API Recordset, Fields, Field and UserFields (SAPbobsCOM), for the add-on: query results
// of the company database, and the user fields (U_*) of a business object's row, with the DI API's typed values.
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SAPbobsCOM
{
    /// <summary>A value as the DI API gives it: a null becomes the empty value of the column's type.</summary>
    internal static class DiValue
    {
        internal static readonly DateTime NullDate = new DateTime(1899, 12, 30);

        internal static object Out(object v, char kind)
        {
            if (v == null || v is DBNull)
                return kind == 'D' ? (object)NullDate : kind == 'I' ? 0 : kind == 'R' ? (object)0.0 : "";
            switch (kind)
            {
                case 'D': DateTime d; return TSql.TryDate(v, out d) ? d : NullDate;
                case 'I': return v is int ? v : Convert.ToInt32(Convert.ToDouble(v, TSql.Inv));
                case 'R': return v is double ? v : Convert.ToDouble(v, TSql.Inv);
                case 'T': return v is string ? v : v is double ? ((double)v).ToString(TSql.Inv) : Convert.ToString(v, TSql.Inv);
                default: return v;
            }
        }

        // a number; text is read in the user's culture (as the host reads it), else invariant
        private static double Num(object v)
        {
            var s = v as string;
            if (s == null) return Convert.ToDouble(v, TSql.Inv);
            double d;
            const System.Globalization.NumberStyles f = System.Globalization.NumberStyles.Float;
            if (double.TryParse(s, f, System.Globalization.CultureInfo.CurrentCulture, out d) || double.TryParse(s, f, TSql.Inv, out d)) return d;
            throw new COMException("Invalid numeric value: " + s, -10);
        }

        /// <summary>A value written through the DI API, as stored in a column of that kind.</summary>
        internal static object In(object v, char kind)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is Enum) v = Convert.ToInt32(v);
            switch (kind)
            {
                case 'D':
                    DateTime d;
                    if (v is string && ((string)v).Trim() == "") return DBNull.Value;
                    if (!TSql.TryDate(v, out d) && !DateTime.TryParse(Convert.ToString(v), out d)) throw new COMException("Invalid date value: " + v, -10);
                    return d == NullDate || d == DateTime.MinValue ? (object)DBNull.Value : TSql.DateText(d.Date); // a date field keeps the day only
                case 'I':
                    if (v is string && ((string)v).Trim() == "") return DBNull.Value;
                    if (v is DateTime) return (long)(((DateTime)v).Hour * 100 + ((DateTime)v).Minute); // a time field (st_Time) keeps HHmm
                    return Convert.ToInt64(Num(v));
                case 'R':
                    if (v is string && ((string)v).Trim() == "") return DBNull.Value;
                    return Num(v);
                default:
                    if (v is DateTime) return TSql.DateText((DateTime)v);
                    if (v is double) return ((double)v).ToString(TSql.Inv);
                    return Convert.ToString(v, TSql.Inv);
            }
        }
    }

    public class Field
    {
        private readonly Func<object> getter;
        private readonly Action<object> setter;
        private readonly char kind;

        internal Field(string name, char kind, Func<object> get, Action<object> set)
        {
            Name = name; this.kind = kind; getter = get; setter = set;
        }

        public string Name { get; private set; }

        public object Value
        {
            get { return DiValue.Out(getter(), kind); }
            set
            {
                if (setter == null) throw new COMException("Field " + Name + " is read-only", -10);
                setter(DiValue.In(value, kind));
            }
        }

        public void SetNullValue() { if (setter != null) setter(DBNull.Value); }

        public object DefaultValue { get { return DiValue.Out(null, kind); } }
    }

    public class Fields
    {
        private readonly List<Field> list;
        internal Fields(List<Field> list) { this.list = list; }

        public int Count { get { return list.Count; } }

        [IndexerName("Item")]
        public Field this[object index]
        {
            get
            {
                if (index is string)
                {
                    foreach (var f in list) if (string.Equals(f.Name, (string)index, StringComparison.OrdinalIgnoreCase)) return f;
                    throw new COMException("Invalid field name '" + index + "'", -1);
                }
                int i = Convert.ToInt32(index);
                if (i < 0 || i >= list.Count) throw new COMException("Invalid field index " + i, -1);
                return list[i];
            }
        }
    }

    public class UserFields
    {
        internal UserFields(Row row)
        {
            var list = new List<Field>();
            foreach (var c in row.Columns)
                if (c.StartsWith("U_", StringComparison.OrdinalIgnoreCase))
                {
                    string col = c;
                    list.Add(new Field(col, row.Kind(col), () => row[col], v => row[col] = v));
                }
            Fields = new Fields(list);
        }

        public Fields Fields { get; private set; }
    }

    public class Recordset
    {
        private readonly Company company;
        private DataTable table = new DataTable();
        private int pos;

        internal Recordset(Company company) { this.company = company; }

        internal static Recordset Of(Company company, DataTable table)
        {
            var rs = new Recordset(company);
            rs.table = table;
            return rs;
        }

        /// <summary>Runs the statement; a failing one throws with the database's message.</summary>
        public void DoQuery(string queryStr)
        {
            query = queryStr;
            try { table = CompanyDb.Query(company.Cn, queryStr); }
            catch (Exception ex) when (ex is Mono.Data.Sqlite.SqliteException || ex is FormatException || ex is ArgumentException)
            {
                throw new COMException(CompanyDb.Message(ex) + " [" + queryStr + "]", -1);
            }
            pos = 0;
        }

        public int RecordCount { get { return table.Rows.Count; } }
        public bool EoF { get { return pos >= table.Rows.Count; } }
        public void MoveNext() { if (pos < table.Rows.Count) pos++; }

        public Fields Fields
        {
            get
            {
                var list = new List<Field>();
                foreach (DataColumn c in table.Columns)
                {
                    var col = c;
                    char kind = col.DataType == typeof(DateTime) ? 'D' : col.DataType == typeof(int) ? 'I' : col.DataType == typeof(double) ? 'R' : col.DataType == typeof(string) ? 'T' : Guess(col);
                    list.Add(new Field(col.Caption, kind, () => pos < table.Rows.Count ? table.Rows[pos][col] : null, null));
                }
                return new Fields(list);
            }
        }

        // an expression column: the kind of its values (text that is all dates, as the database stores them, is a date);
        // all null counts as text, but an aggregate of integers (as SQL Server types it) is an integer, 0 when null
        private char Guess(DataColumn col)
        {
            char kind = System.Text.RegularExpressions.Regex.IsMatch(col.Caption, @"(?i)^\s*(count\s*\(|(max|min|sum)\s*\(\s*cast\s*\(.*\bas\s+(int|integer|bigint|smallint)\s*\)\s*\)\s*$)") ? 'I' : 'T';
            foreach (DataRow r in table.Rows)
            {
                var v = r[col];
                if (v is int || v is long) return 'I';
                if (v is double) return 'R';
                if (v is string)
                {
                    if (!System.Text.RegularExpressions.Regex.IsMatch((string)v, @"^\d{4}-\d\d-\d\d( \d\d:\d\d:\d\d)?$")) return 'T';
                    kind = 'D';
                }
            }
            return kind == 'T' && DateAggregate(col.Caption) ? 'D' : kind;
        }

        // MAX/MIN of a date column is a date, as SQL Server types it, also when it is null; the column
        // may stand under an alias given in the query (MAX(col) AS alias, also through a subquery)
        private string query = "";
        private bool DateAggregate(string caption)
        {
            const string agg = @"(?i)(max|min)\s*\(\s*(\[?\w+\]?\.)?\[?(\w+)\]?\s*\)";
            var m = System.Text.RegularExpressions.Regex.Match(caption, "^\\s*" + agg + "\\s*$");
            string name = m.Success ? m.Groups[3].Value : caption;
            for (int i = 0; i < 3 && System.Text.RegularExpressions.Regex.IsMatch(name, @"^\w+$"); i++)
            {
                if (i > 0 || m.Success)
                    using (var cmd = company.Cn.CreateCommand())
                    {
                        cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type='table' AND p.name=@n COLLATE NOCASE AND p.type IN ('DATETIME','DATE')";
                        var p = cmd.CreateParameter(); p.ParameterName = "@n"; p.Value = name; cmd.Parameters.Add(p);
                        if (Convert.ToInt64(cmd.ExecuteScalar()) > 0) return true;
                    }
                m = System.Text.RegularExpressions.Regex.Match(query, agg + @"\s*(as\s+)?\[?" + name + @"\]?\b");
                if (!m.Success) return false;
                name = m.Groups[3].Value;
            }
            return false;
        }
    }
}
