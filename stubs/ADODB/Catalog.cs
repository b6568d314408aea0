// Stand-in of the ADOX catalog (Microsoft ADO Ext. for DDL and Security) for ObsaTix.ADOTools: the
// tables and views of an ADODB stand-in connection, read from SQLite's own catalog, and the renaming
// of a column (see Connection.cs).
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Runtime.InteropServices;
using ADODB;

namespace ADOX
{
    public class Catalog
    {
        private Connection cn;
        private Tables tables;

        public object ActiveConnection
        {
            get { return cn; }
            set
            {
                // Only a Connection object is taken here; a connection string, which ADOX also
                // accepts and opens a connection for, fails with error 3001.
                cn = value as Connection;
                if (cn == null) throw AdoError.Ado(3001, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.", "ADOX.Catalog");
                tables = null;
            }
        }

        public Tables Tables
        {
            get
            {
                if (cn == null) throw AdoError.Ado(3704, "Operation is not allowed when the object is closed.", "ADOX.Catalog");
                if (tables == null)
                {
                    var l = new List<Table>();
                    // SQLite's own tables (names beginning sqlite_) are left out, so the list
                    // holds no system tables, while ADOX on SQL Server lists those as well.
                    foreach (string n in Names(cn.Opened(), "SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!' ORDER BY name"))
                        l.Add(new Table(cn, n));
                    tables = new Tables(l);
                }
                return tables;
            }
        }

        internal static List<string> Names(DbConnection db, string sql)
        {
            var l = new List<string>();
            lock (db)
            {
                using (DbCommand c = db.CreateCommand())
                {
                    c.CommandText = sql;
                    using (DbDataReader r = c.ExecuteReader())
                        while (r.Read()) l.Add(r.GetString(0));
                }
            }
            return l;
        }

        internal static COMException NotFound()
        {
            return AdoError.Ado(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.", "ADOX.Catalog");
        }
    }

    public class Tables
    {
        private readonly List<Table> list;
        internal Tables(List<Table> l) { list = l; }

        public int Count { get { return list.Count; } }

        public Table this[object Item]
        {
            get
            {
                if (Item is string)
                {
                    foreach (Table t in list) if (string.Equals(t.Name, (string)Item, StringComparison.OrdinalIgnoreCase)) return t;
                }
                else
                {
                    int i = Convert.ToInt32(Item);
                    if (i >= 0 && i < list.Count) return list[i];
                }
                throw Catalog.NotFound();
            }
        }
    }

    public class Table
    {
        private readonly Connection cn;
        public string Name { get; private set; }
        internal Table(Connection c, string name) { cn = c; Name = name; }

        public Columns Columns
        {
            get
            {
                var l = new List<Column>();
                foreach (string n in Catalog.Names(cn.Opened(), "SELECT name FROM pragma_table_info('" + Name.Replace("'", "''") + "')"))
                    l.Add(new Column(cn, this, n));
                return new Columns(l);
            }
        }
    }

    public class Columns
    {
        private readonly List<Column> list;
        internal Columns(List<Column> l) { list = l; }

        public Column this[object Item]
        {
            get
            {
                if (Item is string)
                {
                    foreach (Column c in list) if (string.Equals(c.Name, (string)Item, StringComparison.OrdinalIgnoreCase)) return c;
                }
                else
                {
                    int i = Convert.ToInt32(Item);
                    if (i >= 0 && i < list.Count) return list[i];
                }
                throw Catalog.NotFound();
            }
        }
    }

    public class Column
    {
        private readonly Connection cn;
        private readonly Table table;
        private string name;
        internal Column(Connection c, Table t, string n) { cn = c; table = t; name = n; }

        // Setting the name renames the column in its table.
        public string Name
        {
            get { return name; }
            set
            {
                DbConnection db = cn.Opened();
                lock (db)
                {
                    try
                    {
                        using (DbCommand c = db.CreateCommand())
                        {
                            c.CommandText = "ALTER TABLE \"" + table.Name.Replace("\"", "\"\"") + "\" RENAME COLUMN \"" + name.Replace("\"", "\"\"") + "\" TO \"" + value.Replace("\"", "\"\"") + "\"";
                            c.ExecuteNonQuery();
                        }
                    }
                    catch (DbException e) { throw AdoError.Provider(e, cn.ProviderName); }
                }
                name = value;
            }
        }
    }
}
