// Stand-in for the ERP client's UI API (SAPbouiCOM): forms built from the client's XML (.srf) or
// by code, their items, data sources and choose-from-lists. Items keep their values, captions,
// panes and states; grids run their SQL through the company database's engine.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml;

namespace SAPbouiCOM
{
    /// <summary>
    /// Models the client's forms in memory. Forms finds a form by unique ID, by index, or by type
    /// and count. A Form is filled from XML with data sources, choose-from-lists, items and
    /// disabled menus, and it tracks its mode and pane: a user change moves OK mode to UPDATE mode,
    /// and ADD or FIND mode clears it through ClearForNew. Each Item keeps a type-specific object
    /// that reads and writes its value through Raw. Raw goes to a user data source, a data table, a
    /// DB data source or the item's own string, depending on the item's DataBind. Clicks, presses,
    /// closing and combo selection go through the application's RaiseItem, with the item's own
    /// effect passed to it as an action; Close checks Exists afterwards to see whether the close
    /// went through.
    /// </summary>
    public enum BoFormMode { fm_FIND_MODE = 0, fm_OK_MODE = 1, fm_UPDATE_MODE = 2, fm_ADD_MODE = 3, fm_VIEW_MODE = 4, fm_PRINT_MODE = 5, fm_EDIT_MODE = 6 }
    public enum BoFormItemTypes
    {
        it_BUTTON = 4, it_STATIC = 8, it_EDIT = 16, it_FOLDER = 99, it_RECTANGLE = 100, it_COMBO_BOX = 113, it_LINKED_BUTTON = 116,
        it_PICTURE = 117, it_EXTEDIT = 118, it_CHECK_BOX = 121, it_OPTION_BUTTON = 122, it_MATRIX = 127, it_GRID = 128, it_PANE_COMBO_BOX = 104
    }
    public enum BoDataType { dt_SHORT_NUMBER = 0, dt_LONG_NUMBER = 1, dt_DATE = 2, dt_SUM = 3, dt_QUANTITY = 4, dt_PERCENT = 5, dt_MEASURE = 6, dt_LONG_TEXT = 7, dt_PRICE = 8, dt_SHORT_TEXT = 9, dt_RATE = 10 }
    public enum BoCellClickType { ct_Regular = 0, ct_Double = 1, ct_Linked = 2, ct_Collapsed = 3 }
    public enum BoSearchKey { psk_Index = 0, psk_ByValue = 1, psk_ByDescription = 2 }
    public enum BoExpandType { et_DescriptionOnly = 0, et_ValueOnly = 1, et_ValueDescription = 2 }
    public enum BoMatrixSelect { ms_None = 0, ms_Single = 1, ms_Auto = 2 }
    public enum BoOrderType { ot_RowOrder = 0, ot_SelectionOrder = 1 }
    public enum BoConditionOperation { co_EQUAL = 1, co_GRATER_THAN = 2, co_LESS_THAN = 3, co_GRATER_EQUAL = 4, co_LESS_EQUAL = 5, co_NOT_EQUAL = 6, co_CONTAIN = 7, co_NOT_CONTAIN = 8, co_START = 9, co_END = 10, co_BETWEEN = 11, co_NOT_BETWEEN = 12, co_IS_NULL = 13, co_NOT_NULL = 14 }
    public enum BoConditionRelationship { cr_NONE = 0, cr_AND = 1, cr_OR = 2 }
    public enum BoFieldsType { ft_AlphaNumeric = 1, ft_Integer = 2, ft_Text = 3, ft_Date = 4, ft_Float = 5, ft_ShortNumber = 6, ft_Quantity = 7, ft_Price = 8, ft_Rate = 9, ft_Measure = 10, ft_Sum = 11, ft_Percent = 12 }

    public class Forms
    {
        readonly Application app;
        internal Forms(Application app) { this.app = app; }
        public int Count => app.forms.Count;
        public Form ActiveForm => app.ActiveForm() ?? throw new COMException("Aucun formulaire actif");
        public Form this[object Index]
        {
            get
            {
                if (Index is string s) return app.forms.FirstOrDefault(f => f.UniqueID == s) ?? throw new COMException("Formulaire introuvable : " + s);
                int i = Convert.ToInt32(Index);
                if (i < 0 || i >= app.forms.Count) throw new COMException("Index de formulaire invalide : " + i);
                return app.forms[i];
            }
        }
        public Form GetFormByTypeAndCount(int Type, int Count)
            => app.forms.FirstOrDefault(f => f.TypeEx == Type.ToString(CultureInfo.InvariantCulture) && f.TypeCount == Count) ?? throw new COMException("Formulaire introuvable : type " + Type + " n° " + Count);
        public Form GetForm(string Type, int Count)
            => app.forms.FirstOrDefault(f => f.TypeEx == Type && f.TypeCount == Count) ?? throw new COMException("Formulaire introuvable : type " + Type + " n° " + Count);
    }

    public partial class Form
    {
        internal readonly Application app;
        internal readonly List<Item> items = new List<Item>();
        internal readonly HashSet<string> disabledMenus = new HashSet<string>();
        internal readonly DataSources dataSources;
        internal readonly List<ChooseFromList> cfls = new List<ChooseFromList>();
        internal bool Exists = true;
        int pane;
        BoFormMode mode = BoFormMode.fm_OK_MODE;
        internal string objectType = "";
        internal string browseBy = "";

        public string UniqueID { get; }
        public string TypeEx { get; internal set; }
        public int Type => int.TryParse(TypeEx, out int t) ? t : 0;
        public int TypeCount { get; internal set; }
        public string Title { get; set; } = "";
        public bool Visible { get; set; } = true;
        public int Left { get; set; }
        public int Top { get; set; }
        public int Width { get; set; } = 400;
        public int Height { get; set; } = 300;
        /// <summary>
        /// In this stub the client size is simply the outer size, whereas the real client area
        /// leaves out the form's frame and title bar.
        /// </summary>
        public int ClientWidth => Width;
        public int ClientHeight => Height;
        public string ActiveItem { get; set; } = "";
        public bool Frozen { get; private set; }

        internal Form(Application app, string uid, string type)
        {
            this.app = app; UniqueID = uid; TypeEx = type;
            dataSources = new DataSources(this);
            TypeCount = app.forms.Count(f => f.TypeEx == type) + 1;
        }

        internal Form(Application app, string uid, XmlElement fe) : this(app, uid, Attr(fe, "FormType", Attr(fe, "type", "0")))
        {
            Title = fe.GetAttribute("title");
            int.TryParse(fe.GetAttribute("pane"), out pane);
            if (int.TryParse(fe.GetAttribute("width"), out int w)) Width = w;
            if (int.TryParse(fe.GetAttribute("height"), out int h)) Height = h;
            if (int.TryParse(fe.GetAttribute("left"), out int l)) Left = l;
            if (int.TryParse(fe.GetAttribute("top"), out int t)) Top = t;
            objectType = fe.GetAttribute("ObjectType");
            if (fe.GetAttribute("mode") != "") mode = (BoFormMode)int.Parse(fe.GetAttribute("mode"));
            Update(fe);
        }

        static string Attr(XmlElement e, string name, string dflt) => e.HasAttribute(name) && e.GetAttribute(name) != "" ? e.GetAttribute(name) : dflt;

        /// <summary>Adds or updates what an XML form element describes.</summary>
        internal void Update(XmlElement fe)
        {
            foreach (XmlElement ds in fe.SelectNodes("datasources/dbdatasources/action/datasource")) dataSources.DBDataSources.Add(ds.GetAttribute("tablename"));
            foreach (XmlElement ds in fe.SelectNodes("datasources/userdatasources/action/datasource"))
            {
                int.TryParse(ds.GetAttribute("size"), out int size);
                dataSources.UserDataSources.Add(ds.GetAttribute("uid"), (BoDataType)int.Parse(Attr(ds, "type", "9")), size);
            }
            foreach (XmlElement dt in fe.SelectNodes("datasources/DataTables/DataTable"))
            {
                var t = dataSources.DataTables.Add(dt.GetAttribute("Uid"));
                var q = dt.SelectSingleNode("Query");
                foreach (XmlElement c in dt.SelectNodes("Columns/Column"))
                    t.Columns.Add(c.GetAttribute("Uid"), (BoFieldsType)int.Parse(Attr(c, "Type", "1")), int.Parse(Attr(c, "MaxLength", "100")));
                if (q != null && q.InnerText.Trim() != "") t.ExecuteQuery(q.InnerText);
            }
            foreach (XmlElement c in fe.SelectNodes("ChooseFromListCollection/action/ChooseFromList"))
                cfls.Add(new ChooseFromList(this, c.GetAttribute("UniqueID"), c.GetAttribute("ObjectType"), c.GetAttribute("MultiSelection") == "1"));
            var browse = fe.SelectSingleNode("DataBrowser") as XmlElement;
            if (browse != null) browseBy = browse.GetAttribute("BrowseBy");
            foreach (XmlElement action in fe.SelectNodes("items/action"))
            {
                foreach (XmlElement ie in action.SelectNodes("item"))
                {
                    string uid = ie.GetAttribute("uid");
                    var existing = items.FirstOrDefault(i => i.UniqueID == uid);
                    if (action.GetAttribute("type") == "update")
                    {
                        if (existing == null) throw new COMException("Élément introuvable : " + uid);
                        existing.Load(ie);
                    }
                    else
                    {
                        if (existing != null) throw new COMException("L'élément existe déjà : " + uid);
                        var type = (BoFormItemTypes)int.Parse(ie.GetAttribute("type"));
                        var item = new Item(this, uid, type);
                        items.Add(item);
                        item.Load(ie);
                    }
                }
            }
            foreach (XmlElement me in fe.SelectNodes("Menus/action[@type='disable']/Menu")) disabledMenus.Add(me.GetAttribute("uid"));
            foreach (XmlElement me in fe.SelectNodes("Menus/action[@type='enable']/Menu")) disabledMenus.Remove(me.GetAttribute("uid"));
        }

        public Items Items => new Items(this);
        public DataSources DataSources => dataSources;
        public ChooseFromLists ChooseFromLists => new ChooseFromLists(this);

        public int PaneLevel { get => pane; set => pane = value; }

        public BoFormMode Mode
        {
            get => mode;
            set
            {
                if (value == mode) return;
                mode = value;
                if (value == BoFormMode.fm_ADD_MODE || value == BoFormMode.fm_FIND_MODE) ClearForNew(value);
            }
        }

        /// <summary>Data changes by the user put a form shown in OK mode into UPDATE mode.</summary>
        internal void Touched(Item item)
        {
            if (mode == BoFormMode.fm_OK_MODE && (item == null || item.AffectsFormMode)) mode = BoFormMode.fm_UPDATE_MODE;
        }

        /// <summary>
        /// Only the flag is recorded here; in the real UI API, Freeze(true) also stops the form
        /// from redrawing until Freeze(false) is called.
        /// </summary>
        public void Freeze(bool newVal) { Frozen = newVal; }
        /// <summary>
        /// Does nothing in this stub, whereas the real Refresh redraws the form on screen.
        /// </summary>
        public void Refresh() { }
        /// <summary>
        /// Empty in this stub, whereas the real Update refreshes the form's display with the
        /// changes made to it.
        /// </summary>
        public void Update() { }
        public void Select() { app.forms.Remove(this); app.forms.Add(this); }
        public void Resize(int DeltaWidth, int DeltaHeight)
        {
            Width += DeltaWidth; Height += DeltaHeight;
            app.RaiseItem(this, BoEventTypes.et_FORM_RESIZE, beforeToo: false);
        }

        public void EnableMenu(string MenuUID, bool EnableFlag)
        {
            if (EnableFlag) disabledMenus.Remove(MenuUID); else disabledMenus.Add(MenuUID);
        }

        /// <summary>Closes as the user does: the before event may cancel it.</summary>
        public void Close()
        {
            if (!Exists) throw new COMException("Le formulaire est déjà fermé : " + UniqueID);
            app.RaiseItem(this, BoEventTypes.et_FORM_CLOSE, action: () =>
            {
                Exists = false;
                app.forms.Remove(this);
            });
            if (!Exists) app.RaiseItem(this, BoEventTypes.et_FORM_UNLOAD, beforeToo: false);
            // The side form of the record's user fields goes with it.
            if (!Exists) app.forms.FirstOrDefault(f => f.TypeEx == "-" + TypeEx && f.TypeCount == TypeCount)?.Close();
        }

        internal Item Find(string uid) => items.FirstOrDefault(i => i.UniqueID == uid);
    }

    public class Items
    {
        readonly Form form;
        internal Items(Form form) { this.form = form; }
        public int Count => form.items.Count;
        public Item Item(object Index)
        {
            if (Index is string s) return form.Find(s) ?? throw new COMException("Élément introuvable : " + s + " (formulaire " + form.UniqueID + ")");
            int i = Convert.ToInt32(Index);
            if (i < 0 || i >= form.items.Count) throw new COMException("Index d'élément invalide : " + i);
            return form.items[i];
        }
        public Item Add(string UniqueID, BoFormItemTypes Type)
        {
            if (form.Find(UniqueID) != null) throw new COMException("L'élément existe déjà : " + UniqueID);
            var item = new Item(form, UniqueID, Type);
            form.items.Add(item);
            return item;
        }
    }

    /// <summary>Where an item's value is kept: a user data source, a column of a DB data source,
    /// or the item itself.</summary>
    public class DataBind
    {
        internal readonly Item item;
        internal DataBind(Item item) { this.item = item; }
        public bool DataBound { get; internal set; }
        public string TableName { get; internal set; } = "";
        public string Alias { get; internal set; } = "";
        public void SetBound(bool Bound, string TableName = "", string Alias = "")
        {
            DataBound = Bound; this.TableName = TableName ?? ""; this.Alias = Alias ?? "";
            if (Bound && this.TableName != "" && item.form.dataSources.Table(this.TableName) == null && !item.form.dataSources.dbs.Any(d => d.TableName == this.TableName)) item.form.dataSources.DBDataSources.Add(this.TableName);
        }
    }

    public partial class Item
    {
        internal readonly Form form;
        internal readonly object specific;
        internal string value = "";
        bool enabled = true;
        public string UniqueID { get; }
        public BoFormItemTypes Type { get; }
        public bool Visible { get; set; } = true;
        public int FromPane { get; set; }
        public int ToPane { get; set; }
        public int Left { get; set; }
        public int Top { get; set; }
        public int Width { get; set; } = 80;
        public int Height { get; set; } = 14;
        public string Description { get; set; } = "";
        public string LinkTo { get; set; } = "";
        public bool AffectsFormMode { get; set; } = true;
        public bool DisplayDesc { get; set; }
        public bool RightJustified { get; set; }
        public int ForeColor { get; set; } = -1;
        public int BackColor { get; set; } = -1;
        internal readonly DataBind bind;
        internal string cflUID = "", cflAlias = "";

        internal Item(Form form, string uid, BoFormItemTypes type)
        {
            this.form = form; UniqueID = uid; Type = type;
            bind = new DataBind(this);
            switch (type)
            {
                case BoFormItemTypes.it_EDIT: case BoFormItemTypes.it_EXTEDIT: specific = new EditText(this); break;
                case BoFormItemTypes.it_STATIC: specific = new StaticText(this); break;
                case BoFormItemTypes.it_BUTTON: specific = new Button(this); break;
                case BoFormItemTypes.it_COMBO_BOX: case BoFormItemTypes.it_PANE_COMBO_BOX: specific = new ComboBox(this); break;
                case BoFormItemTypes.it_CHECK_BOX: specific = new CheckBox(this); break;
                case BoFormItemTypes.it_OPTION_BUTTON: specific = new OptionBtn(this); break;
                case BoFormItemTypes.it_FOLDER: specific = new Folder(this); break;
                case BoFormItemTypes.it_GRID: specific = new Grid(this); break;
                case BoFormItemTypes.it_MATRIX: specific = new Matrix(this); break;
                case BoFormItemTypes.it_LINKED_BUTTON: specific = new LinkedButton(this); break;
                case BoFormItemTypes.it_PICTURE: specific = new PictureBox(this); break;
                default: specific = new StaticText(this); break;
            }
        }

        public object Specific => specific;

        public bool Enabled { get => enabled; set => enabled = value; }

        /// <summary>Shown on the form's current pane.</summary>
        internal bool OnPane => Visible && (FromPane == 0 && ToPane == 0 || form.PaneLevel >= FromPane && form.PaneLevel <= (ToPane == 0 ? FromPane : ToPane));

        internal void Load(XmlElement ie)
        {
            string A(string n) => ie.GetAttribute(n);
            if (A("left") != "") Left = int.Parse(A("left"));
            if (A("top") != "") Top = int.Parse(A("top"));
            if (A("width") != "") Width = int.Parse(A("width"));
            if (A("height") != "") Height = int.Parse(A("height"));
            if (A("visible") != "") Visible = A("visible") != "0";
            if (A("enabled") != "") enabled = A("enabled") != "0";
            if (A("from_pane") != "") FromPane = int.Parse(A("from_pane"));
            if (A("to_pane") != "") ToPane = int.Parse(A("to_pane"));
            if (A("description") != "") Description = A("description");
            if (A("linkto") != "") LinkTo = A("linkto");
            if (A("AffectsFormMode") != "") AffectsFormMode = A("AffectsFormMode") != "0";
            if (A("disp_desc") != "") DisplayDesc = A("disp_desc") == "1";
            var sp = ie.SelectSingleNode("specific") as XmlElement;
            if (sp == null) return;
            var db = sp.SelectSingleNode("databind") as XmlElement;
            if (db != null && db.GetAttribute("databound") == "1") bind.SetBound(true, db.GetAttribute("table"), db.GetAttribute("alias"));
            if (sp.HasAttribute("ChooseFromListUID")) cflUID = sp.GetAttribute("ChooseFromListUID");
            if (sp.HasAttribute("ChooseFromListAlias")) cflAlias = sp.GetAttribute("ChooseFromListAlias");
            (specific as ISpecific)?.Load(sp);
        }

        /// <summary>The value as the item shows it: from its data source when bound.</summary>
        internal string Raw
        {
            get
            {
                if (!bind.DataBound) return value;
                if (bind.TableName == "") return form.dataSources.UserDataSources[bind.Alias].ValueEx;
                var t = form.dataSources.Table(bind.TableName);
                if (t != null) return t.DataValue(bind.Alias);
                return form.dataSources.DBDataSources[bind.TableName].GetValue(bind.Alias, form.dataSources.DBDataSources[bind.TableName].Offset);
            }
            set
            {
                if (!bind.DataBound) { this.value = value ?? ""; return; }
                if (bind.TableName == "") form.dataSources.UserDataSources[bind.Alias].ValueEx = value;
                else if (form.dataSources.Table(bind.TableName) != null) form.dataSources.Table(bind.TableName).SetValue(bind.Alias, 0, value);
                else { var d = form.dataSources.DBDataSources[bind.TableName]; d.SetValue(bind.Alias, d.Offset, value); }
            }
        }

        internal BoDataType DataType
        {
            get
            {
                if (!bind.DataBound) return BoDataType.dt_SHORT_TEXT;
                if (bind.TableName == "") return form.dataSources.UserDataSources[bind.Alias].DataType;
                if (form.dataSources.Table(bind.TableName) != null) return form.dataSources.Table(bind.TableName).DataType(bind.Alias);
                return form.dataSources.DBDataSources[bind.TableName].TypeOf(bind.Alias);
            }
        }

        /// <summary>Clicks as the user does: the item's events, and its own action between them.</summary>
        public void Click(BoCellClickType ClickType = BoCellClickType.ct_Regular)
        {
            if (!enabled) throw new COMException("L'élément n'est pas actif : " + UniqueID);
            if (specific is EditText) form.ActiveItem = UniqueID;
            if (ClickType == BoCellClickType.ct_Double) { form.app.RaiseItem(form, BoEventTypes.et_DOUBLE_CLICK, UniqueID); return; }
            if (!form.app.RaiseItem(form, BoEventTypes.et_CLICK, UniqueID)) return;
            Press();
        }

        internal void Press()
        {
            switch (specific)
            {
                case Button b: form.app.RaiseItem(form, BoEventTypes.et_ITEM_PRESSED, UniqueID, action: () => b.Pressed()); break;
                case Folder f: form.app.RaiseItem(form, BoEventTypes.et_ITEM_PRESSED, UniqueID, action: () => f.Select()); break;
                case CheckBox c: form.app.RaiseItem(form, BoEventTypes.et_ITEM_PRESSED, UniqueID, action: () => { c.Checked = !c.Checked; form.Touched(this); }); break;
                case OptionBtn o: form.app.RaiseItem(form, BoEventTypes.et_ITEM_PRESSED, UniqueID, action: () => { o.Selected = true; form.Touched(this); }); break;
                case LinkedButton l: form.app.RaiseItem(form, BoEventTypes.et_ITEM_PRESSED, UniqueID, action: () => l.Follow()); break;
                default: form.app.RaiseItem(form, BoEventTypes.et_ITEM_PRESSED, UniqueID); break;
            }
        }
    }

    internal interface ISpecific { void Load(XmlElement specific); }

    // ------------------------------------------------------------------ simple items

    public class EditText : ISpecific
    {
        internal readonly Item item;
        readonly Func<string> get;
        readonly Action<string> set;
        readonly Func<BoDataType> type;
        internal EditText(Item item) : this(item, () => item.Raw, v => item.Raw = v, () => item.DataType) { }
        internal EditText(Item item, Func<string> get, Action<string> set, Func<BoDataType> type) { this.item = item; this.get = get; this.set = set; this.type = type; }
        public DataBind DataBind => item.bind;
        public string ChooseFromListUID { get => item.cflUID; set => item.cflUID = value; }
        public string ChooseFromListAlias { get => item.cflAlias; set => item.cflAlias = value; }
        public bool IsPassword { get; set; }

        /// <summary>The value in data format (dates yyyyMMdd, numbers with a point).</summary>
        public string Value
        {
            get => get();
            set => set(type() == BoDataType.dt_DATE ? UserDataSource.DateToData(UserDataSource.ParseInput(value)) : value);
        }

        /// <summary>The value as shown (dates dd/MM/yyyy).</summary>
        public string String
        {
            get { var v = get(); return type() == BoDataType.dt_DATE ? UserDataSource.DateToDisplay(UserDataSource.ParseData(v)) : v; }
            set => Value = value;
        }

        /// <summary>The picker button: opens the field's choose-from-list; the user's pick is the
        /// next console line (the key of the record), which the field then holds. The list offers
        /// only existing records: a key it refuses leaves the field as it was.</summary>
        public void ClickPicker()
        {
            var cfl = item.form.cfls.FirstOrDefault(c => c.UniqueID == item.cflUID);
            if (cfl == null) throw new COMException("Pas de liste de choix sur " + item.UniqueID);
            item.form.app.Out("PICKER: " + item.UniqueID + " (" + cfl.ObjectType + ") [clé choisie ?]");
            string key = item.form.app.Input.Next();
            if (string.IsNullOrEmpty(key)) return;
            string was = item.Raw;
            item.Raw = key.Trim();
            if (!cfl.Choose(item, null, -1, item.Raw, item.cflAlias)) item.Raw = was;
        }

        public void Load(XmlElement sp) { }
    }

    public class StaticText : ISpecific
    {
        readonly Item item;
        internal StaticText(Item item) { this.item = item; }
        public string Caption { get => item.value; set => item.value = value ?? ""; }
        public void Load(XmlElement sp) { if (sp.HasAttribute("caption")) Caption = sp.GetAttribute("caption"); }
    }

    public class Button : ISpecific
    {
        readonly Item item;
        internal Button(Item item) { this.item = item; }
        public string Caption { get => item.value; set => item.value = value ?? ""; }
        public void Load(XmlElement sp) { if (sp.HasAttribute("caption")) Caption = sp.GetAttribute("caption"); }

        // Item "1" of a form is its OK/Add/Update/Find button; "2" is Cancel.
        internal void Pressed()
        {
            var f = item.form;
            if (item.UniqueID == "2") { if (f.Exists) f.Close(); return; }
            if (item.UniqueID == "1") f.DefaultButton();
        }
    }

    public class PictureBox : ISpecific
    {
        readonly Item item;
        internal PictureBox(Item item) { this.item = item; }
        public string Picture { get => item.value; set => item.value = value ?? ""; }
        public void Load(XmlElement sp) { if (sp.HasAttribute("picture")) Picture = sp.GetAttribute("picture"); }
    }

    public class LinkedButton : ISpecific
    {
        readonly Item item;
        internal LinkedButton(Item item) { this.item = item; }
        public string LinkedObjectType { get; set; } = "";
        public void Load(XmlElement sp) { if (sp.HasAttribute("linkedObject")) LinkedObjectType = sp.GetAttribute("linkedObject"); }
        // Opens the record named by the item it is linked to, as the client's link arrows do.
        internal void Follow()
        {
            var target = item.form.Find(item.LinkTo);
            if (target == null || LinkedObjectType == "") return;
            string key = target.Raw;
            if (key != "") SystemForms.OpenObject(item.form.app, LinkedObjectType, key);
        }
    }

    public class CheckBox : ISpecific
    {
        readonly Item item;
        readonly Func<string> get;
        readonly Action<string> set;
        internal CheckBox(Item item) : this(item, () => item.Raw, v => item.Raw = v, "Y", "N") { }
        internal CheckBox(Item item, Func<string> get, Action<string> set, string on, string off) { this.item = item; this.get = get; this.set = set; ValOn = on; ValOff = off; }
        public string ValOn { get; set; }
        public string ValOff { get; set; }
        public string Caption { get; set; } = "";
        public DataBind DataBind => item.bind;
        public bool Checked { get => get() == ValOn; set => set(value ? ValOn : ValOff); }
        public void Load(XmlElement sp)
        {
            if (sp.HasAttribute("val_on")) ValOn = sp.GetAttribute("val_on");
            if (sp.HasAttribute("val_off")) ValOff = sp.GetAttribute("val_off");
            if (sp.HasAttribute("caption")) Caption = sp.GetAttribute("caption");
        }
    }

    public class OptionBtn : ISpecific
    {
        readonly Item item;
        internal OptionBtn(Item item) { this.item = item; }
        public string ValOn { get; set; } = "1";
        public string ValOff { get; set; } = "0";
        public string Caption { get; set; } = "";
        public DataBind DataBind => item.bind;
        public bool Selected { get => item.Raw == ValOn; set { if (value) item.Raw = ValOn; } }
        public void Load(XmlElement sp)
        {
            if (sp.HasAttribute("val_on")) ValOn = sp.GetAttribute("val_on");
            if (sp.HasAttribute("val_off")) ValOff = sp.GetAttribute("val_off");
            if (sp.HasAttribute("caption")) Caption = sp.GetAttribute("caption");
        }
    }

    public class Folder : ISpecific
    {
        readonly Item item;
        internal Folder(Item item) { this.item = item; }
        public string Caption { get; set; } = "";
        public int Pane { get; set; }
        public string ValOn { get; set; } = "";
        public DataBind DataBind => item.bind;
        public bool Selected => item.bind.DataBound ? item.Raw == ValOn : item.form.PaneLevel == Pane && Pane != 0;
        /// <summary>
        /// Empty in this stub, whereas the real GroupWith links folders so that selecting one
        /// deselects the others in its group.
        /// </summary>
        public void GroupWith(string ItemUID) { }
        /// <summary>Selects the tab and shows its pane.</summary>
        public void Select()
        {
            if (item.bind.DataBound && ValOn != "") item.Raw = ValOn;
            if (Pane != 0) item.form.PaneLevel = Pane;
        }
        public void Load(XmlElement sp)
        {
            if (sp.HasAttribute("caption")) Caption = sp.GetAttribute("caption");
            if (sp.HasAttribute("pane")) Pane = int.Parse(sp.GetAttribute("pane"));
            if (sp.HasAttribute("val_on")) ValOn = sp.GetAttribute("val_on");
        }
    }

    // ------------------------------------------------------------------ combo boxes

    public class ValidValue
    {
        public string Value { get; internal set; }
        public string Description { get; internal set; }
    }

    public class ValidValues
    {
        internal readonly List<ValidValue> list = new List<ValidValue>();
        public int Count => list.Count;
        public ValidValue Add(string Value, string Description)
        {
            if (list.Any(v => v.Value == Value)) throw new COMException("Valeur déjà existante : " + Value);
            var v = new ValidValue { Value = Value ?? "", Description = Description ?? "" };
            list.Add(v);
            return v;
        }
        public ValidValue this[object Index] => Find(Index, BoSearchKey.psk_Index);
        public void Remove(object Index, BoSearchKey SearchKey = BoSearchKey.psk_Index) => list.Remove(Find(Index, SearchKey));

        internal ValidValue Find(object index, BoSearchKey key)
        {
            ValidValue v;
            if (key == BoSearchKey.psk_Index)
            {
                int i = Convert.ToInt32(index, CultureInfo.InvariantCulture);
                v = i >= 0 && i < list.Count ? list[i] : null;
            }
            else if (key == BoSearchKey.psk_ByValue) v = list.FirstOrDefault(x => x.Value == Convert.ToString(index, CultureInfo.InvariantCulture));
            else v = list.FirstOrDefault(x => x.Description == Convert.ToString(index, CultureInfo.InvariantCulture));
            return v ?? throw new COMException("Valeur introuvable : " + index);
        }
    }

    public class ComboBox : ISpecific
    {
        internal readonly Item item;
        readonly Func<string> get;
        readonly Action<string> set;
        readonly ValidValues values;
        readonly bool ownItem;
        string valuesQuery = "", valuesItem = "";
        readonly Dictionary<string, string> copyTo = new Dictionary<string, string>();
        internal ComboBox(Item item) : this(item, () => item.Raw, v => item.Raw = v, new ValidValues()) { ownItem = true; }
        internal ComboBox(Item item, Func<string> get, Action<string> set, ValidValues values) { this.item = item; this.get = get; this.set = set; this.values = values; }
        public ValidValues ValidValues { get { if (valuesQuery != "") Fill(); return values; } }

        /// <summary>A list the client fills from the company (an ERP form's series, contacts ...):
        /// the query's rows as value and description, @p0 the form's object type, @p1 the value of
        /// the item the list depends on.</summary>
        void Fill()
        {
            var r = item.form.app.DI.Engine.Select(valuesQuery, item.form.objectType, valuesItem == "" ? "" : item.form.Find(valuesItem)?.Raw ?? "");
            values.list.Clear();
            foreach (var row in r.Rows) values.list.Add(new ValidValue { Value = Convert.ToString(row[0], CultureInfo.InvariantCulture), Description = Convert.ToString(row[1], CultureInfo.InvariantCulture) });
        }
        public DataBind DataBind => item.bind;
        public BoExpandType ExpandType { get; set; } = BoExpandType.et_DescriptionOnly;
        public string Value => get();
        public ValidValue Selected => ValidValues.list.FirstOrDefault(v => v.Value == get());
        /// <summary>Simulates the user's choice: the combo of an item raises et_COMBO_SELECT.</summary>
        public void Select(object Index, BoSearchKey SearchKey = BoSearchKey.psk_ByValue)
        {
            var v = ValidValues.Find(Index, SearchKey).Value;
            if (ownItem) item.form.app.RaiseItem(item.form, BoEventTypes.et_COMBO_SELECT, item.UniqueID, action: () => SetValue(v));
            else set(v);
        }
        public void SelectExclusive(object Index, BoSearchKey SearchKey = BoSearchKey.psk_ByValue) => Select(Index, SearchKey);
        /// <summary>A value with a form ("Copier vers") opens that form on a copy of the document shown.</summary>
        internal void SetValue(string v)
        {
            set(v);
            if (copyTo.TryGetValue(v, out var type)) SystemForms.CopyTo(item.form, type);
        }
        public void Load(XmlElement sp)
        {
            foreach (XmlElement v in sp.SelectNodes("ValidValues/action/ValidValue"))
            {
                ValidValues.Add(v.GetAttribute("value"), v.GetAttribute("description"));
                if (v.HasAttribute("form")) copyTo[v.GetAttribute("value")] = v.GetAttribute("form");
            }
            if (sp.HasAttribute("ValuesQuery")) { valuesQuery = sp.GetAttribute("ValuesQuery"); valuesItem = sp.GetAttribute("ValuesItem"); }
        }
    }
}
