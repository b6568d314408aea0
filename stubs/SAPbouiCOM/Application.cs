// Stand-in of the SAP Business One client's UI API (SAPbouiCOM), for running the add-on without the
// client: it draws nothing, it holds the state of the menus, forms and items, and raises to the
// add-on the events the client would raise (item, menu, form data, application events). Data comes
// from the company database of the DI API stand-in (SAPbobsCOM.CompanyDb). What only a test or the
// person at the client does (answer a message box, type in a field, end the session) is in Host.cs.
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace SAPbouiCOM
{
    public delegate void _IApplicationEvents_ItemEventEventHandler(string FormUID, ref ItemEvent pVal, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_MenuEventEventHandler(ref MenuEvent pVal, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_FormDataEventEventHandler(ref BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_AppEventEventHandler(BoAppEventTypes EventType);

    /// <summary>Entry point: the add-on connects with the connection string it was started with.</summary>
    public class SboGuiApi
    {
        /// <summary>
        /// Unlike the client's UI API, no running client is looked up here: the string is only
        /// checked for being empty and kept in Host, and the session is started.
        /// </summary>
        public void Connect(string ConnectionString)
        {
            if (string.IsNullOrEmpty(ConnectionString))
                throw new ArgumentException("Connection string is empty");
            Host.ConnectionString = ConnectionString;
            Session.Start();
        }

        /// <summary>
        /// ConnectionID is ignored in this stub: every call returns the single Host.Application.
        /// </summary>
        public Application GetApplication(int ConnectionID = -1)
        {
            if (Host.ConnectionString == null) throw new InvalidOperationException("Not connected");
            return Host.Application;
        }
    }

    public class Application
    {
        public event _IApplicationEvents_ItemEventEventHandler ItemEvent;
        public event _IApplicationEvents_MenuEventEventHandler MenuEvent;
        public event _IApplicationEvents_FormDataEventEventHandler FormDataEvent;
        public event _IApplicationEvents_AppEventEventHandler AppEvent;

        internal EventFilters Filters;

        public Application()
        {
            AllForms = new Forms(this);
            Menus = new Menus(this);
            StatusBar = new StatusBar();
            Company = new Company();
        }

        internal readonly Forms AllForms;

        /// <summary>Throws once the client session has ended, as the gone client does.</summary>
        public Forms Forms
        {
            get
            {
                if (Host.Ended) throw new System.Runtime.InteropServices.COMException("The RPC server is unavailable", unchecked((int)0x800706BA));
                return AllForms;
            }
        }

        public Menus Menus { get; private set; }
        public StatusBar StatusBar { get; private set; }
        public Company Company { get; private set; }
        private bool autoRefresh = true;
        private long metadataAtStop;

        /// <summary>Turned back on after user tables, fields or valid values were added while it was off, the
        /// client reloads its metadata: it asks to close all windows and, on "yes", closes them.</summary>
        public bool MetadataAutoRefresh
        {
            get { return autoRefresh; }
            set
            {
                if (value == autoRefresh) return;
                autoRefresh = value;
                if (!value) { metadataAtStop = MetadataCount(); return; }
                if (MetadataCount() == metadataAtStop || AllForms.List.Count == 0) return;
                if (MessageBox("Les données de structure ont été modifiées. Fermer toutes les fenêtres ?", 1, "Oui", "Non") != 1) return;
                foreach (var f in AllForms.List.ToArray()) if (AllForms.List.Contains(f)) f.Close();
            }
        }

        private static long MetadataCount()
        {
            try
            {
                var t = SAPbobsCOM.CompanyDb.Query(SAPbobsCOM.CompanyDb.Connection, "SELECT (SELECT COUNT(*) FROM OUTB) + (SELECT COUNT(*) FROM CUFD) + (SELECT COUNT(*) FROM UFD1)");
                return Convert.ToInt64(t.Rows[0][0]);
            }
            catch (DbException) { return 0; }
        }

        /// <summary>Runs an XML batch: menus to add or remove, forms to add or update.</summary>
        public void LoadBatchActions(string Actions)
        {
            FormXml.Load(this, Actions);
        }

        /// <summary>Raises MenuEvent before, does the client's own action, raises it after.</summary>
        public void ActivateMenuItem(string MenuUID)
        {
            if (!Menus.Exists(MenuUID)) throw new ArgumentException("Menu " + MenuUID + " not found");
            if (!RaiseMenu(MenuUID, true)) return;
            HostForms.DoMenu(this, MenuUID);
            RaiseMenu(MenuUID, false);
        }

        /// <summary>Keys typed in the active field or matrix cell: characters are added to its
        /// value; "{TAB}" or "^{TAB}" leaves it (validate, lost focus); other {keys} do nothing.</summary>
        public void SendKeys(string Keys)
        {
            Form f = AllForms.Active;
            if (f == null || string.IsNullOrEmpty(f.ActiveItem)) return;
            if (Keys == "{TAB}" || Keys == "^{TAB}") { Host.Leave(f, f.ActiveItem); return; }
            // Unlike the client, which sends these as real keystrokes to its window, braced keys
            // other than the two tabs do nothing in this stub.
            if (Keys.StartsWith("{") && Keys.EndsWith("}")) return;
            object s = f.Items[f.ActiveItem].Specific;
            if (s is Matrix && f.ActiveCol != "") s = ((Matrix)s).Columns[f.ActiveCol].Cells[f.ActiveRow].Specific;
            var e = s as EditText;
            if (e == null) return;
            e.Value += Keys;
            f.Edited = true;
        }

        /// <summary>
        /// Only cot_Conditions can be created here; other types the client creates, such as form
        /// creation parameters, throw ArgumentException in this stub.
        /// </summary>
        public object CreateObject(BoCreatableObjectType Type)
        {
            if (Type == BoCreatableObjectType.cot_Conditions) return new Conditions();
            throw new ArgumentException("Cannot create " + Type);
        }

        /// <summary>Returns the queued answer of a test, else the default button (1-based).</summary>
        public int MessageBox(string Text, int DefaultBtn = 1, string Btn1Caption = "Ok", string Btn2Caption = "", string Btn3Caption = "")
        {
            // No dialog is shown and nothing waits for a click as in the client; the button
            // captions are ignored, and the text only goes to Host.Messages and the session log.
            Host.Messages.Add(Text);
            Session.Write("Message : " + Text);
            if (Host.Answers.Count > 0) return Host.Answers.Dequeue();
            return DefaultBtn;
        }

        /// <summary>Opens the client's form of an object on the record with that key.</summary>
        public Form OpenForm(BoFormObjectEnum Type, string ObjectId, string ObjectKey)
        {
            // ObjectId is ignored in this stub; the form is looked up only by the numeric value of
            // Type and by ObjectKey.
            return HostForms.Open(this, ((int)Type).ToString(), ObjectKey);
        }

        public void SetFilter(EventFilters Filters)
        {
            this.Filters = Filters;
        }

        public void SetStatusBarMessage(string Text, BoMessageTime Seconds = BoMessageTime.bmt_Medium, bool IsError = true)
        {
            StatusBar.SetText(Text, Seconds, IsError ? BoStatusBarMessageType.smt_Error : BoStatusBarMessageType.smt_Warning);
        }

        // ---- raising events ----

        internal bool Passes(BoEventTypes type, string formTypeEx)
        {
            return Filters == null || Filters.Passes(type, formTypeEx);
        }

        internal bool RaiseItem(ItemEvent e)
        {
            bool bubble = true;
            if (ItemEvent == null || !Passes(e.EventType, e.FormTypeEx)) return true;
            ItemEvent(e.FormUID, ref e, ref bubble);
            return bubble;
        }

        /// <summary>Raises an item event before then, unless cancelled, after; false if cancelled.</summary>
        internal bool RaiseItemPair(Form f, BoEventTypes type, string itemUID, string colUID = "", int row = -1, int modifiers = 0,
                                    Action between = null, ChooseFromList cfl = null, string[] keys = null)
        {
            var e = new ItemEvent(f, type, true) { ItemUID = itemUID, ColUID = colUID, Row = row, Modifiers = (BoModifiersEnum)modifiers };
            if (cfl != null) e.ChooseFromListUID = cfl.UniqueID;
            if (!RaiseItem(e)) return false;
            between?.Invoke();
            var a = new ItemEvent(f, type, false) { ItemUID = itemUID, ColUID = colUID, Row = row, Modifiers = (BoModifiersEnum)modifiers, ChooseFromListUID = e.ChooseFromListUID };
            if (cfl != null) a.SelectedObjects = cfl.Pick(keys);
            RaiseItem(a);
            return true;
        }

        internal bool RaiseMenu(string menuUID, bool before)
        {
            bool bubble = true;
            if (MenuEvent == null || !Passes(BoEventTypes.et_MENU_CLICK, null)) return true;
            var e = new MenuEvent { MenuUID = menuUID, BeforeAction = before };
            MenuEvent(ref e, ref bubble);
            return bubble;
        }

        internal bool RaiseFormData(Form f, BoEventTypes type, bool before, string objectKey)
        {
            bool bubble = true;
            if (FormDataEvent == null || !Passes(type, f.TypeEx)) return true;
            var e = new BusinessObjectInfo { FormUID = f.UniqueID, FormTypeEx = f.TypeEx, EventType = type, BeforeAction = before, ActionSuccess = !before, ObjectKey = objectKey };
            FormDataEvent(ref e, ref bubble);
            return bubble;
        }

        internal void RaiseApp(BoAppEventTypes type)
        {
            AppEvent?.Invoke(type);
        }
    }

    /// <summary>The client's company: hands out the DI API company of the same session.</summary>
    public class Company
    {
        public object GetDICompany()
        {
            return SAPbobsCOM.CompanyDb.Session;
        }
    }

    public class MenuEvent
    {
        public string MenuUID { get; internal set; }
        public bool BeforeAction { get; internal set; }
    }

    public class BusinessObjectInfo
    {
        public string FormUID { get; internal set; }
        public string FormTypeEx { get; internal set; }
        public BoEventTypes EventType { get; internal set; }
        public bool BeforeAction { get; internal set; }
        /// <summary>After the action: it succeeded (the stand-in raises the after event only then).</summary>
        public bool ActionSuccess { get; internal set; }
        public string ObjectKey { get; internal set; }
    }

    public interface IChooseFromListEvent
    {
        DataTable SelectedObjects { get; }
        string ChooseFromListUID { get; }
    }

    public interface ChooseFromListEvent : IChooseFromListEvent
    {
        string ItemUID { get; }
        string FormUID { get; }
        bool BeforeAction { get; }
        BoEventTypes EventType { get; }
    }

    public class ItemEvent : ChooseFromListEvent
    {
        internal ItemEvent(Form f, BoEventTypes type, bool before)
        {
            FormUID = f.UniqueID; FormTypeEx = f.TypeEx;
            int t; FormType = int.TryParse(f.TypeEx, out t) ? t : 0;
            EventType = type; BeforeAction = before; ItemUID = ""; ColUID = ""; Row = -1;
        }
        public string FormUID { get; internal set; }
        public string FormTypeEx { get; internal set; }
        public int FormType { get; internal set; }
        public string ItemUID { get; internal set; }
        public string ColUID { get; internal set; }
        public int Row { get; internal set; }
        public BoEventTypes EventType { get; internal set; }
        public bool BeforeAction { get; internal set; }
        public BoModifiersEnum Modifiers { get; internal set; }
        public DataTable SelectedObjects { get; internal set; }
        public string ChooseFromListUID { get; internal set; }
    }

    // ---- menus ----

    public class Menus
    {
        private readonly Application app;
        internal readonly Dictionary<string, MenuItem> All = new Dictionary<string, MenuItem>();

        internal Menus(Application app)
        {
            this.app = app;
            // The client's own entries the add-on hangs its menus on or activates.
            foreach (var id in new[] { "43520", "43525", "1281", "1282", "1283", "1284", "1285", "1286", "1287", "1288", "1289", "1290", "1291",
                                       "2049", "2050", "2051", "2053", "2058", "2306", "2561", "3585", "3591", "6913" })
                All[id] = new MenuItem(app, id, "");
        }

        public MenuItem this[string Index]
        {
            get
            {
                MenuItem m;
                if (!All.TryGetValue(Index, out m)) throw new ArgumentException("Menu " + Index + " not found");
                return m;
            }
        }

        public bool Exists(string UniqueID) { return All.ContainsKey(UniqueID); }

        /// <summary>Removes the entry and every entry under it.</summary>
        public void RemoveEx(string UniqueID)
        {
            if (!All.ContainsKey(UniqueID)) throw new ArgumentException("Menu " + UniqueID + " not found");
            All.Remove(UniqueID);
            var children = new List<string>();
            foreach (var m in All.Values) if (m.FatherUID == UniqueID) children.Add(m.UID);
            foreach (var c in children) RemoveEx(c);
        }

        internal void Add(string uid, string father)
        {
            if (!All.ContainsKey(father)) throw new ArgumentException("Father menu " + father + " not found");
            if (All.ContainsKey(uid)) throw new ArgumentException("Menu " + uid + " already exists");
            All[uid] = new MenuItem(app, uid, father);
        }
    }

    public class MenuItem
    {
        private readonly Application app;
        internal MenuItem(Application app, string uid, string father)
        {
            this.app = app; UID = uid; FatherUID = father;
        }
        internal readonly string UID, FatherUID;
        public bool Checked { get; set; }

        public void Activate() { app.ActivateMenuItem(UID); }
    }

    // ---- status bar ----

    public class StatusBar
    {
        public void SetText(string Text, BoMessageTime Seconds = BoMessageTime.bmt_Short, BoStatusBarMessageType Type = BoStatusBarMessageType.smt_Error)
        {
            // Nothing is displayed and Seconds is ignored; the message is only recorded with its
            // type in Host.StatusMessages and written to the session log.
            Host.StatusMessages.Add(new Host.Status(Text, Type));
            Session.Write(Type + " : " + Text);
        }

        public ProgressBar CreateProgressBar(string Text, int Maximum, bool Stoppable)
        {
            if (Host.Progress != null) throw new InvalidOperationException("A progress bar is already running");
            // Text and Stoppable are ignored in this stub, and the only state the bar keeps is
            // Maximum and Value.
            Host.Progress = new ProgressBar { Maximum = Maximum };
            return Host.Progress;
        }
    }

    public class ProgressBar
    {
        public int Maximum { get; set; }
        public int Value { get; set; }
        public void Stop() { if (Host.Progress == this) Host.Progress = null; }
    }

    // ---- event filters ----

    public class EventFilters
    {
        internal readonly List<EventFilter> List = new List<EventFilter>();

        public EventFilter Add(BoEventTypes FilterType)
        {
            var f = new EventFilter(FilterType);
            List.Add(f);
            return f;
        }

        internal bool Passes(BoEventTypes type, string formTypeEx)
        {
            foreach (var f in List)
                if (f.EventType == type && (formTypeEx == null || f.FormTypes.Count == 0 || f.FormTypes.Contains(formTypeEx))) return true;
            return false;
        }
    }

    public class EventFiltersClass : EventFilters { }

    public class EventFilter
    {
        internal readonly BoEventTypes EventType;
        internal readonly List<string> FormTypes = new List<string>();
        internal EventFilter(BoEventTypes type) { EventType = type; }
        public void AddEx(string FormType) { FormTypes.Add(FormType.Trim()); }
    }
}
