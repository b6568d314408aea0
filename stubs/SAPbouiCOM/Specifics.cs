// Stand-in of the SAP Business One UI API (SAPbouiCOM): the objects behind Item.Specific. Each
// holds its value, or reads and writes it through its data binding (user data source, or a column
// of a DB data source at its offset). ComboBox.Select raises et_COMBO_SELECT before and after.
using System;
using System.Collections.Generic;

namespace SAPbouiCOM
{
    internal static class Specifics
    {
        internal static object Make(Item it)
        {
            switch (it.ItemType)
            {
                case (int)BoFormItemTypes.it_BUTTON: return new Button();
                case (int)BoFormItemTypes.it_EDIT: case 118: return new EditText(it);
                case (int)BoFormItemTypes.it_FOLDER: return new Folder(it);
                case (int)BoFormItemTypes.it_COMBO_BOX: return new ComboBox(it);
                case (int)BoFormItemTypes.it_LINKED_BUTTON: return new LinkedButton();
                case (int)BoFormItemTypes.it_CHECK_BOX: return new CheckBox(it);
                case (int)BoFormItemTypes.it_OPTION_BUTTON: return new OptionBtn(it);
                case (int)BoFormItemTypes.it_MATRIX: return new Matrix(it);
                case (int)BoFormItemTypes.it_GRID: return new Grid(it);
                default: return new StaticText();
            }
        }

        /// <summary>What a press does to the item itself.</summary>
        internal static void Press(Item it)
        {
            object s = it.Specific;
            if (s is CheckBox) ((CheckBox)s).Checked = !((CheckBox)s).Checked;
            else if (s is OptionBtn) ((OptionBtn)s).Choose();
            else if (s is Folder) ((Folder)s).Choose();
        }
    }

    public interface IDataBind
    {
        string Alias { get; }
        string TableName { get; }
    }

    public class DataBind : IDataBind
    {
        private readonly Item item;
        internal DataBind(Item item) { this.item = item; TableName = ""; Alias = ""; }
        public bool DataBound { get; private set; }
        public string TableName { get; private set; }
        public string Alias { get; private set; }

        public void SetBound(bool Bound, string TableName = "", string Alias = "")
        {
            DataBound = Bound; this.TableName = TableName ?? ""; this.Alias = Alias ?? "";
        }

        internal string Get(string own)
        {
            if (!DataBound) return own;
            var ds = item.Form.DataSources;
            if (TableName == "") return ds.UserDataSources[Alias].ValueEx;
            var dt = ds.DataTables.Bound(TableName, ds);
            if (dt != null) return dt.Cell(Alias);
            var db = ds.DBDataSources[TableName];
            return db.Size == 0 ? "" : db.GetValue(Alias, db.Offset);
        }

        internal bool Set(string value)
        {
            if (!DataBound) return false;
            var ds = item.Form.DataSources;
            if (TableName == "") ds.UserDataSources[Alias].ValueEx = value;
            else if (ds.DataTables.Bound(TableName, ds) != null) ds.DataTables.Bound(TableName, ds).SetCell(Alias, value);
            else
            {
                var db = ds.DBDataSources[TableName];
                if (db.Size == 0) db.InsertRecord(0);
                db.SetValue(Alias, db.Offset, value);
            }
            return true;
        }
    }

    /// <summary>A value-holding control: an item, or a cell of a matrix column.</summary>
    public abstract class Holder
    {
        internal readonly Item Item;
        internal Func<string> CellGet;
        internal Action<string> CellSet;
        private string own = "";
        internal Holder(Item item) { Item = item; DataBind = new DataBind(item); }
        public DataBind DataBind { get; private set; }

        internal string Raw
        {
            get { return CellGet != null ? CellGet() : DataBind.Get(own); }
            set
            {
                value = value ?? "";
                if (Raw == value) return;
                if (CellSet != null) CellSet(value);
                else if (!DataBind.Set(value)) own = value;
                var f = Item.Form.Main ?? Item.Form;
                if (f.Host != null && f.Mode == BoFormMode.fm_OK_MODE && (DataBind.DataBound || CellSet != null)) f.Mode = BoFormMode.fm_UPDATE_MODE;
            }
        }
    }

    public class EditText : Holder
    {
        internal EditText(Item item) : base(item) { ChooseFromListUID = ""; ChooseFromListAlias = ""; }
        public string Value { get { return Raw; } set { Raw = value; } }
        public string String { get { return Raw; } set { Raw = value; } }
        public string ChooseFromListUID { get; set; }
        public string ChooseFromListAlias { get; set; }

        /// <summary>Opens the choose-from-list; the user closes it without choosing. A field without
        /// one opens the formatted search saved for it (CSHS on the form type, item, column -1): the
        /// rows of its query, of which the user picks the one queued by Host.QueuePick (none queued:
        /// the list is closed); its first column goes in the field.</summary>
        public void ClickPicker()
        {
            if (ChooseFromListUID == "")
            {
                var fms = Db.Select("CSHS", " WHERE [FormID] = @p0 AND [ItemID] = @p1 AND [ColID] = '-1'", new List<object> { Item.Form.TypeEx, Item.UniqueID });
                if (fms.Rows.Count == 0) throw new InvalidOperationException("No choose-from-list nor formatted search on " + Item.UniqueID);
                var q = Db.Select("OUQR", " WHERE [IntrnalKey] = @p0", new List<object> { fms.Rows[0]["QueryId"] });
                // The client puts the value of the form's field in place of each $[$item.0.0] first.
                string sql = System.Text.RegularExpressions.Regex.Replace(Db.Text(q.Rows[0]["QString"]), @"\$\[\$([^.\]]+)\.0\.0\]",
                    m => "'" + ((Holder)Item.Form.Items[m.Groups[1].Value].Specific).Raw.Replace("'", "''") + "'");
                var rows = SAPbobsCOM.CompanyDb.Query(SAPbobsCOM.CompanyDb.Connection, sql);
                if (Host.Picks.Count == 0) return;
                string key = Host.Picks.Dequeue();
                foreach (System.Data.DataRow r in rows.Rows) if (Db.Text(r[0]) == key) { Raw = key; return; }
                throw new ArgumentException("No row \"" + key + "\" in the formatted search of " + Item.UniqueID);
            }
            var cfl = Item.Form.ChooseFromLists[ChooseFromListUID];
            Item.Form.App.RaiseItemPair(Item.Form, BoEventTypes.et_CHOOSE_FROM_LIST, Item.UniqueID, cfl: cfl, keys: null);
        }
    }

    public class StaticText
    {
        public string Caption { get; set; }
    }

    public class Button
    {
        public string Caption { get; set; }
    }

    /// <summary>
    /// This class is empty in the stub, unlike the UI API's LinkedButton, which has LinkedObject
    /// and LinkedObjectType properties naming the object its arrow opens.
    /// </summary>
    public class LinkedButton
    {
    }

    public class CheckBox : Holder
    {
        internal CheckBox(Item item) : base(item) { ValOn = "Y"; ValOff = "N"; }
        public string Caption { get; set; }
        /// <summary>
        /// These are internal fields with the defaults Y and N in this stub, while the UI API's
        /// CheckBox exposes ValOn and ValOff as public properties an add-on sets before binding.
        /// </summary>
        internal string ValOn, ValOff;
        public bool Checked { get { return Raw == ValOn; } set { Raw = value ? ValOn : ValOff; } }
    }

    public class OptionBtn : Holder
    {
        internal string GroupUID;
        internal OptionBtn(Item item) : base(item) { ValOn = "1"; ValOff = "0"; }
        public string Caption { get; set; }
        /// <summary>
        /// These are internal fields with the defaults 1 and 0 in this stub, while the UI API's
        /// OptionBtn exposes ValOn and ValOff as public properties.
        /// </summary>
        internal string ValOn, ValOff;

        public bool Selected { get { return Raw == ValOn; } }

        /// <summary>Joins the group of that option button (they share one data source).</summary>
        public void GroupWith(string ItemUID)
        {
            var other = (OptionBtn)Item.Form.Items[ItemUID].Specific;
            GroupUID = other.GroupUID ?? other.Item.UniqueID;
            other.GroupUID = GroupUID;
        }

        internal void Choose()
        {
            if (GroupUID != null)
                foreach (var it in Item.Form.Items.List)
                    if (it != Item && it.Specific is OptionBtn && ((OptionBtn)it.Specific).GroupUID == GroupUID
                        && !(it.Specific as OptionBtn).DataBind.DataBound) ((OptionBtn)it.Specific).Raw = ((OptionBtn)it.Specific).ValOff;
            Raw = ValOn;
        }
    }

    public class Folder : Holder
    {
        internal string GroupUID;
        internal int Pane;
        internal Folder(Item item) : base(item) { }
        public string Caption { get; set; }
        /// <summary>
        /// This is an internal field in the stub, set by Choose on a press, while the UI API's
        /// Folder has a public Selected property and a public Select method.
        /// </summary>
        internal bool Selected;

        public void GroupWith(string ItemUID)
        {
            var other = (Folder)Item.Form.Items[ItemUID].Specific;
            GroupUID = other.GroupUID ?? other.Item.UniqueID;
            other.GroupUID = GroupUID;
        }

        internal void Choose()
        {
            foreach (var it in Item.Form.Items.List)
                if (it.Specific is Folder && ((Folder)it.Specific).GroupUID != null && ((Folder)it.Specific).GroupUID == GroupUID)
                    ((Folder)it.Specific).Selected = false;
            Selected = true;
            if (Pane > 0) Item.Form.PaneLevel = Pane;
        }
    }

    public interface IComboBox
    {
        DataBind DataBind { get; }
        ValidValues ValidValues { get; }
        ValidValue Selected { get; }
    }

    public class ComboBox : Holder, IComboBox
    {
        private readonly ValidValues values = new ValidValues();
        internal Func<List<ValidValue>> Source; // values the client fills in from the form's record
        internal ComboBox(Item item) : base(item) { }
        public ValidValues ValidValues
        {
            get
            {
                if (Source != null) { values.List.Clear(); values.List.AddRange(Source()); }
                return values;
            }
        }
        public BoExpandType ExpandType { get; set; }

        public string Value { get { return Raw; } }

        /// <summary>The valid value holding the current value, or Nothing.</summary>
        public ValidValue Selected { get { return ValidValues.Find(Raw); } }

        /// <summary>Selects a valid value; raises et_COMBO_SELECT before and after.</summary>
        public void Select(object Index, BoSearchKey SearchKey = BoSearchKey.psk_Index)
        {
            ValidValue v = ValidValues.Lookup(Index, SearchKey);
            if (Item.Form.App.RaiseItemPair(Item.Form, BoEventTypes.et_COMBO_SELECT, Item.UniqueID, between: () => Raw = v.Value))
                HostForms.Selected(Item);
        }

        public void SelectExclusive(object Index, BoSearchKey SearchKey = BoSearchKey.psk_Index)
        {
            Raw = ValidValues.Lookup(Index, SearchKey).Value;
        }
    }

    public class ValidValue
    {
        internal ValidValue(string value, string description) { Value = value; Description = description; }
        public string Value { get; private set; }
        public string Description { get; private set; }
    }

    public class ValidValues
    {
        internal readonly List<ValidValue> List = new List<ValidValue>();

        public int Count { get { return List.Count; } }

        public ValidValue Add(object Value, object Description)
        {
            string v = Convert.ToString(Value) ?? "";
            if (Find(v) != null) throw new ArgumentException("Valid value \"" + v + "\" already exists");
            var vv = new ValidValue(v, Convert.ToString(Description) ?? "");
            List.Add(vv);
            return vv;
        }

        public ValidValue this[object Index] { get { return Lookup(Index, Index is string ? BoSearchKey.psk_ByValue : BoSearchKey.psk_Index); } }

        public void Remove(object Index, BoSearchKey SearchKey = BoSearchKey.psk_Index)
        {
            List.Remove(Lookup(Index, SearchKey));
        }

        internal ValidValue Find(string value)
        {
            foreach (var v in List) if (v.Value == value) return v;
            return null;
        }

        internal ValidValue Lookup(object index, BoSearchKey key)
        {
            if (key == BoSearchKey.psk_Index)
            {
                int i = Convert.ToInt32(index);
                if (i < 0 || i >= List.Count) throw new ArgumentException("Valid value index " + i + " out of range");
                return List[i];
            }
            string s = Convert.ToString(index);
            foreach (var v in List)
                if (key == BoSearchKey.psk_ByValue ? v.Value == s : v.Description == s) return v;
            throw new ArgumentException("Valid value \"" + s + "\" not found");
        }
    }

    // ---- grid ----

    public class Grid
    {
        internal readonly Item Item;
        private DataTable table;
        internal Grid(Item item) { Item = item; Rows = new GridRows(this); Columns = new GridColumns(this); }

        public DataTable DataTable
        {
            get { return table; }
            set { table = value; Rows.SelectedRows.Clear(); Columns.Reset(); }
        }

        public GridRows Rows { get; private set; }
        public GridColumns Columns { get; private set; }
        public BoMatrixSelect SelectionMode { get; set; }

        /// <summary>Rows are neither grouped nor sorted by the client, so a grid row is its
        /// data table row.</summary>
        public int GetDataTableRowIndex(int RowIndex)
        {
            if (RowIndex < 0 || RowIndex >= Rows.Count) throw new ArgumentException("Row " + RowIndex + " out of range");
            return RowIndex;
        }

        /// <summary>
        /// This does nothing in the stub, while in the client it fits each grid column's width to
        /// its content.
        /// </summary>
        public void AutoResizeColumns() { }

        /// <summary>The client's selection on a click on a row's header (a cell click leaves the
        /// selection to the add-on): in single mode, or without Ctrl, only that row; Ctrl+click in
        /// auto mode adds or removes it.</summary>
        internal void Clicked(string colUID, int row, int modifiers)
        {
            if (colUID != "RowsHeader" || row < 0 || row >= Rows.Count || SelectionMode == BoMatrixSelect.ms_None) return;
            bool ctrl = SelectionMode != BoMatrixSelect.ms_Single && (modifiers & (int)BoModifiersEnum.mt_CTRL) != 0;
            if (ctrl && Rows.IsSelected(row)) { Rows.SelectedRows.Remove(row); return; }
            if (!ctrl) Rows.SelectedRows.Clear();
            Rows.SelectedRows.Add(row);
        }
    }

    public class GridRows
    {
        private readonly Grid grid;
        internal GridRows(Grid grid) { this.grid = grid; SelectedRows = new SelectedRows(() => Count, 0); }
        public SelectedRows SelectedRows { get; private set; }
        public int Count { get { return grid.DataTable == null ? 0 : grid.DataTable.Rows.Count; } }
        public bool IsSelected(int RowIndex) { return SelectedRows.List.Contains(RowIndex); }
    }

    public class SelectedRows
    {
        internal readonly List<int> List = new List<int>();
        private readonly Func<int> count;
        private readonly int first;
        internal SelectedRows(Func<int> count, int first) { this.count = count; this.first = first; }

        public int Count { get { return List.Count; } }

        public void Add(int RowIndex)
        {
            if (RowIndex < first || RowIndex >= count() + first) throw new ArgumentException("Row " + RowIndex + " out of range");
            if (!List.Contains(RowIndex)) List.Add(RowIndex);
        }

        public void Remove(int RowIndex) { List.Remove(RowIndex); }
        public void Clear() { List.Clear(); }

        /// <summary>The n-th selected row, in selection order or in row order.</summary>
        public int this[object Index, BoOrderType OrderType = BoOrderType.ot_SelectionOrder]
        {
            get
            {
                var l = new List<int>(List);
                if (OrderType == BoOrderType.ot_RowOrder) l.Sort();
                return l[Convert.ToInt32(Index)];
            }
        }
    }

    public interface ComboBoxColumn
    {
        ValidValues ValidValues { get; }
        BoComboDisplayType DisplayType { get; set; }
    }

    public class GridColumn : ComboBoxColumn
    {
        internal GridColumn(string uid) { UniqueID = uid; ValidValues = new ValidValues(); Type = BoGridColumnType.gct_EditText; LinkedObjectType = ""; }
        public string UniqueID { get; private set; }
        public BoGridColumnType Type { get; set; }
        public ValidValues ValidValues { get; private set; }
        public BoComboDisplayType DisplayType { get; set; }
        /// <summary>Of an edit text column: the object its link arrow opens (none when "").</summary>
        public string LinkedObjectType { get; set; }
    }

    public class GridColumns
    {
        private readonly Grid grid;
        private readonly List<GridColumn> list = new List<GridColumn>();
        internal GridColumns(Grid grid) { this.grid = grid; }

        internal void Reset()
        {
            list.Clear();
            if (grid.DataTable != null)
                foreach (System.Data.DataColumn c in grid.DataTable.T.Columns) list.Add(new GridColumn(c.ColumnName));
        }

        public int Count { get { return list.Count; } }

        public GridColumn this[object Index]
        {
            get
            {
                if (list.Count != (grid.DataTable == null ? 0 : grid.DataTable.T.Columns.Count)) Reset();
                if (!(Index is string)) return list[Convert.ToInt32(Index)];
                foreach (var c in list) if (c.UniqueID == (string)Index) return c;
                throw new ArgumentException("Grid column \"" + Index + "\" not found");
            }
        }
    }

    // ---- matrix ----

    public class Matrix
    {
        internal readonly Item Item;
        internal readonly List<Dictionary<string, string>> RowsData = new List<Dictionary<string, string>>();
        internal Matrix(Item item) { Item = item; Columns = new Columns(this); Selection = new SelectedRows(() => RowCount, 1); }
        internal SelectedRows Selection;

        public Columns Columns { get; private set; }
        /// <summary>
        /// This is an internal field in the stub, while the UI API's Matrix has a public
        /// SelectionMode property an add-on can set.
        /// </summary>
        internal BoMatrixSelect SelectionMode;
        public int RowCount { get { return RowsData.Count; } }

        public object GetCellSpecific(object ColumnUID, int RowNumber)
        {
            return Columns[ColumnUID].Cells[RowNumber].Specific;
        }

        /// <summary>Adds empty rows after the given 1-based row (-1: at the end).</summary>
        public void AddRow(int RowCount = 1, int Position = -1)
        {
            int at = Position < 0 || Position > RowsData.Count ? RowsData.Count : Position;
            // a column bound to a user data source takes the source's current value
            for (int i = 0; i < RowCount; i++)
            {
                var row = new Dictionary<string, string>();
                foreach (var c in Columns.List)
                    if (c.DataBind.DataBound && c.DataBind.TableName == "") row[c.UniqueID] = Item.Form.DataSources.UserDataSources[c.DataBind.Alias].ValueEx;
                RowsData.Insert(at + i, row);
            }
        }

        public void Clear() { RowsData.Clear(); Selection.Clear(); }

        public void SelectRow(int RowNumber, bool Select, bool MultiSelect)
        {
            if (!MultiSelect) Selection.Clear();
            if (Select) Selection.Add(RowNumber); else Selection.Remove(RowNumber);
        }

        public void ClearSelections() { Selection.Clear(); }

        /// <summary>The first selected row after RowNumber (-1 when none).</summary>
        public int GetNextSelectedRow(int RowNumber = 0, BoOrderType OrderType = BoOrderType.ot_SelectionOrder)
        {
            var l = new List<int>(Selection.List);
            if (OrderType == BoOrderType.ot_RowOrder) { l.Sort(); foreach (var r in l) if (r > RowNumber) return r; return -1; }
            int i = RowNumber <= 0 ? 0 : l.IndexOf(RowNumber) + 1;
            return i > 0 || RowNumber <= 0 ? (i < l.Count ? l[i] : -1) : -1;
        }

        /// <summary>Copies the row's cells into the data sources its columns are bound to.</summary>
        public void GetLineData(int RowNumber)
        {
            foreach (var c in Columns.List)
                if (c.DataBind.DataBound) c.DataBind.Set(Cell(RowNumber, c.UniqueID));
        }

        /// <summary>
        /// This does nothing in the stub, while in the client it fits each matrix column's width to
        /// its content.
        /// </summary>
        public void AutoResizeColumns() { }

        internal string Cell(int row, string col)
        {
            if (row < 1 || row > RowsData.Count) throw new ArgumentException("Row " + row + " out of range");
            string v; return RowsData[row - 1].TryGetValue(col, out v) ? v : "";
        }
    }

    public interface IColumn
    {
        string UniqueID { get; }
        Cells Cells { get; }
    }

    public class Column : IColumn
    {
        internal readonly Matrix Matrix;
        internal readonly int Type;
        internal Column(Matrix m, string uid, int type)
        {
            Matrix = m; UniqueID = uid; Type = type; Visible = true;
            Cells = new Cells(this); DataBind = new DataBind(m.Item); ValidValues = new ValidValues();
        }
        public string UniqueID { get; private set; }
        public bool Visible { get; set; }
        public int Width { get; set; }
        internal string ChooseFromListUID = "";
        public Cells Cells { get; private set; }
        public DataBind DataBind { get; private set; }
        public ValidValues ValidValues { get; private set; }
    }

    public class Columns
    {
        private readonly Matrix matrix;
        internal readonly List<Column> List = new List<Column>();
        internal Columns(Matrix m) { matrix = m; }

        public Column this[object Index]
        {
            get
            {
                if (!(Index is string)) return List[Convert.ToInt32(Index)];
                foreach (var c in List) if (c.UniqueID == (string)Index) return c;
                throw new ArgumentException("Column \"" + Index + "\" not found in " + matrix.Item.UniqueID);
            }
        }

        /// <summary>
        /// This is internal in the stub, while the UI API's Columns.Add is public, so an add-on can
        /// add its own matrix columns.
        /// </summary>
        internal Column Add(string UniqueID, BoFormItemTypes ColumnType)
        {
            var c = new Column(matrix, UniqueID, (int)ColumnType);
            List.Add(c);
            return c;
        }
    }

    public class Cells
    {
        private readonly Column column;
        internal Cells(Column c) { column = c; }
        public int Count { get { return column.Matrix.RowCount; } }

        /// <summary>The cell of a 1-based row.</summary>
        public Cell this[object Index]
        {
            get
            {
                int row = Convert.ToInt32(Index);
                column.Matrix.Cell(row, column.UniqueID);
                return new Cell(column, row);
            }
        }
    }

    public class Cell
    {
        private readonly Column column;
        private readonly int row;
        internal Cell(Column c, int row) { column = c; this.row = row; }

        /// <summary>An EditText, CheckBox or ComboBox over this cell's value.</summary>
        public object Specific
        {
            get
            {
                Holder h;
                var it = column.Matrix.Item;
                if (column.Type == (int)BoFormItemTypes.it_CHECK_BOX) h = new CheckBox(it);
                else if (column.Type == (int)BoFormItemTypes.it_COMBO_BOX) { var cb = new ComboBox(it); cb.ValidValues.List.AddRange(column.ValidValues.List); h = cb; }
                else h = new EditText(it);
                var m = column.Matrix; var col = column.UniqueID; int r = row;
                h.CellGet = () => m.Cell(r, col);
                h.CellSet = v => { m.Cell(r, col); m.RowsData[r - 1][col] = v; };
                return h;
            }
        }

        public void Click(BoCellClickType ClickType = BoCellClickType.ct_Regular, int modifiers = 0)
        {
            column.Matrix.Item.ClickCell(column.UniqueID, row, modifiers, BoEventTypes.et_CLICK);
        }
    }
}
