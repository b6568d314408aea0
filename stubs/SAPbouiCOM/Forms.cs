// Stand-in of the SAP Business One UI API (SAPbouiCOM): forms and their items. A form holds its
// items, data sources, mode and pane level; closing it raises et_FORM_CLOSE and et_FORM_UNLOAD.
// An item's click raises et_CLICK, then et_ITEM_PRESSED for buttons, check boxes, option buttons
// and folders, before and after, to the add-on's handlers; the client's buttons "1" and "2" then
// do what the client does (HostForms.cs).
using System;
using System.Collections.Generic;

namespace SAPbouiCOM
{
    public class Forms
    {
        private readonly Application app;
        internal readonly List<Form> List = new List<Form>();
        internal Form Active;
        private int next;

        internal Forms(Application app) { this.app = app; }

        public Form this[object Index]
        {
            get
            {
                if (Index is int || Index is short || Index is long)
                {
                    int i = Convert.ToInt32(Index);
                    if (i < 0 || i >= List.Count) throw new ArgumentException("Form - Invalid Form index " + i);
                    return List[i];
                }
                string uid = Convert.ToString(Index);
                foreach (var f in List) if (f.UniqueID == uid) return f;
                throw new ArgumentException("Form - Invalid Form \"" + uid + "\"");
            }
        }

        public int Count
        {
            get
            {
                if (Host.Ended) throw new System.Runtime.InteropServices.COMException("The RPC server is unavailable", unchecked((int)0x800706BA));
                return List.Count;
            }
        }

        public Form ActiveForm
        {
            get
            {
                if (Active == null) throw new InvalidOperationException("Form - No active form");
                return Active;
            }
        }

        public Form GetFormByTypeAndCount(int Type, int Count)
        {
            foreach (var f in List) if (f.TypeEx == Type.ToString() && f.TypeCount == Count) return f;
            throw new ArgumentException("Form - Invalid Form type " + Type + " count " + Count);
        }

        /// <summary>A blank form of that type; the unique id is generated.</summary>
        public Form Add(string FormType, BoFormTypes BorderStyle = BoFormTypes.ft_Fixed, int Count = 0)
        {
            // BorderStyle plays no part in this stub, while the client draws the form with the
            // border style it is given.
            Form f = Create(List.Exists(o => o.UniqueID == FormType) ? null : FormType, FormType, "");
            Loaded(f);
            return f;
        }

        internal Form Create(string uid, string typeEx, string title)
        {
            if (string.IsNullOrEmpty(uid)) uid = "F_" + (++next);
            foreach (var o in List) if (o.UniqueID == uid) throw new ArgumentException("Form - Already exists \"" + uid + "\"");
            int count = 1;
            while (List.Exists(o => o.TypeEx == typeEx && o.TypeCount == count)) count++;
            var f = new Form(app, uid, typeEx, count) { Title = title };
            List.Add(f);
            return f;
        }

        /// <summary>The form is built: et_FORM_LOAD, then it becomes the active form.</summary>
        internal void Loaded(Form f)
        {
            app.RaiseItemPair(f, BoEventTypes.et_FORM_LOAD, "");
            if (List.Contains(f)) f.Select();
            Session.Write("Fenêtre ouverte : " + f.TypeEx + " " + f.Title);
        }
    }

    public class Form
    {
        internal readonly Application App;
        internal bool Edited;
        internal string ActiveItemUID = "";
        internal string ActiveCol = "";
        internal int ActiveRow = -1;
        internal HostForms.Def Host;
        internal Form Main; // of a user-fields window: the client form whose record it shows
        internal readonly Dictionary<string, bool> Menus = new Dictionary<string, bool>();
        private BoFormMode mode = BoFormMode.fm_OK_MODE;

        internal Form(Application app, string uid, string typeEx, int count)
        {
            App = app; UniqueID = uid; TypeEx = typeEx; TypeCount = count;
            Items = new Items(this);
            DataSources = new DataSources();
            ChooseFromLists = new ChooseFromLists();
        }

        public string UniqueID { get; private set; }
        public string TypeEx { get; private set; }
        public int TypeCount { get; internal set; }
        public string Title { get; set; }
        public int Left { get; set; }
        public int Top { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public int PaneLevel { get; set; }
        public Items Items { get; private set; }
        public DataSources DataSources { get; internal set; }
        public ChooseFromLists ChooseFromLists { get; private set; }

        /// <summary>Changing to find or add mode on a client form empties its record.</summary>
        public BoFormMode Mode
        {
            get { return mode; }
            set
            {
                if (value == mode) return;
                mode = value;
                if (Host != null && (value == BoFormMode.fm_FIND_MODE || value == BoFormMode.fm_ADD_MODE)) HostForms.Clear(this);
            }
        }

        internal void ModeQuiet(BoFormMode value) { mode = value; }

        public string ActiveItem
        {
            get { return ActiveItemUID; }
            set { ActiveItemUID = Items[value].UniqueID; }
        }

        /// <summary>Nothing is drawn, so there is nothing to hold back.</summary>
        public void Freeze(bool newVal) { }

        public void Select()
        {
            if (App.AllForms.Active == this) return;
            App.AllForms.Active = this;
            App.RaiseItemPair(this, BoEventTypes.et_FORM_ACTIVATE, "");
        }

        /// <summary>et_FORM_CLOSE (cancellable), then et_FORM_UNLOAD; the form is gone.</summary>
        public void Close()
        {
            if (!App.AllForms.List.Contains(this)) throw new InvalidOperationException("Form - Invalid Form \"" + UniqueID + "\"");
            if (!App.RaiseItemPair(this, BoEventTypes.et_FORM_CLOSE, "")) return;
            foreach (var side in App.AllForms.List.FindAll(o => o.Main == this)) side.Close();
            App.RaiseItemPair(this, BoEventTypes.et_FORM_UNLOAD, "", between: () =>
            {
                App.AllForms.List.Remove(this);
                if (App.AllForms.Active == this)
                    App.AllForms.Active = App.AllForms.List.Count > 0 ? App.AllForms.List[App.AllForms.List.Count - 1] : null;
            });
        }

        public void EnableMenu(string MenuUID, bool EnableFlag) { Menus[MenuUID] = EnableFlag; }

        /// <summary>
        /// Update and Refresh do nothing in this stub; in the client they redraw the form on
        /// screen.
        /// </summary>
        public void Update() { }
        public void Refresh() { }

        /// <summary>The form's new size.</summary>
        public void Resize(int lWidth, int lHeight)
        {
            Width = lWidth; Height = lHeight;
        }
    }

    public interface IItems
    {
        Item this[object Index] { get; }
    }

    public class Items : IItems
    {
        private readonly Form form;
        internal readonly List<Item> List = new List<Item>();

        internal Items(Form form) { this.form = form; }

        public Item this[object Index]
        {
            get
            {
                if (Index is int || Index is short || Index is long)
                {
                    int i = Convert.ToInt32(Index);
                    if (i < 0 || i >= List.Count) throw new ArgumentException("Item - Invalid index " + i);
                    return List[i];
                }
                Item it = Find(Convert.ToString(Index));
                if (it == null) throw new ArgumentException("Item - Invalid item \"" + Index + "\" on form " + form.UniqueID);
                return it;
            }
        }

        public Item Add(string UniqueID, BoFormItemTypes Type)
        {
            if (Find(UniqueID) != null) throw new ArgumentException("Item - Already exists \"" + UniqueID + "\"");
            var it = new Item(form, UniqueID, (int)Type);
            List.Add(it);
            return it;
        }

        internal Item Find(string uid)
        {
            foreach (var it in List) if (it.UniqueID == uid) return it;
            return null;
        }
    }

    public class Item
    {
        internal readonly Form Form;
        private object specific;

        internal Item(Form form, string uid, int type)
        {
            Form = form; UniqueID = uid; ItemType = type; Enabled = true; Visible = true; LinkTo = ""; Description = "";
        }

        public string UniqueID { get; private set; }
        internal int ItemType;
        public BoFormItemTypes Type { get { return (BoFormItemTypes)ItemType; } }
        public bool Enabled { get; set; }
        public bool Visible { get; set; }
        public int FromPane { get; set; }
        public int ToPane { get; set; }
        public int Left { get; set; }
        public int Top { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        internal string LinkTo, Description;

        /// <summary>The item's own object: EditText, ComboBox, Button, Grid, Matrix...</summary>
        public object Specific
        {
            get { return specific ?? (specific = Specifics.Make(this)); }
        }

        /// <summary>The user clicks the item. Nothing happens on a disabled or hidden item.</summary>
        public void Click(BoCellClickType ClickType = BoCellClickType.ct_Regular)
        {
            if (!Form.App.AllForms.List.Contains(Form)) throw new InvalidOperationException("Form - Invalid Form \"" + Form.UniqueID + "\"");
            if (!Enabled || !Visible) return;
            var app = Form.App;
            if (Form.ActiveItemUID != "" && Form.ActiveItemUID != UniqueID && Form.Items.Find(Form.ActiveItemUID) != null)
                Host.Leave(Form, Form.ActiveItemUID);
            if (!app.RaiseItemPair(Form, BoEventTypes.et_CLICK, UniqueID)) return;
            Form.ActiveItemUID = UniqueID; Form.ActiveCol = ""; Form.ActiveRow = -1;
            object s = Specific;
            if (s is Button || s is CheckBox || s is OptionBtn || s is Folder || s is LinkedButton)
            {
                BoFormMode before = Form.Mode;
                bool pressed = app.RaiseItemPair(Form, BoEventTypes.et_ITEM_PRESSED, UniqueID, between: () => { Specifics.Press(this); HostForms.Pressed(this); });
                if (pressed) HostForms.AfterPressed(this, before);
            }
        }

        internal void ClickCell(string colUID, int row, int modifiers, BoEventTypes type)
        {
            if (!Enabled && !(Specific is Grid)) return;
            Form.ActiveItemUID = UniqueID; Form.ActiveCol = colUID; Form.ActiveRow = row;
            // A click on a grid row's header selects it; the client then raises et_ITEM_PRESSED
            // after the click on a grid cell or title.
            var g = type == BoEventTypes.et_CLICK ? Specific as Grid : null;
            if (Form.App.RaiseItemPair(Form, type, UniqueID, colUID, row, modifiers, between: g == null ? (Action)null : () => g.Clicked(colUID, row, modifiers)) && g != null)
                Form.App.RaiseItemPair(Form, BoEventTypes.et_ITEM_PRESSED, UniqueID, colUID, row, modifiers);
        }
    }

    public class ChooseFromLists
    {
        internal readonly List<ChooseFromList> List = new List<ChooseFromList>();

        public ChooseFromList this[object Index]
        {
            get
            {
                if (Index is int) return List[(int)Index];
                foreach (var c in List) if (c.UniqueID == Convert.ToString(Index)) return c;
                throw new ArgumentException("ChooseFromList - Invalid \"" + Index + "\"");
            }
        }

    }
}
