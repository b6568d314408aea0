// Stand-in of the SAP Business One UI API (SAPbouiCOM): what only the person at the client, or a
// test acting as that person, does. Answers queued for message boxes, messages shown, the status
// bar's last messages, typing in a field, picking in a choose-from-list or a formatted search, clicking a grid or matrix
// cell, and the end of the session (AppEvent).
using System;
using System.Collections.Generic;

namespace SAPbouiCOM
{
    public static class Host
    {
        public class Status
        {
            public readonly string Text;
            public readonly BoStatusBarMessageType Type;
            public Status(string text, BoStatusBarMessageType type) { Text = text; Type = type; }
            public override string ToString() { return Type + ": " + Text; }
        }

        private static Application app;

        /// <summary>The client session's application (one per session).</summary>
        public static Application Application { get { return app ?? (app = new Application()); } }

        /// <summary>The connection string given to SboGuiApi.Connect, as it was given.</summary>
        public static string ConnectionString { get; internal set; }

        /// <summary>True once the session has ended: the client's forms can no longer be reached.</summary>
        public static bool Ended { get; internal set; }

        /// <summary>Texts of the message boxes shown, in order.</summary>
        public static readonly List<string> Messages = new List<string>();
        /// <summary>Status bar messages, in order; the last one is LastStatus.</summary>
        public static readonly List<Status> StatusMessages = new List<Status>();
        internal static readonly Queue<int> Answers = new Queue<int>();
        internal static readonly Queue<string> Picks = new Queue<string>();
        internal static ProgressBar Progress;

        public static string LastStatus { get { return StatusMessages.Count == 0 ? null : StatusMessages[StatusMessages.Count - 1].Text; } }

        /// <summary>The next message box returns this button (1-based) instead of its default.</summary>
        public static void QueueAnswer(int Button) { Answers.Enqueue(Button); }

        /// <summary>In the next formatted search list the user opens, the row whose first column holds the key is picked.</summary>
        public static void QueuePick(string Key) { Picks.Enqueue(Key); }

        /// <summary>A new client session: no forms, only the client's own menus, nothing recorded.</summary>
        public static void Reset()
        {
            app = null; ConnectionString = null; Progress = null; Ended = false;
            Messages.Clear(); StatusMessages.Clear(); Answers.Clear(); Picks.Clear();
        }

        /// <summary>The client session ends: raises AppEvent to the add-on.</summary>
        public static void EndSession(BoAppEventTypes EventType = BoAppEventTypes.aet_ShutDown)
        {
            Application.RaiseApp(EventType);
            Ended = true;
        }

        /// <summary>The user clicks in the field, types the value and leaves it.</summary>
        public static void Type(Form Form, string ItemUID, string Value)
        {
            Item it = Form.Items[ItemUID];
            it.Click();
            if (it.Specific is EditText) ((EditText)it.Specific).Value = Value;
            else if (it.Specific is ComboBox) ((ComboBox)it.Specific).Select(Value, BoSearchKey.psk_ByValue);
            else throw new ArgumentException("Item " + ItemUID + " takes no typing");
            // The user's edit of a field bound to a table puts an add-on form shown in OK mode in update mode.
            if (Form.Host == null && Form.Mode == BoFormMode.fm_OK_MODE && ((Holder)it.Specific).DataBind.TableName != "") Form.Mode = BoFormMode.fm_UPDATE_MODE;
            Form.Edited = true;
            Leave(Form, ItemUID);
        }

        internal static void Leave(Form f, string itemUID)
        {
            var app = f.App;
            string col = f.ActiveItemUID == itemUID ? f.ActiveCol : "";
            int row = f.ActiveItemUID == itemUID ? f.ActiveRow : -1;
            if (f.Edited && !app.RaiseItemPair(f, BoEventTypes.et_VALIDATE, itemUID, col, row)) return;
            f.Edited = false;
            app.RaiseItemPair(f, BoEventTypes.et_LOST_FOCUS, itemUID, col, row);
            if (f.ActiveItem == itemUID) f.ActiveItemUID = "";
        }

        /// <summary>The user opens the choose-from-list of the field and picks the rows whose first
        /// column holds one of the keys (the first row found when no key is given).</summary>
        public static void ChooseFromList(Form Form, string ItemUID, params string[] Keys)
        {
            Item it = Form.Items[ItemUID];
            string cflUID = it.Specific is EditText ? ((EditText)it.Specific).ChooseFromListUID : null;
            if (string.IsNullOrEmpty(cflUID)) throw new ArgumentException("Item " + ItemUID + " has no choose-from-list");
            ChooseFromList cfl = Form.ChooseFromLists[cflUID];
            Form.App.RaiseItemPair(Form, BoEventTypes.et_CHOOSE_FROM_LIST, ItemUID, between: null, cfl: cfl, keys: Keys);
        }

        /// <summary>The same in a cell of a matrix column that has a choose-from-list (row 1-based).</summary>
        public static void ChooseFromListInCell(Form Form, string ItemUID, string ColUID, int Row, params string[] Keys)
        {
            var m = (Matrix)Form.Items[ItemUID].Specific;
            Column c = m.Columns[ColUID];
            m.Cell(Row, ColUID);
            if (c.ChooseFromListUID == "") throw new ArgumentException("Column " + ColUID + " has no choose-from-list");
            Form.App.RaiseItemPair(Form, BoEventTypes.et_CHOOSE_FROM_LIST, ItemUID, ColUID, Row, cfl: Form.ChooseFromLists[c.ChooseFromListUID], keys: Keys);
        }

        /// <summary>The user clicks a cell of a grid or matrix (row 0-based in a grid, 1-based in a
        /// matrix), with the given modifier keys (4096 = Ctrl); a grid selects the row.</summary>
        public static void ClickCell(Form Form, string ItemUID, string ColUID, int Row, BoModifiersEnum Modifiers = BoModifiersEnum.mt_None)
        {
            Form.Items[ItemUID].ClickCell(ColUID, Row, (int)Modifiers, BoEventTypes.et_CLICK);
        }

        /// <summary>The user double-clicks a cell of a grid or matrix.</summary>
        public static void DoubleClickCell(Form Form, string ItemUID, string ColUID, int Row)
        {
            Form.App.RaiseItemPair(Form, BoEventTypes.et_DOUBLE_CLICK, ItemUID, ColUID, Row);
        }

        /// <summary>The user presses the link arrow of a matrix or grid cell. Unless the add-on
        /// cancels it, the arrow of a grid column with a LinkedObjectType opens the client's form
        /// of that object on the key the cell holds.</summary>
        public static void PressLink(Form Form, string ItemUID, string ColUID, int Row)
        {
            var g = Form.Items[ItemUID].Specific as Grid;
            string type = g == null ? "" : g.Columns[ColUID].LinkedObjectType;
            Form.App.RaiseItemPair(Form, BoEventTypes.et_MATRIX_LINK_PRESSED, ItemUID, ColUID, Row, between: type == "" ? (Action)null :
                () => HostForms.Open(Form.App, type, Db.Text(g.DataTable.GetValue(ColUID, g.GetDataTableRowIndex(Row)))));
        }

        /// <summary>The user resizes the form.</summary>
        public static void Resize(Form Form, int Width, int Height)
        {
            Form.App.RaiseItemPair(Form, BoEventTypes.et_FORM_RESIZE, "", between: () => { Form.Width = Width; Form.Height = Height; });
        }
    }
}
