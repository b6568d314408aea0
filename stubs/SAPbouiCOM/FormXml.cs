// Stand-in of the SAP Business One UI API (SAPbouiCOM): Application.LoadBatchActions. Reads the
// client's batch XML as the add-on writes it (its .srf form files and the XML it builds): menus
// to add or remove under their fathers, forms to add (attributes uid, FormType, title, pane,
// mode; data sources; items with their pane range, link, binding, valid values, matrix columns
// and grid data table; choose-from-lists with conditions) or to update (items to add or move).
using System;
using System.Xml;

namespace SAPbouiCOM
{
    internal static class FormXml
    {
        internal static void Load(Application app, string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml.TrimStart('\uFEFF'));
            XmlElement root = doc.DocumentElement;
            foreach (XmlElement action in root.SelectNodes("Menus/action"))
            {
                string type = action.GetAttribute("type");
                foreach (XmlElement m in action.SelectNodes("Menu"))
                {
                    // Only UniqueID and FatherUID are read here, so an added entry gets no
                    // caption, type, position, image, enabled or checked state; the client applies
                    // the String, Type, Position, Image, Enabled and Checked attributes of each
                    // Menu.
                    string uid = m.GetAttribute("UniqueID");
                    if (type == "add")
                        app.Menus.Add(uid, m.GetAttribute("FatherUID"));
                    else if (type == "remove") app.Menus.RemoveEx(uid);
                }
            }
            foreach (XmlElement action in root.SelectNodes("forms/action"))
            {
                string type = action.GetAttribute("type");
                foreach (XmlElement fx in action.SelectNodes("form"))
                {
                    if (type == "add")
                    {
                        Form f = app.AllForms.Create(fx.GetAttribute("uid"), fx.GetAttribute("FormType"), fx.GetAttribute("title"));
                        try { Fill(f, fx); }
                        catch { app.AllForms.List.Remove(f); throw; }
                        app.AllForms.Loaded(f);
                    }
                    else if (type == "update") Fill(app.Forms[fx.GetAttribute("uid")], fx);
                    else throw new NotSupportedException("Form action " + type);
                }
            }
        }

        private static void Fill(Form f, XmlElement fx)
        {
            if (fx.HasAttribute("title")) f.Title = fx.GetAttribute("title");
            if (fx.HasAttribute("left")) f.Left = Int(fx, "left", 0);
            if (fx.HasAttribute("top")) f.Top = Int(fx, "top", 0);
            if (fx.HasAttribute("width")) f.Width = Int(fx, "width", 0);
            if (fx.HasAttribute("height")) f.Height = Int(fx, "height", 0);
            if (fx.HasAttribute("pane")) f.PaneLevel = Int(fx, "pane", 0);
            if (fx.HasAttribute("mode")) f.Mode = (BoFormMode)Int(fx, "mode", (int)BoFormMode.fm_OK_MODE);

            foreach (XmlElement d in fx.SelectNodes("datasources/dbdatasources/action[@type='add']/datasource"))
                f.DataSources.DBDataSources.Add(d.GetAttribute("tablename"));
            foreach (XmlElement d in fx.SelectNodes("datasources/userdatasources/action[@type='add']/datasource"))
                f.DataSources.UserDataSources.Add(d.GetAttribute("uid"), (BoDataType)Int(d, "type", (int)BoDataType.dt_SHORT_TEXT));
            foreach (XmlElement d in fx.SelectNodes("datasources/DataTables/DataTable"))
            {
                DataTable t = f.DataSources.DataTables.Add(d.GetAttribute("Uid"));
                XmlNode q = d.SelectSingleNode("Query");
                if (q != null && q.InnerText.Trim() != "") t.ExecuteQuery(q.InnerText);
                else foreach (XmlElement c in d.SelectNodes("Columns/Column"))
                        t.T.Columns.Add(c.GetAttribute("Uid"), typeof(string));
            }

            foreach (XmlElement action in fx.SelectNodes("items/action"))
            {
                string type = action.GetAttribute("type");
                foreach (XmlElement ix in action.SelectNodes("item"))
                {
                    string uid = ix.GetAttribute("uid");
                    Item it = f.Items.Find(uid);
                    if (type == "add" && it == null) it = f.Items.Add(uid, (BoFormItemTypes)Int(ix, "type", (int)BoFormItemTypes.it_STATIC));
                    else if (it == null) throw new ArgumentException("Item - Invalid item \"" + uid + "\" to " + type);
                    if (type == "remove") { f.Items.List.Remove(it); continue; }
                    ItemAttributes(it, ix);
                }
            }

            foreach (XmlElement c in fx.SelectNodes("ChooseFromListCollection/action[@type='add']/ChooseFromList"))
            {
                string uid = c.GetAttribute("UniqueID");
                if (uid == "-1") continue; // the client's own placeholder entry
                var cfl = new ChooseFromList(uid, c.GetAttribute("ObjectType"));
                var conds = new Conditions();
                foreach (XmlElement k in c.SelectNodes("conditions/condition"))
                {
                    Condition cd = conds.Add();
                    cd.Alias = k.GetAttribute("alias");
                    cd.Operation = (BoConditionOperation)Int(k, "operation", (int)BoConditionOperation.co_EQUAL);
                    cd.CondVal = k.GetAttribute("cond_value");
                    cd.Relationship = (BoConditionRelationship)Int(k, "relationship", 0);
                    cd.BracketOpenNum = Int(k, "bracket_open_num", 0);
                    cd.BracketCloseNum = Int(k, "bracket_close_num", 0);
                }
                cfl.SetConditions(conds);
                f.ChooseFromLists.List.RemoveAll(o => o.UniqueID == uid);
                f.ChooseFromLists.List.Add(cfl);
            }
        }

        /// <summary>
        /// Only the attributes read below are applied to an item; others in the batch XML, such as
        /// tab_order, forecolor or font_size, are ignored in this stub, while the client applies
        /// them.
        /// </summary>
        private static void ItemAttributes(Item it, XmlElement ix)
        {
            if (ix.HasAttribute("left")) it.Left = Int(ix, "left", 0);
            if (ix.HasAttribute("top")) it.Top = Int(ix, "top", 0);
            if (ix.HasAttribute("width")) it.Width = Int(ix, "width", 0);
            if (ix.HasAttribute("height")) it.Height = Int(ix, "height", 0);
            if (ix.HasAttribute("visible")) it.Visible = ix.GetAttribute("visible") != "0";
            if (ix.HasAttribute("enabled")) it.Enabled = ix.GetAttribute("enabled") != "0";
            if (ix.HasAttribute("from_pane")) it.FromPane = Int(ix, "from_pane", 0);
            if (ix.HasAttribute("to_pane")) it.ToPane = Int(ix, "to_pane", 0);
            if (ix.HasAttribute("linkto")) it.LinkTo = ix.GetAttribute("linkto");
            if (ix.HasAttribute("description")) it.Description = ix.GetAttribute("description");

            var sx = ix.SelectSingleNode("specific") as XmlElement;
            if (sx == null) return;
            object s = it.Specific;
            string caption = sx.HasAttribute("caption") ? sx.GetAttribute("caption") : null;
            if (caption != null)
            {
                if (s is Button) ((Button)s).Caption = caption;
                else if (s is StaticText) ((StaticText)s).Caption = caption;
                else if (s is CheckBox) ((CheckBox)s).Caption = caption;
                else if (s is OptionBtn) ((OptionBtn)s).Caption = caption;
                else if (s is Folder) ((Folder)s).Caption = caption;
            }
            if (s is Holder) Bind(((Holder)s).DataBind, sx);
            if (s is EditText)
            {
                if (sx.HasAttribute("ChooseFromListUID")) ((EditText)s).ChooseFromListUID = sx.GetAttribute("ChooseFromListUID");
                if (sx.HasAttribute("ChooseFromListAlias")) ((EditText)s).ChooseFromListAlias = sx.GetAttribute("ChooseFromListAlias");
            }
            if (s is CheckBox)
            {
                if (sx.HasAttribute("val_on")) ((CheckBox)s).ValOn = sx.GetAttribute("val_on");
                if (sx.HasAttribute("val_off")) ((CheckBox)s).ValOff = sx.GetAttribute("val_off");
            }
            if (s is OptionBtn)
            {
                if (sx.HasAttribute("val_on")) ((OptionBtn)s).ValOn = sx.GetAttribute("val_on");
                if (sx.HasAttribute("val_off")) ((OptionBtn)s).ValOff = sx.GetAttribute("val_off");
            }
            if (s is Folder)
            {
                if (sx.GetAttribute("AutoPaneSelection") == "1") ((Folder)s).Pane = Int(sx, "pane", 0);
                if (ix.HasAttribute("linkto") && it.LinkTo != "" && it.Form.Items.Find(it.LinkTo) != null) ((Folder)s).GroupWith(it.LinkTo);
            }
            if (s is ComboBox) AddValues(((ComboBox)s).ValidValues, sx);
            if (s is Grid)
            {
                var g = (Grid)s;
                if (sx.HasAttribute("SelectionMode")) g.SelectionMode = (BoMatrixSelect)Int(sx, "SelectionMode", 0);
                string dt = sx.GetAttribute("DataTable");
                if (dt != "") g.DataTable = it.Form.DataSources.DataTables[dt];
            }
            if (s is Matrix)
            {
                var m = (Matrix)s;
                if (sx.HasAttribute("SelectionMode")) m.SelectionMode = (BoMatrixSelect)Int(sx, "SelectionMode", 0);
                foreach (XmlElement cx in sx.SelectNodes("columns/action[@type='add']/column"))
                {
                    Column c = m.Columns.Add(cx.GetAttribute("uid"), (BoFormItemTypes)Int(cx, "type", (int)BoFormItemTypes.it_EDIT));
                    c.Visible = cx.GetAttribute("visible") != "0";
                    c.Width = Int(cx, "width", 0);
                    c.ChooseFromListUID = cx.GetAttribute("ChooseFromListUID");
                    Bind(c.DataBind, cx);
                    AddValues(c.ValidValues, cx);
                }
            }
        }

        private static void Bind(DataBind b, XmlElement parent)
        {
            var d = parent.SelectSingleNode("databind") as XmlElement;
            if (d != null) b.SetBound(d.GetAttribute("databound") == "1", d.GetAttribute("table"), d.GetAttribute("alias"));
        }

        private static void AddValues(ValidValues vv, XmlElement parent)
        {
            foreach (XmlElement v in parent.SelectNodes("ValidValues/action[@type='add']/ValidValue"))
                vv.Add(v.GetAttribute("value"), v.GetAttribute("description"));
        }

        private static int Int(XmlElement e, string name, int dflt)
        {
            int v;
            return int.TryParse(e.GetAttribute(name), out v) ? v : dflt;
        }
    }
}
