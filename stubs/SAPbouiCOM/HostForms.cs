// Stand-in of the SAP Business One UI API (SAPbouiCOM): the client's own forms that the add-on
// opens through the client's menus (3585 service contract, 3591 equipment card, 2561 business partner, 2049 quotation,
// 2050 sales order, 2051 delivery, 2053 invoice, 2306 goods receipt (a supplier's delivery note), 2308 supplier invoice (by a link arrow), 2058 document printing, 6913 the user-fields
// window "-<type>") with the items the add-on reads, bound to a DB data source on the record's
// table. The record menus (1281 find, 1282 add, 1288-1291 next/previous/first/last) and button "1"
// (find, add, update, OK) load and save the record on the company database and raise FormDataEvent;
// button "2" closes the form; "Copier vers" (10000329) on a delivery opens the return.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using SD = System.Data;

namespace SAPbouiCOM
{
    internal static class HostForms
    {
        internal class Def
        {
            internal string Type, Table, Key, ObjectType, KeyXml, Lines;
            internal bool KeyTyped; // the user gives the key (a code) instead of the client numbering it
            internal string[][] Items; // uid, item type, bound column or ""
        }

        private static readonly string[][] DocItems =
        {
            new[] { "1", "4", "" }, new[] { "2", "4", "" }, new[] { "4", "16", "CardCode" }, new[] { "54", "16", "CardName" },
            new[] { "8", "16", "DocNum" }, new[] { "14", "16", "NumAtCard" }, new[] { "85", "113", "CntctCode" },
            new[] { "88", "113", "Series" }, new[] { "38", "127", "" }
        };

        private static readonly Dictionary<string, Def> ByMenu = new Dictionary<string, Def>
        {
            { "3585", new Def { Type = "60126", Table = "OCTR", Key = "ContractID", ObjectType = "190", KeyXml = "ServiceContractParams", Items = new[] {
                new[] { "1", "4", "" }, new[] { "53", "4", "" }, new[] { "2", "16", "CstmrCode" }, new[] { "4", "16", "CstmrName" },
                new[] { "7", "113", "CntctCode" }, new[] { "10", "16", "ContractID" }, new[] { "24", "16", "StartDate" },
                new[] { "23", "16", "EndDate" }, new[] { "140", "16", "TermDate" }, new[] { "46", "16", "Descriptio" },
                new[] { "107", "113", "SrvcType" }, new[] { "89", "8", "" }, new[] { "540000151", "99", "" } } } },
            { "3591", new Def { Type = "60150", Table = "OINS", Key = "insID", ObjectType = "176", KeyXml = "CustomerEquipmentCardParams", Items = new[] {
                new[] { "1", "4", "" }, new[] { "2", "4", "" }, new[] { "48", "16", "customer" }, new[] { "43", "16", "internalSN" } } } },
            { "2561", new Def { Type = "134", Table = "OCRD", Key = "CardCode", KeyTyped = true, ObjectType = "2", KeyXml = "BusinessPartnerParams", Items = new[] {
                new[] { "1", "4", "" }, new[] { "2", "4", "" }, new[] { "5", "16", "CardCode" }, new[] { "7", "16", "CardName" } } } },
            { "2049", new Def { Type = "149", Table = "OQUT", Lines = "QUT1", Key = "DocEntry", ObjectType = "23", KeyXml = "DocumentParams", Items = DocItems } },
            { "2050", new Def { Type = "139", Table = "ORDR", Lines = "RDR1", Key = "DocEntry", ObjectType = "17", KeyXml = "DocumentParams", Items = DocItems } },
            { "2051", new Def { Type = "140", Table = "ODLN", Lines = "DLN1", Key = "DocEntry", ObjectType = "15", KeyXml = "DocumentParams", Items = DocItems.Concat(new[] { new[] { "10000329", "113", "" } }).ToArray() } },
            { "2053", new Def { Type = "133", Table = "OINV", Lines = "INV1", Key = "DocEntry", ObjectType = "13", KeyXml = "DocumentParams", Items = DocItems } },
            { "2306", new Def { Type = "143", Table = "OPDN", Lines = "PDN1", Key = "DocEntry", ObjectType = "20", KeyXml = "DocumentParams", Items = DocItems } },
            { "2308", new Def { Type = "141", Table = "OPCH", Lines = "PCH1", Key = "DocEntry", ObjectType = "18", KeyXml = "DocumentParams", Items = DocItems } },
            { "2058", new Def { Type = "2058", Items = new[] {
                new[] { "1", "4", "" }, new[] { "2", "4", "" }, new[] { "3", "113", "" }, new[] { "25", "113", "" }, new[] { "7", "16", "" }, new[] { "9", "16", "" } } } }
        };

        // The return a delivery is copied to ("Copier vers" > "Retour client" on the delivery form).
        private static readonly Def Return = new Def { Type = "180", Table = "ORDN", Lines = "RDN1", Key = "DocEntry", ObjectType = "16", KeyXml = "DocumentParams", Items = DocItems };

        /// <summary>The client's action for one of its own menus (after the before-event).</summary>
        internal static void DoMenu(Application app, string menu)
        {
            Def d;
            if (ByMenu.TryGetValue(menu, out d)) { Show(app, d, null); return; }
            Form f = app.AllForms.Active;
            switch (menu)
            {
                case "1281": if (f != null && f.Host != null) f.Mode = BoFormMode.fm_FIND_MODE; break;
                case "1282": if (f != null && f.Host != null) f.Mode = BoFormMode.fm_ADD_MODE; break;
                case "1288": case "1289": case "1290": case "1291": if (f != null && f.Host != null) Browse(f, menu); break;
                case "6913":
                    var m = app.Menus["6913"];
                    m.Checked = !m.Checked;
                    if (m.Checked && f != null && f.Host != null) UserFields(f);
                    break;
            }
        }

        /// <summary>Application.OpenForm: the object's form on the record with that key.</summary>
        internal static Form Open(Application app, string objectType, string key)
        {
            Def d = ByMenu.Values.FirstOrDefault(x => x.ObjectType == objectType);
            if (d == null) throw new NotSupportedException("No client form for object " + objectType);
            return Show(app, d, key);
        }

        private static Form Show(Application app, Def d, string key)
        {
            Form f = app.AllForms.Create(null, d.Type, "");
            f.Host = d;
            var columns = d.Table == null ? null : Db.Select(d.Table, " WHERE 1=0", new List<object>()).Columns;
            if (d.Table != null) f.DataSources.DBDataSources.Add(d.Table);
            foreach (var i in d.Items)
            {
                Item it = f.Items.Add(i[0], (BoFormItemTypes)int.Parse(i[1]));
                object s = it.Specific;
                if (i[0] == "10000329") ((ComboBox)s).ValidValues.Add("16", "Retour client");
                if (i[0] == "107" && d.Type == "60126") { ((ComboBox)s).ValidValues.Add("R", "Régulier"); ((ComboBox)s).ValidValues.Add("W", "Garantie"); }
                // The contact combo holds the contacts of the business partner the form shows.
                if (i[0] == "85" || i[0] == "7" && d.Type == "60126") ((ComboBox)s).Source = () => Contacts(f, d.Type == "60126" ? "2" : "4");
                // A field whose column the company database lacks holds its value on the form only.
                if (i[2] != "" && columns.Contains(i[2])) ((Holder)s).DataBind.SetBound(true, d.Table, i[2]);
                if (s is Matrix && d.Lines != null)
                {
                    var m = (Matrix)s;
                    // Only item code, description and quantity, plus the U_ fields of the lines
                    // table, become matrix columns in this stub, while the client's document
                    // matrix has many more columns.
                    m.Columns.Add("1", BoFormItemTypes.it_EDIT); m.Columns.Add("3", BoFormItemTypes.it_EDIT); m.Columns.Add("11", BoFormItemTypes.it_EDIT);
                    foreach (SD.DataColumn c in Db.Select(d.Lines, " WHERE 1=0", new List<object>()).Columns)
                        if (c.ColumnName.StartsWith("U_")) m.Columns.Add(c.ColumnName, BoFormItemTypes.it_EDIT);
                }
            }
            if (d.Table != null)
            {
                var series = f.Items.Find("88");
                if (series != null)
                {
                    var t = Db.Select("NNM1", " WHERE [ObjectCode] = @p0", new List<object> { d.ObjectType });
                    foreach (SD.DataRow r in t.Rows) ((ComboBox)series.Specific).ValidValues.Add(Db.Text(r["Series"]), Db.Text(r["SeriesName"]));
                }
                f.Mode = BoFormMode.fm_ADD_MODE;
                Clear(f);
            }
            app.AllForms.Loaded(f);
            if (app.Menus["6913"].Checked && d.Table != null) UserFields(f);
            if (key != null)
            {
                var c = new Conditions(); var k = c.Add(); k.Alias = d.Key; k.Operation = BoConditionOperation.co_EQUAL; k.CondVal = key;
                Load(f, c);
            }
            return f;
        }

        /// <summary>The user-fields window of a client form: the U_ fields of the same record.</summary>
        private static void UserFields(Form main)
        {
            var app = main.App;
            string type = "-" + main.TypeEx;
            if (app.AllForms.List.Any(o => o.TypeEx == type && o.TypeCount == main.TypeCount)) return;
            Form f = app.AllForms.Create(null, type, "");
            f.TypeCount = main.TypeCount;
            f.Main = main;
            f.DataSources = main.DataSources;
            foreach (SD.DataColumn c in Db.Select(main.Host.Table, " WHERE 1=0", new List<object>()).Columns)
                if (c.ColumnName.StartsWith("U_"))
                {
                    // A field with valid values is a combo of them.
                    var vv = Db.Select("UFD1", " WHERE [TableID] = @p0 AND [FieldID] = (SELECT [FieldID] FROM [CUFD] WHERE [TableID] = @p0 AND [AliasID] = @p1) ORDER BY [IndexID]",
                        new List<object> { main.Host.Table, c.ColumnName.Substring(2) });
                    var s = f.Items.Add(c.ColumnName, vv.Rows.Count > 0 ? BoFormItemTypes.it_COMBO_BOX : BoFormItemTypes.it_EDIT).Specific;
                    foreach (SD.DataRow r in vv.Rows) ((ComboBox)s).ValidValues.Add(Db.Text(r["FldValue"]), Db.Text(r["Descr"]));
                    ((Holder)s).DataBind.SetBound(true, main.Host.Table, c.ColumnName);
                }
            app.RaiseItemPair(f, BoEventTypes.et_FORM_LOAD, "");
        }

        private static List<ValidValue> Contacts(Form f, string cardItem)
        {
            var card = ((Holder)f.Items[cardItem].Specific).Raw;
            return Db.Select("OCPR", " WHERE [CardCode] = @p0 ORDER BY [CntctCode]", new List<object> { card }).Rows.Cast<SD.DataRow>()
                .Select(r => new ValidValue(Db.Text(r["CntctCode"]), Db.Text(r["Name"]))).ToList();
        }

        /// <summary>An empty record (find or add mode).</summary>
        internal static void Clear(Form f)
        {
            if (f.Host.Table == null) return;
            var db = f.DataSources.DBDataSources[f.Host.Table];
            db.Clear();
            db.InsertRecord(0);
            var m = f.Items.Find("38");
            if (m != null && f.Mode == BoFormMode.fm_ADD_MODE) { ((Matrix)m.Specific).Clear(); ((Matrix)m.Specific).AddRow(); }
        }

        /// <summary>Loads the first record meeting the conditions: et_FORM_DATA_LOAD, OK mode.</summary>
        private static bool Load(Form f, Conditions c)
        {
            var app = f.App;
            var d = f.Host;
            var db = f.DataSources.DBDataSources[d.Table];
            if (!app.RaiseFormData(f, BoEventTypes.et_FORM_DATA_LOAD, true, "")) return false;
            db.Query(c);
            if (db.Size == 0)
            {
                app.StatusBar.SetText("Aucun enregistrement correspondant", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
                db.InsertRecord(0);
                return false;
            }
            string key = db.GetValue(d.Key, 0);
            var m = f.Items.Find("38");
            if (m != null && d.Lines != null)
            {
                var mx = (Matrix)m.Specific;
                mx.Clear();
                foreach (SD.DataRow r in Db.Select(d.Lines, " WHERE [DocEntry] = @p0", new List<object> { key }).Rows)
                {
                    mx.AddRow();
                    var row = mx.RowsData[mx.RowCount - 1];
                    foreach (var col in mx.Columns.List)
                    {
                        string name = col.UniqueID == "1" ? "ItemCode" : col.UniqueID == "3" ? "Dscription" : col.UniqueID == "11" ? "Quantity" : col.UniqueID;
                        if (r.Table.Columns.Contains(name)) row[col.UniqueID] = Db.Text(r[name]);
                    }
                }
            }
            f.ModeQuiet(BoFormMode.fm_OK_MODE);
            app.RaiseFormData(f, BoEventTypes.et_FORM_DATA_LOAD, false, ObjectKey(d, key));
            return true;
        }

        private static string ObjectKey(Def d, string key)
        {
            return "<?xml version=\"1.0\" encoding=\"UTF-16\" ?><" + d.KeyXml + "><" + d.Key + ">" + System.Security.SecurityElement.Escape(key)
                + "</" + d.Key + "></" + d.KeyXml + ">";
        }

        private static void Browse(Form f, string menu)
        {
            var d = f.Host;
            if (d.Table == null) return;
            var db = f.DataSources.DBDataSources[d.Table];
            string current = db.Size == 0 ? "" : db.GetValue(d.Key, db.Offset);
            var keys = Db.Select(d.Table, " ORDER BY [" + d.Key + "]", new List<object>()).Rows.Cast<SD.DataRow>().Select(r => Db.Text(r[d.Key])).ToList();
            if (keys.Count == 0) return;
            int i = keys.IndexOf(current);
            if (menu == "1290") i = 0;
            else if (menu == "1291") i = keys.Count - 1;
            else if (menu == "1288") i = i < 0 || i == keys.Count - 1 ? 0 : i + 1;
            else i = i <= 0 ? keys.Count - 1 : i - 1;
            var c = new Conditions(); var k = c.Add(); k.Alias = d.Key; k.Operation = BoConditionOperation.co_EQUAL; k.CondVal = keys[i];
            Load(f, c);
        }

        /// <summary>Button "1" of a client form: find, add or update the record.</summary>
        internal static void Pressed(Item it)
        {
            Form f = it.Form;
            if (f.Host == null || f.Host.Table == null || it.UniqueID != "1") return;
            var d = f.Host;
            var db = f.DataSources.DBDataSources[d.Table];
            if (f.Mode == BoFormMode.fm_FIND_MODE)
            {
                // Find mode here requires each filled field to equal its value exactly, whereas
                // the client also accepts * as a wildcard and, when several records match, lists
                // them for the user to choose from.
                var c = new Conditions();
                foreach (SD.DataColumn col in db.T.Columns)
                {
                    string v = db.GetValue(col.ColumnName, 0);
                    if (v == "") continue;
                    if (c.Count > 0) c[c.Count - 1].Relationship = BoConditionRelationship.cr_AND;
                    var k = c.Add(); k.Alias = col.ColumnName; k.Operation = BoConditionOperation.co_EQUAL; k.CondVal = v;
                }
                Load(f, c);
            }
            else if (f.Mode == BoFormMode.fm_ADD_MODE || f.Mode == BoFormMode.fm_UPDATE_MODE)
            {
                bool add = f.Mode == BoFormMode.fm_ADD_MODE;
                var type = add ? BoEventTypes.et_FORM_DATA_ADD : BoEventTypes.et_FORM_DATA_UPDATE;
                // In this stub, only an empty typed key stops an add, while the client also checks
                // the fields it requires, such as the customer of a document.
                if (add && d.KeyTyped && db.GetValue(d.Key, db.Offset) == "")
                {
                    f.App.StatusBar.SetText("Renseigner le champ " + d.Key, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
                    return;
                }
                if (!f.App.RaiseFormData(f, type, true, "")) return;
                string key = Save(f, add);
                f.App.RaiseFormData(f, type, false, ObjectKey(d, key));
                if (add) Clear(f); else f.ModeQuiet(BoFormMode.fm_OK_MODE);
            }
        }

        /// <summary>After a combo select: "Copier vers" of a loaded delivery opens a return in add
        /// mode with the delivery's customer and lines.</summary>
        internal static void Selected(Item it)
        {
            Form f = it.Form;
            if (f.Host == null || f.Host.Type != "140" || it.UniqueID != "10000329" || f.Mode != BoFormMode.fm_OK_MODE) return;
            var combo = (ComboBox)it.Specific;
            if (combo.Value != "16") return;
            Form r = Show(f.App, Return, null);
            // This stub copies only the customer, its name, the contact and the matrix cells to
            // the return, while the client also links each return line to the delivery line it
            // comes from.
            foreach (var uid in new[] { "4", "54", "85" })
                ((Holder)r.Items[uid].Specific).Raw = ((Holder)f.Items[uid].Specific).Raw;
            var from = (Matrix)f.Items["38"].Specific;
            var to = (Matrix)r.Items["38"].Specific;
            to.Clear();
            foreach (var row in from.RowsData)
            {
                to.AddRow();
                foreach (var c in to.Columns.List)
                {
                    string v;
                    if (row.TryGetValue(c.UniqueID, out v)) to.RowsData[to.RowCount - 1][c.UniqueID] = v;
                }
            }
        }

        /// <summary>After the press: "2", or "1" in OK mode, closes the form.</summary>
        internal static void AfterPressed(Item it, BoFormMode before)
        {
            Form f = it.Form;
            if (!f.App.AllForms.List.Contains(f) || !(it.Specific is Button)) return;
            if (it.UniqueID == "2" || it.UniqueID == "1" && before == BoFormMode.fm_OK_MODE) f.Close();
        }

        /// <summary>Writes the record (and document lines) with parameters; returns its key.</summary>
        private static string Save(Form f, bool add)
        {
            var d = f.Host;
            var db = f.DataSources.DBDataSources[d.Table];
            var row = db.T.Rows[db.Offset];
            string key = Db.Text(row[d.Key]);
            if (add)
            {
                // The client numbers the record unless the user gives its code (business partner).
                if (!d.KeyTyped) key = Scalar("SELECT COALESCE(MAX(CAST([" + d.Key + "] AS INTEGER)), 0) + 1 FROM [" + d.Table + "]");
                row[d.Key] = key;
                // This stub numbers DocNum as the table's highest DocNum plus one, ignoring the
                // chosen series, while the client takes the next number of the series picked in
                // combo 88.
                if (db.T.Columns.Contains("DocNum") && Db.Text(row["DocNum"]) == "")
                    row["DocNum"] = Scalar("SELECT COALESCE(MAX([DocNum]), 0) + 1 FROM [" + d.Table + "]");
            }
            var cols = db.T.Columns.Cast<SD.DataColumn>().Where(c => row[c] != DBNull.Value).ToList();
            var args = cols.Select(c => row[c] is DateTime ? (object)((DateTime)row[c]).ToString("yyyy-MM-dd") : row[c]).ToList();
            string sql = add
                ? "INSERT INTO [" + d.Table + "] (" + string.Join(", ", cols.Select(c => "[" + c.ColumnName + "]")) + ") VALUES ("
                  + string.Join(", ", cols.Select((c, i) => "@p" + i)) + ")"
                : "UPDATE [" + d.Table + "] SET " + string.Join(", ", cols.Select((c, i) => "[" + c.ColumnName + "] = @p" + i))
                  + " WHERE [" + d.Key + "] = @p" + cols.Count;
            if (!add) args.Add(key);
            Run(sql, args);
            var m = f.Items.Find("38");
            if (m != null && d.Lines != null)
            {
                var have = Db.Select(d.Lines, " WHERE 1=0", new List<object>()).Columns;
                Run("DELETE FROM [" + d.Lines + "] WHERE [DocEntry] = @p0", new List<object> { key });
                var mx = (Matrix)m.Specific;
                for (int r = 1; r <= mx.RowCount; r++)
                {
                    var names = new List<string> { "DocEntry", "LineNum" };
                    var vals = new List<object> { key, r - 1 };
                    foreach (var col in mx.Columns.List)
                    {
                        string name = col.UniqueID == "1" ? "ItemCode" : col.UniqueID == "3" ? "Dscription" : col.UniqueID == "11" ? "Quantity" : col.UniqueID;
                        string v = mx.Cell(r, col.UniqueID);
                        if (v != "" && have.Contains(name)) { names.Add(name); vals.Add(v); }
                    }
                    if (names.Count == 2) continue;
                    Run("INSERT INTO [" + d.Lines + "] (" + string.Join(", ", names.Select(n => "[" + n + "]")) + ") VALUES ("
                        + string.Join(", ", names.Select((n, i) => "@p" + i)) + ")", vals);
                }
            }
            return key;
        }

        private static string Scalar(string tsql)
        {
            var t = SAPbobsCOM.CompanyDb.Query(SAPbobsCOM.CompanyDb.Connection, tsql);
            return Db.Text(t.Rows[0][0]);
        }

        private static void Run(string tsql, List<object> args)
        {
            DbConnection cn = SAPbobsCOM.CompanyDb.Connection;
            using (DbCommand cmd = cn.CreateCommand())
            {
                cmd.CommandText = SAPbobsCOM.CompanyDb.Translate(tsql);
                for (int i = 0; i < args.Count; i++)
                {
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@p" + i;
                    p.Value = args[i] ?? DBNull.Value;
                    cmd.Parameters.Add(p);
                }
                cmd.ExecuteNonQuery();
            }
        }
    }
}
