// Stand-in of ADO's Recordset, Fields, Field and Stream (see Connection.cs). A recordset reads the
// rows of its statement at Open; RecordCount is known with a client cursor (or a static/keyset
// cursor), -1 with a server forward-only cursor, as with the real library. Field.Type carries
// ADO's DataTypeEnum numbers, worked out from the SQLite column's declared SQL Server type.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using SAPbobsCOM;

namespace ADODB
{
    public class Recordset
    {
        private List<object[]> rows;
        private int pos;
        private Fields fields;

        // Unset (0) until given; Open then takes the connection's.
        public CursorLocationEnum CursorLocation { get; set; }
        public string Source { get; private set; } = "";

        public void Open(object Source, object ActiveConnection, int CursorType = -1, int LockType = -1, int Options = -1)
        {
            if (rows != null) throw AdoError.Ado(3705, "Operation is not allowed when the object is open.", "ADODB.Recordset");
            var cn = ActiveConnection as Connection;
            // Only a Connection object is taken; a connection string, which ADO also accepts and
            // opens a connection for, fails here with error 3001.
            if (cn == null) throw AdoError.Ado(3001, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.", "ADODB.Recordset");
            CursorLocationEnum loc = CursorLocation != 0 ? CursorLocation : cn.CursorLocation;
            // LockType and Options are not read, so a Source given as a table name with adCmdTable
            // (2) runs as it stands, where ADO would select all the table's rows.
            Run(cn, Convert.ToString(Source), loc, CursorType == 1 || CursorType == 3);
            if (rows == null) throw AdoError.Ado(3704, "Operation is not allowed when the object is closed.", "ADODB.Recordset");
        }

        private bool counted;

        internal void Run(Connection cn, string sql, CursorLocationEnum loc, bool staticCursor)
        {
            DbConnection db = cn.Opened();
            Source = sql;
            counted = loc == CursorLocationEnum.adUseClient || staticCursor;
            // One statement at a time on a database, whichever thread sends it.
            lock (db)
            {
                try
                {
                    using (DbCommand cmd = db.CreateCommand())
                    {
                        cmd.CommandText = CompanyDb.Translate(db, sql);
                        using (DbDataReader r = cmd.ExecuteReader())
                        {
                            if (r.FieldCount == 0) return;
                            var list = new List<object[]>();
                            // Every row is read here at once, even under a server cursor, which in
                            // ADO fetches rows as the recordset moves through them.
                            while (r.Read())
                            {
                                var v = new object[r.FieldCount];
                                for (int i = 0; i < v.Length; i++)
                                {
                                    try { v[i] = r.GetValue(i); }
                                    catch (FormatException) { v[i] = DBNull.Value; }
                                }
                                list.Add(v);
                            }
                            var f = new List<Field>();
                            for (int i = 0; i < r.FieldCount; i++) f.Add(new Field(this, i, r.GetName(i), r.GetDataTypeName(i), list));
                            fields = new Fields(f);
                            rows = list;
                            pos = 0;
                        }
                    }
                }
                catch (DbException e) { throw AdoError.Provider(e, cn.ProviderName); }
            }
        }

        private void MustBeOpen()
        {
            if (rows == null) throw AdoError.Ado(3704, "Operation is not allowed when the object is closed.", "ADODB.Recordset");
        }

        public bool EOF { get { MustBeOpen(); return pos >= rows.Count; } }

        public int RecordCount { get { MustBeOpen(); return counted ? rows.Count : -1; } }

        public Fields Fields { get { MustBeOpen(); return fields; } }

        public void MoveNext()
        {
            if (EOF) throw AdoError.Ado(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", "ADODB.Recordset");
            pos++;
        }

        public void Close()
        {
            MustBeOpen();
            rows = null;
            fields = null;
        }

        internal object Current(int i)
        {
            MustBeOpen();
            if (pos >= rows.Count) throw AdoError.Ado(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", "ADODB.Field");
            return rows[pos][i];
        }
    }

    public class Fields : IEnumerable
    {
        private readonly List<Field> list;
        internal Fields(List<Field> l) { list = l; }

        public int Count { get { return list.Count; } }

        public Field this[object Index]
        {
            get
            {
                if (Index is string)
                {
                    foreach (Field f in list) if (string.Equals(f.Name, (string)Index, StringComparison.OrdinalIgnoreCase)) return f;
                }
                else
                {
                    int i = Convert.ToInt32(Index);
                    if (i >= 0 && i < list.Count) return list[i];
                }
                throw AdoError.Ado(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.", "ADODB.Fields");
            }
        }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class Field
    {
        private readonly Recordset rs;
        private readonly int index;

        public string Name { get; private set; }
        // ADO DataTypeEnum: 2 smallint, 3 int, 4 real, 5 float, 11 bit, 17 tinyint, 20 bigint,
        // 128 binary, 129 char, 130 nchar, 131 numeric, 133 date, 135 datetime, 200 varchar,
        // 201 text, 202 nvarchar, 203 ntext, 204 varbinary, 205 image.
        public int Type { get; private set; }
        public int DefinedSize { get; private set; }

        internal Field(Recordset r, int i, string name, string declared, List<object[]> rows)
        {
            rs = r;
            index = i;
            Name = name;
            string t = (declared ?? "").Trim().ToLowerInvariant();
            int size = -1;
            int p = t.IndexOf('(');
            if (p >= 0)
            {
                string n = t.Substring(p + 1).TrimEnd(')').Split(',')[0].Trim();
                if (!int.TryParse(n, out size)) size = n == "max" ? int.MaxValue : -1;
                t = t.Substring(0, p).Trim();
            }
            if (t == "")
            {
                // An expression: its type is that of its values.
                object v = null;
                foreach (object[] row in rows) if (!(row[i] is DBNull)) { v = row[i]; break; }
                t = v is long || v is int ? "int" : v is double ? "float" : v is byte[] ? "image" : v is DateTime ? "datetime" : v is decimal ? "numeric" : v is bool ? "bit" : "varchar";
                if (t == "varchar") size = 8000;
            }
            switch (t)
            {
                case "int": case "integer": Type = 3; DefinedSize = 4; break;
                case "smallint": Type = 2; DefinedSize = 2; break;
                case "tinyint": Type = 17; DefinedSize = 1; break;
                case "bigint": Type = 20; DefinedSize = 8; break;
                case "bit": case "boolean": Type = 11; DefinedSize = 2; break;
                case "real": Type = 4; DefinedSize = 4; break;
                case "float": case "double": Type = 5; DefinedSize = 8; break;
                case "numeric": case "decimal": case "money": Type = 131; DefinedSize = 19; break;
                case "date": Type = 133; DefinedSize = 3; break;
                case "datetime": case "smalldatetime": case "datetime2": Type = 135; DefinedSize = 16; break;
                case "char": Type = 129; DefinedSize = size > 0 ? size : 1; break;
                case "nchar": Type = 130; DefinedSize = size > 0 ? size : 1; break;
                case "varchar": Type = 200; DefinedSize = size > 0 ? size : 1; break;
                case "nvarchar": Type = 202; DefinedSize = size > 0 ? size : 1; break;
                case "ntext": Type = 203; DefinedSize = int.MaxValue; break;
                case "binary": Type = 128; DefinedSize = size > 0 ? size : 1; break;
                case "varbinary": Type = 204; DefinedSize = size > 0 ? size : 1; break;
                case "image": case "blob": Type = 205; DefinedSize = int.MaxValue; break;
                default: Type = 201; DefinedSize = int.MaxValue; break;   // text and the rest
            }
            if (size == int.MaxValue && (Type == 200 || Type == 202 || Type == 204)) Type = Type == 200 ? 201 : Type == 202 ? 203 : 205;
        }

        // The value converted to the .NET type the SQL Server provider hands out for the column.
        public object Value
        {
            get
            {
                object v = rs.Current(index);
                if (v is DBNull) return v;
                try
                {
                    switch (Type)
                    {
                        case 3: return Convert.ToInt32(v);
                        case 2: return Convert.ToInt16(v);
                        case 17: return Convert.ToByte(v);
                        case 20: return Convert.ToInt64(v);
                        case 11: return Convert.ToBoolean(v);
                        case 4: return Convert.ToSingle(v);
                        case 5: return Convert.ToDouble(v);
                        case 131: return Convert.ToDecimal(v);
                        case 133: case 135: return v is DateTime ? v : Convert.ToDateTime(v, System.Globalization.CultureInfo.InvariantCulture);
                        case 128: case 204: case 205: return v;
                        default: return v is byte[] ? v : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
                    }
                }
                catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException)
                {
                    return v;
                }
            }
        }
    }

    // Binary (Type 1) or text (Type 2) stream, written to a file by SaveToFile.
    public class Stream
    {
        private MemoryStream data;
        public int Type { get; set; } = 2;

        /// <summary>
        /// Opening a stream that is already open starts it afresh and drops what was written, where
        /// ADO raises error 3705.
        /// </summary>
        public void Open() { data = new MemoryStream(); }

        public void Write(object Buffer)
        {
            if (data == null) throw AdoError.Ado(3704, "Operation is not allowed when the object is closed.", "ADODB.Stream");
            // Type is not checked: ADO refuses Write on a text stream (Type 2), which takes
            // WriteText instead, while here bytes are written whatever the Type.
            byte[] b = Buffer as byte[];
            if (b == null) throw AdoError.Ado(3001, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.", "ADODB.Stream");
            data.Write(b, 0, b.Length);
        }

        // Options: 1 adSaveCreateNotExist (an existing file is an error), 2 adSaveCreateOverWrite.
        public void SaveToFile(string FileName, int Options = 1)
        {
            if (data == null) throw AdoError.Ado(3704, "Operation is not allowed when the object is closed.", "ADODB.Stream");
            if (Options != 2 && File.Exists(FileName)) throw AdoError.Ado(3004, "Write to file failed.", "ADODB.Stream");
            try { File.WriteAllBytes(FileName, data.ToArray()); }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException) { throw AdoError.Ado(3004, "Write to file failed.", "ADODB.Stream"); }
        }

        public void Close()
        {
            if (data == null) throw AdoError.Ado(3704, "Operation is not allowed when the object is closed.", "ADODB.Stream");
            data = null;
        }
    }
}
