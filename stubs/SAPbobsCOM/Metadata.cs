// Stand-in of the host's DI API metadata and user tables (SAPbobsCOM UserTablesMD, UserFieldsMD, ValidValuesMD,
// UserTables, UserTable), for the add-on's install and data: tables [@NAME] and columns U_xxx really created in the
// company database, their metadata recorded in OUTB (tables), CUFD (fields) and UFD1 (valid values).
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Runtime.InteropServices;

namespace SAPbobsCOM
{
    public class ValidValuesMD
    {
        internal readonly List<string[]> Values = new List<string[]> { new[] { "", "" } };
        private int cur;

        public string Value { get { return Values[cur][0]; } set { Values[cur][0] = value; } }
        public string Description { get { return Values[cur][1]; } set { Values[cur][1] = value; } }
        public void Add() { Values.Add(new[] { "", "" }); cur = Values.Count - 1; }
    }

    public class UserFieldsMD
    {
        /// <summary>
        /// Each group lists only these eight tables, so a field added to any one of them reaches
        /// only these eight. The real DI API puts a marketing-document field on every marketing
        /// document table, including purchase orders and the other document tables that are not
        /// listed here.
        /// </summary>
        private static readonly string[][] documentTables = {
            new[] { "OQUT", "ORDR", "ODLN", "OINV", "ORIN", "ODRF", "OPCH", "OPDN" },
            new[] { "QUT1", "RDR1", "DLN1", "INV1", "RIN1", "DRF1", "PCH1", "PDN1" } };
        private readonly Company co;
        private int fieldID = -1;

        internal UserFieldsMD(Company co) { this.co = co; Size = 10; EditSize = 10; ValidValues = new ValidValuesMD(); }

        public string TableName { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public BoFieldTypes Type { get; set; }
        public BoFldSubTypes SubType { get; set; }
        public int Size { get; set; }
        public int EditSize { get; set; }
        public string DefaultValue { get; set; }
        public BoYesNoEnum Mandatory { get; set; }
        public string LinkedTable { get; set; }
        public ValidValuesMD ValidValues { get; private set; }

        private static object Db(object v) { return v ?? DBNull.Value; }

        public bool GetByKey(string tableName, int fieldID)
        {
            if (!tableName.StartsWith("@") && !TableExists(tableName) && TableExists("@" + tableName)) tableName = "@" + tableName;
            var rows = Row.Load(co, "CUFD", "TableID = @p0 AND FieldID = @p1", tableName, fieldID);
            if (rows.Count == 0) return false;
            var r = rows[0];
            TableName = r.Str("TableID"); this.fieldID = r.Int("FieldID"); Name = r.Str("AliasID"); Description = r.Str("Descr");
            Type = (BoFieldTypes)"AMNDB".IndexOf(r.Str("TypeID") == "" ? "A" : r.Str("TypeID"), StringComparison.Ordinal);
            SubType = r.Str("EditType") == "" ? BoFldSubTypes.st_None : (BoFldSubTypes)r.Str("EditType")[0];
            Size = r.Int("SizeID"); EditSize = r.Int("EditSize"); DefaultValue = r.Str("Dflt");
            Mandatory = Codes.YN(r.Str("NotNull")); LinkedTable = r.Str("RTable");
            ValidValues.Values.Clear();
            foreach (var v in Row.Load(co, "UFD1", "TableID = @p0 AND FieldID = @p1 ORDER BY IndexID", tableName, fieldID)) ValidValues.Values.Add(new[] { v.Str("FldValue"), v.Str("Descr") });
            if (ValidValues.Values.Count == 0) ValidValues.Values.Add(new[] { "", "" });
            return true;
        }

        private string SqlType()
        {
            switch (Type)
            {
                case BoFieldTypes.db_Numeric: return "INTEGER";
                case BoFieldTypes.db_Float: return "REAL";
                case BoFieldTypes.db_Date: return SubType == BoFldSubTypes.st_Time ? "INTEGER" : "DATETIME";
                default: return "TEXT COLLATE NOCASE";
            }
        }

        /// <summary>Adds the column U_Name to the table (for a document table, to all document tables of that level).</summary>
        public int Add()
        {
            if (string.IsNullOrEmpty(TableName) || string.IsNullOrEmpty(Name)) return co.Result(-10, "Enter the table name and the field name");
            if (!System.Text.RegularExpressions.Regex.IsMatch(Name, "^[A-Za-z][A-Za-z0-9_]*$")) return co.Result(-10, "Invalid field name '" + Name + "'");
            // a user table may be named with or without its '@'
            if (!TableName.StartsWith("@") && !TableExists(TableName) && TableExists("@" + TableName)) TableName = "@" + TableName;
            var tables = new List<string> { TableName };
            foreach (var group in documentTables)
                if (Array.IndexOf(group, TableName.ToUpperInvariant()) >= 0) { tables.Clear(); tables.AddRange(group); }
            try
            {
                foreach (var t in tables)
                {
                    if (!TableExists(t)) { if (t == TableName) return co.Result(-10, "Table " + TableName + " does not exist"); continue; }
                    if (Row.Load(co, "CUFD", "TableID = @p0 AND AliasID = @p1", t, Name).Count > 0 || ColumnExists(t, "U_" + Name))
                        return co.Result(-2035, "Field '" + Name + "' already exists in table " + t + " (CUFD)");
                }
                CompanyDb.Raw(co.Cn, "SAVEPOINT udf");
                try
                {
                    foreach (var t in tables)
                    {
                        if (!TableExists(t)) continue;
                        string dflt = string.IsNullOrEmpty(DefaultValue) ? "" : " DEFAULT '" + DefaultValue.Replace("'", "''") + "'";
                        using (var cmd = co.Cn.CreateCommand())
                        {
                            cmd.CommandText = "ALTER TABLE [" + t + "] ADD COLUMN [U_" + Name + "] " + SqlType() + dflt;
                            cmd.ExecuteNonQuery();
                        }
                        Row.Forget(t);
                        fieldID = Convert.ToInt32(CompanyDb.Query(co.Cn, "SELECT COALESCE(MAX(FieldID), -1) + 1 FROM CUFD WHERE TableID = '" + t.Replace("'", "''") + "'").Rows[0][0]);
                        Record(t);
                    }
                    CompanyDb.Raw(co.Cn, "RELEASE udf");
                }
                catch
                {
                    CompanyDb.Raw(co.Cn, "ROLLBACK TO udf; RELEASE udf");
                    foreach (var t in tables) Row.Forget(t);
                    throw;
                }
            }
            catch (DbException ex) { return co.Result(-1, CompanyDb.Message(ex)); }
            return co.Result(0, "");
        }

        private void Record(string table)
        {
            using (var cmd = co.Cn.CreateCommand())
            {
                cmd.CommandText = "INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditType, SizeID, EditSize, Dflt, [NotNull], RTable) VALUES (@t, @id, @name, @descr, @type, @sub, @size, @edit, @dflt, @nn, @rt)";
                CompanyDb.Param(cmd, "@t", table);
                CompanyDb.Param(cmd, "@id", fieldID);
                CompanyDb.Param(cmd, "@name", Name);
                CompanyDb.Param(cmd, "@descr", Description);
                CompanyDb.Param(cmd, "@type", "AMNDB".Substring((int)Type, 1));
                CompanyDb.Param(cmd, "@sub", SubType == BoFldSubTypes.st_None ? null : ((char)SubType).ToString());
                CompanyDb.Param(cmd, "@size", Size);
                CompanyDb.Param(cmd, "@edit", EditSize);
                CompanyDb.Param(cmd, "@dflt", DefaultValue);
                CompanyDb.Param(cmd, "@nn", Codes.YN(Mandatory));
                CompanyDb.Param(cmd, "@rt", LinkedTable);
                cmd.ExecuteNonQuery();
            }
            SaveValidValues(table);
        }

        private void SaveValidValues(string table)
        {
            using (var cmd = co.Cn.CreateCommand())
            {
                cmd.CommandText = "DELETE FROM UFD1 WHERE TableID = @t AND FieldID = @id";
                CompanyDb.Param(cmd, "@t", table);
                CompanyDb.Param(cmd, "@id", fieldID);
                cmd.ExecuteNonQuery();
            }
            int i = 0;
            foreach (var v in ValidValues.Values)
            {
                if (string.IsNullOrEmpty(v[0])) continue;
                using (var cmd = co.Cn.CreateCommand())
                {
                    cmd.CommandText = "INSERT INTO UFD1 (TableID, FieldID, IndexID, FldValue, Descr) VALUES (@t, @id, @i, @v, @d)";
                    CompanyDb.Param(cmd, "@t", table);
                    CompanyDb.Param(cmd, "@id", fieldID);
                    CompanyDb.Param(cmd, "@i", i++);
                    CompanyDb.Param(cmd, "@v", v[0]);
                    CompanyDb.Param(cmd, "@d", v[1]);
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>Updates the metadata of a field read by GetByKey (description, default, valid values).</summary>
        public int Update()
        {
            if (fieldID < 0) return co.Result(-5002, "No matching records found (ODBC -2028)");
            try
            {
                using (var cmd = co.Cn.CreateCommand())
                {
                    cmd.CommandText = "UPDATE CUFD SET Descr = @descr, EditSize = @edit, Dflt = @dflt, [NotNull] = @nn, RTable = @rt WHERE TableID = @t AND FieldID = @id";
                    CompanyDb.Param(cmd, "@descr", Description);
                    CompanyDb.Param(cmd, "@edit", EditSize);
                    CompanyDb.Param(cmd, "@dflt", DefaultValue);
                    CompanyDb.Param(cmd, "@nn", Codes.YN(Mandatory));
                    CompanyDb.Param(cmd, "@rt", LinkedTable);
                    CompanyDb.Param(cmd, "@t", TableName);
                    CompanyDb.Param(cmd, "@id", fieldID);
                    cmd.ExecuteNonQuery();
                }
                SaveValidValues(TableName);
            }
            catch (DbException ex) { return co.Result(-1, CompanyDb.Message(ex)); }
            return co.Result(0, "");
        }

        private bool TableExists(string t)
        {
            using (var cmd = co.Cn.CreateCommand())
            {
                cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = @t COLLATE NOCASE";
                CompanyDb.Param(cmd, "@t", t);
                return Convert.ToInt64(cmd.ExecuteScalar()) > 0;
            }
        }

        private bool ColumnExists(string t, string col)
        {
            foreach (var c in Row.Schema(co.Cn, t)) if (string.Equals(c.Key, col, StringComparison.OrdinalIgnoreCase)) return true;
            return false;
        }
    }

    public class UserTablesMD
    {
        private readonly Company co;
        internal UserTablesMD(Company co) { this.co = co; }

        public string TableName { get; set; }
        public string TableDescription { get; set; }
        public BoUTBTableType TableType { get; set; }

        /// <summary>Creates the table [@TableName] (Code, Name) and records it in OUTB.</summary>
        public int Add()
        {
            if (string.IsNullOrEmpty(TableName) || !System.Text.RegularExpressions.Regex.IsMatch(TableName, "^[A-Za-z][A-Za-z0-9_]*$"))
                return co.Result(-10, "Invalid table name '" + TableName + "'");
            if (Row.Load(co, "OUTB", "TableName = @p0", TableName).Count > 0)
                return co.Result(-2035, "Table '" + TableName + "' already exists (OUTB)");
            try
            {
                CompanyDb.Raw(co.Cn, "SAVEPOINT udt");
                try
                {
                    using (var cmd = co.Cn.CreateCommand())
                    {
                        // Every TableType gets only the Code and Name columns here, and TableType
                        // is merely stored in OUTB.ObjectType. The real DI API gives document and
                        // master-data tables further system columns such as DocEntry.
                        cmd.CommandText = "CREATE TABLE [@" + TableName + "] (Code TEXT COLLATE NOCASE NOT NULL PRIMARY KEY, Name TEXT COLLATE NOCASE)";
                        cmd.ExecuteNonQuery();
                        cmd.CommandText = "INSERT INTO OUTB (TableName, Descr, TblNum, ObjectType) VALUES (@n, @d, (SELECT COALESCE(MAX(TblNum), 0) + 1 FROM OUTB), @t)";
                        CompanyDb.Param(cmd, "@n", TableName);
                        CompanyDb.Param(cmd, "@d", TableDescription);
                        CompanyDb.Param(cmd, "@t", (int)TableType);
                        cmd.ExecuteNonQuery();
                    }
                    CompanyDb.Raw(co.Cn, "RELEASE udt");
                }
                catch { CompanyDb.Raw(co.Cn, "ROLLBACK TO udt; RELEASE udt"); throw; }
            }
            catch (DbException ex) { return co.Result(-1, CompanyDb.Message(ex)); }
            Row.Forget("@" + TableName);
            return co.Result(0, "");
        }
    }

    public class UserTables
    {
        private readonly Company co;
        // One UserTable per name in a session, as the DI hands out: a GetByKey on one Item() call
        // is seen by the next Item() call.
        private readonly Dictionary<string, UserTable> tables = new Dictionary<string, UserTable>(StringComparer.OrdinalIgnoreCase);
        internal UserTables(Company co) { this.co = co; }

        [System.Runtime.CompilerServices.IndexerName("Item")]
        public UserTable this[object index]
        {
            get
            {
                string name = Convert.ToString(index).TrimStart('@');
                if (Row.Load(co, "OUTB", "TableName = @p0", name).Count == 0) throw new COMException("User table '" + name + "' not found (OUTB)", -1);
                UserTable t;
                if (!tables.TryGetValue(name, out t)) tables[name] = t = new UserTable(co, name);
                return t;
            }
        }
    }

    public interface IUserTable
    {
        bool GetByKey(string code);
        UserFields UserFields { get; }
        string Code { get; set; }
        string Name { get; set; }
        int Add();
        int Update();
    }

    /// <summary>A row of a user table [@NAME], by its Code.</summary>
    public class UserTable : DiObject, IUserTable
    {
        internal UserTable(Company co, string name) : base(co, "@" + name, "Code") { }

        public bool GetByKey(string code) { return Load(code); }
        public string Code { get { return Head.Str("Code"); } set { Head.Set("Code", value); } }
        public string Name { get { return Head.Str("Name"); } set { Head.Set("Name", value); } }
        internal override object NextKey() { return null; }
        // the table's one object adds row after row, read or not: each Add writes the Code given
        public new int Add() { Loaded = false; return base.Add(); }
    }
}

namespace SAPbobsCOM
{
    public class UserKeysMD_Elements
    {
        internal readonly List<string> Columns = new List<string> { "" };
        private int cur;
        public string ColumnAlias { get { return Columns[cur]; } set { Columns[cur] = value; } }
        public void Add() { Columns.Add(""); cur = Columns.Count - 1; }
    }

    /// <summary>A user key: a real index on the user fields of a table, recorded in OUKD/UKD1.</summary>
    public class UserKeysMD
    {
        private readonly Company co;
        internal UserKeysMD(Company co) { this.co = co; Elements = new UserKeysMD_Elements(); }

        public string TableName { get; set; }
        public string KeyName { get; set; }
        public BoYesNoEnum Unique { get; set; }
        public UserKeysMD_Elements Elements { get; private set; }

        public int Add()
        {
            if (string.IsNullOrEmpty(TableName) || string.IsNullOrEmpty(KeyName)) return co.Result(-10, "Enter the table name and the key name");
            string table = TableName;
            var tables = CompanyDb.Query(co.Cn, "SELECT name FROM sqlite_master WHERE type = 'table' AND name IN ('" + table.Replace("'", "''") + "', '@" + table.TrimStart('@').Replace("'", "''") + "') ORDER BY name DESC");
            if (tables.Rows.Count == 0) return co.Result(-10, "Table " + TableName + " does not exist");
            table = Convert.ToString(tables.Rows[0][0]);
            var name = table.TrimStart('@');
            if (Row.Load(co, "OUKD", "(TableName = @p0 OR TableName = @p1) AND KeyName = @p2", name, "@" + name, KeyName).Count > 0)
                return co.Result(-2035, "Key '" + KeyName + "' already exists on table " + TableName + " (OUKD)");
            var cols = new List<string>();
            foreach (var c in Elements.Columns)
            {
                if (string.IsNullOrEmpty(c)) continue;
                string col = c.StartsWith("U_", StringComparison.OrdinalIgnoreCase) ? c : "U_" + c;
                bool found = false;
                foreach (var k in Row.Schema(co.Cn, table)) if (string.Equals(k.Key, col, StringComparison.OrdinalIgnoreCase)) found = true;
                if (!found) return co.Result(-10, "Field " + col + " does not exist in table " + table);
                cols.Add("[" + col + "]");
            }
            if (cols.Count == 0) return co.Result(-10, "Enter at least one column of the key");
            try
            {
                int id = Convert.ToInt32(CompanyDb.Query(co.Cn, "SELECT COALESCE(MAX(KeyId), -1) + 1 FROM OUKD WHERE TableName = '" + name.Replace("'", "''") + "'").Rows[0][0]);
                CompanyDb.Raw(co.Cn, "SAVEPOINT ukey");
                try
                {
                    CompanyDb.Raw(co.Cn, "CREATE " + (Unique == BoYesNoEnum.tYES ? "UNIQUE " : "") + "INDEX [" + table + "_" + KeyName + "] ON [" + table + "] (" + string.Join(", ", cols) + ")");
                    using (var cmd = co.Cn.CreateCommand())
                    {
                        cmd.CommandText = "INSERT INTO OUKD (TableName, KeyId, KeyName, UniqueKey) VALUES (@t, @id, @k, @u)";
                        CompanyDb.Param(cmd, "@t", name);
                        CompanyDb.Param(cmd, "@id", id);
                        CompanyDb.Param(cmd, "@k", KeyName);
                        CompanyDb.Param(cmd, "@u", Codes.YN(Unique));
                        cmd.ExecuteNonQuery();
                    }
                    for (int i = 0; i < cols.Count; i++)
                        using (var cmd = co.Cn.CreateCommand())
                        {
                            cmd.CommandText = "INSERT INTO UKD1 (TableName, KeyId, SubKey, ColAlias) VALUES (@t, @id, @i, @c)";
                            CompanyDb.Param(cmd, "@t", name);
                            CompanyDb.Param(cmd, "@id", id);
                            CompanyDb.Param(cmd, "@i", i);
                            CompanyDb.Param(cmd, "@c", cols[i].Trim('[', ']').Substring(2));
                            cmd.ExecuteNonQuery();
                        }
                    CompanyDb.Raw(co.Cn, "RELEASE ukey");
                }
                catch { CompanyDb.Raw(co.Cn, "ROLLBACK TO ukey; RELEASE ukey"); throw; }
            }
            catch (DbException ex) { return co.Result(-1, CompanyDb.Message(ex)); }
            return co.Result(0, "");
        }
    }
}
