// Stand-in for the ERP client's UI API (SAPbouiCOM): the application an add-on connects to, its
// menus, status bar, message boxes, events and event filter. Plain: nothing is drawn; a console
// (Console.cs) lets a user drive it, and tests drive it through this same API.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Xml;

namespace SAPbouiCOM
{
    public enum BoAppEventTypes { aet_ShutDown = 1, aet_CompanyChanged = 2, aet_LanguageChanged = 3, aet_ServerTerminition = 4, aet_FontChanged = 5 }
    public enum BoEventTypes
    {
        et_ALL_EVENTS = 0, et_ITEM_PRESSED = 1, et_KEY_DOWN = 2, et_GOT_FOCUS = 3, et_LOST_FOCUS = 4, et_COMBO_SELECT = 5,
        et_CLICK = 6, et_DOUBLE_CLICK = 7, et_MATRIX_LINK_PRESSED = 8, et_MATRIX_COLLAPSE_PRESSED = 9, et_VALIDATE = 10,
        et_MATRIX_LOAD = 11, et_DATASOURCE_LOAD = 12, et_FORM_LOAD = 16, et_FORM_UNLOAD = 17, et_FORM_ACTIVATE = 18,
        et_FORM_DEACTIVATE = 19, et_FORM_CLOSE = 20, et_FORM_RESIZE = 21, et_FORM_KEY_DOWN = 22, et_FORM_MENU_HILIGHT = 23,
        et_PRINT = 24, et_PRINT_DATA = 25, et_EDIT_REPORT = 26, et_CHOOSE_FROM_LIST = 27, et_RIGHT_CLICK = 28,
        et_MENU_CLICK = 32, et_FORM_DATA_ADD = 33, et_FORM_DATA_UPDATE = 34, et_FORM_DATA_DELETE = 35, et_FORM_DATA_LOAD = 36
    }
    public enum BoMessageTime { bmt_Short = 0, bmt_Medium = 1, bmt_Long = 2 }
    public enum BoStatusBarMessageType { smt_None = 0, smt_Warning = 1, smt_Error = 2, smt_Success = 3 }
    public enum BoCreatableObjectType { cot_Conditions = 0, cot_FormCreationParams = 1, cot_ChooseFromListCreationParams = 2 }
    public enum BoFormObjectEnum { fo_None = -1, fo_BusinessPartner = 2, fo_Invoice = 13, fo_DeliveryNotes = 15, fo_Order = 17, fo_Quotation = 23, fo_ServiceContract = 190, fo_ServiceCall = 191 }
    public enum BoModifiersEnum { mt_None = 0, mt_SHIFT = 512, mt_ALT = 2048, mt_CTRL = 4096 }
    public enum BoMenuType { mt_STRING = 1, mt_POPUP = 2, mt_SEPERATOR = 3 }

    public delegate void _IApplicationEvents_ItemEventEventHandler(string FormUID, ref ItemEvent pVal, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_MenuEventEventHandler(ref MenuEvent pVal, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_AppEventEventHandler(BoAppEventTypes EventType);
    public delegate void _IApplicationEvents_FormDataEventEventHandler(ref BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent);

    /// <summary>Connects an add-on to the running client: the connection string is the path of
    /// the company database.</summary>
    public partial class SboGuiApi
    {
        Application app;
        public void Connect(string bstrConnectionString)
        {
            var co = new SAPbobsCOM.Company { CompanyDB = bstrConnectionString };
            if (co.Connect() != 0) throw new COMException("Connexion au client impossible : " + co.GetLastErrorDescription());
            app = new Application(co);
            Application.Current = app;
            if (ConsoleInput)
            {
                app.starter = new System.Diagnostics.StackFrame(1).GetMethod();
                app.StartConsole();
            }
        }
        public Application GetApplication(int ConnectionID = -1)
        {
            if (app == null) throw new COMException("Le client n'est pas connecté");
            return app;
        }
    }

    public class Company
    {
        readonly Application app;
        internal Company(Application app) { this.app = app; }
        public string Name => app.DI.CompanyName;
        public string UserName => app.DI.UserName;
        public object GetDICompany() => app.DI;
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
        public bool ActionSuccess { get; internal set; } = true;
        public string ObjectKey { get; internal set; } = "";
        public string Type { get; internal set; } = "";
    }

    public class MenuItem
    {
        internal readonly Application app;
        public string UID { get; internal set; }
        public string String { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Checked { get; set; }
        public BoMenuType Type { get; internal set; }
        public string Image { get; internal set; } = "";
        internal string Father;
        internal int Position;
        /// <summary>What the client itself does when the menu is chosen (its own menus).</summary>
        internal Action System;
        internal MenuItem(Application app) { this.app = app; }
        public void Activate() => app.ActivateMenuItem(UID);
        public Menus SubMenus => new Menus(app, UID);
    }

    public class Menus
    {
        readonly Application app;
        readonly string father;
        internal Menus(Application app, string father) { this.app = app; this.father = father; }
        IEnumerable<MenuItem> Mine => father == null ? app.menus.Values : app.menus.Values.Where(m => m.Father == father).OrderBy(m => m.Position);
        public int Count => Mine.Count();
        public bool Exists(string UID) => app.menus.ContainsKey(UID);
        public MenuItem this[object Index]
        {
            get
            {
                if (Index is string s) { if (app.menus.TryGetValue(s, out var m)) return m; throw new COMException("Menu introuvable : " + s); }
                return Mine.ElementAt(Convert.ToInt32(Index));
            }
        }
        public void RemoveEx(string UID)
        {
            if (!app.menus.ContainsKey(UID)) throw new COMException("Menu introuvable : " + UID);
            foreach (var child in app.menus.Values.Where(m => m.Father == UID).Select(m => m.UID).ToList()) RemoveEx(child);
            app.menus.Remove(UID);
        }
    }

    public class ProgressBar
    {
        readonly Application app;
        int value;
        internal ProgressBar(Application app, string text, int max) { this.app = app; Text = text; Maximum = max; app.Out("PROGRESS: " + text + " (0/" + max + ")"); }
        public string Text { get; set; }
        public int Maximum { get; set; }
        /// <summary>
        /// Setting Value only stores the number in this stub, so nothing is shown until Stop prints
        /// the final count, unlike the real client, whose progress bar advances on screen as Value
        /// changes.
        /// </summary>
        public int Value { get => value; set { this.value = value; } }
        public void Stop() { app.Out("PROGRESS: " + Text + " (" + value + "/" + Maximum + ")"); app.progress = null; }
    }

    public class StatusBar
    {
        readonly Application app;
        internal StatusBar(Application app) { this.app = app; }
        /// <summary>
        /// Seconds is ignored in this stub and the text goes to Output as one STATUS line, while
        /// the real client shows the message in its status bar for the chosen time.
        /// </summary>
        public void SetText(string Text, BoMessageTime Seconds = BoMessageTime.bmt_Medium, BoStatusBarMessageType Type = BoStatusBarMessageType.smt_None)
            => app.Status(Text, Type);
        /// <summary>
        /// Stoppable is ignored in this stub, so the bar never offers a way to stop it, unlike the
        /// real client, which can show a stop option when Stoppable is true.
        /// </summary>
        public ProgressBar CreateProgressBar(string Text, int Maximum, bool Stoppable)
        {
            if (app.progress != null) throw new COMException("Une barre de progression est déjà affichée");
            return app.progress = new ProgressBar(app, Text, Maximum);
        }
    }

    public class EventFilter
    {
        public BoEventTypes EventType { get; internal set; }
        internal readonly List<string> forms = new List<string>();
        public void AddEx(string FormType) { if (!forms.Contains(FormType)) forms.Add(FormType); }
        public void Add(int FormType) => AddEx(FormType.ToString(CultureInfo.InvariantCulture));
    }

    public interface EventFilters
    {
        EventFilter Add(BoEventTypes EventType);
        int Count { get; }
    }

    public class EventFiltersClass : EventFilters
    {
        internal readonly List<EventFilter> filters = new List<EventFilter>();
        public EventFilter Add(BoEventTypes EventType)
        {
            var f = filters.FirstOrDefault(x => x.EventType == EventType);
            if (f == null) filters.Add(f = new EventFilter { EventType = EventType });
            return f;
        }
        public int Count => filters.Count;
        public EventFilter this[object Index] => filters[Convert.ToInt32(Index)];
    }

    public partial class Application
    {
        internal static Application Current;
        internal readonly SAPbobsCOM.Company DI;
        internal readonly Dictionary<string, MenuItem> menus = new Dictionary<string, MenuItem>();
        internal readonly List<Form> forms = new List<Form>();
        internal ProgressBar progress;
        EventFiltersClass filter;
        int formCounter;

        /// <summary>Where the client prints its status bar and message boxes.</summary>
        public System.IO.TextWriter Output = System.Console.Out;
        /// <summary>The user's answers and commands, one a line (the console and tests fill it).</summary>
        public readonly Input Input = new Input();

        public event _IApplicationEvents_ItemEventEventHandler ItemEvent;
        public event _IApplicationEvents_MenuEventEventHandler MenuEvent;
        public event _IApplicationEvents_AppEventEventHandler AppEvent;
        public event _IApplicationEvents_FormDataEventEventHandler FormDataEvent;

        internal Application(SAPbobsCOM.Company di)
        {
            DI = di;
            SystemMenus();
        }

        public Company Company => new Company(this);
        public Forms Forms => new Forms(this);
        public Menus Menus => new Menus(this, null);
        public StatusBar StatusBar => new StatusBar(this);

        internal void Out(string line) { lock (Output) Output.WriteLine(line); Output.Flush(); }

        internal void Status(string text, BoStatusBarMessageType type)
            => Out("STATUS: " + (type == BoStatusBarMessageType.smt_Error ? "[Erreur] " : type == BoStatusBarMessageType.smt_Warning ? "[Avertissement] " : "") + text);

        /// <summary>
        /// Seconds is ignored in this stub: the message is written at once to Output, with IsError
        /// false giving the success type, whereas the real client keeps it on the status bar for
        /// the chosen time.
        /// </summary>
        public void SetStatusBarMessage(string Text, BoMessageTime Seconds = BoMessageTime.bmt_Short, bool IsError = true)
            => Status(Text, IsError ? BoStatusBarMessageType.smt_Error : BoStatusBarMessageType.smt_Success);

        /// <summary>Shows the message and returns the button the user chose (the next input line).</summary>
        public int MessageBox(string Text, int DefaultBtn = 1, string Btn1Caption = "Ok", string Btn2Caption = "", string Btn3Caption = "")
        {
            var buttons = new[] { Btn1Caption, Btn2Caption, Btn3Caption };
            int count = buttons.Count(b => !string.IsNullOrEmpty(b));
            string list = string.Join(" ", buttons.Select((b, i) => string.IsNullOrEmpty(b) ? null : (i + 1) + "=" + b).Where(b => b != null));
            Out("MSGBOX: " + Text.Replace("\r\n", " / ").Replace("\n", " / ") + " [" + list + "]");
            if (count <= 1) return 1;
            string answer = Input.Next();
            if (answer == null) return DefaultBtn;
            return int.TryParse(answer.Trim(), out int n) && n >= 1 && n <= 3 && !string.IsNullOrEmpty(buttons[n - 1]) ? n : DefaultBtn;
        }

        /// <summary>
        /// Only the conditions object is created in this stub, and any other kind throws a
        /// COMException, whereas the real client also creates form creation params and
        /// choose-from-list creation params.
        /// </summary>
        public object CreateObject(BoCreatableObjectType Object)
        {
            if (Object == BoCreatableObjectType.cot_Conditions) return new Conditions();
            throw new COMException("Objet non géré : " + Object);
        }

        public void SetFilter(EventFilters oFilters = null) => filter = oFilters as EventFiltersClass;

        public void SendKeys(string Keys) => Keyboard.Send(this, Keys);

        // ------------------------------------------------------------------ events

        bool Passes(BoEventTypes type, string formType)
        {
            if (filter == null) return true;
            foreach (var f in filter.filters.Where(x => x.EventType == type || x.EventType == BoEventTypes.et_ALL_EVENTS))
                if (f.forms.Count == 0 || f.forms.Contains(formType)) return true;
            return false;
        }

        /// <summary>Raises an item event before and after the client's own action. The action runs
        /// only when no handler cancelled the before event; the after event then follows it.</summary>
        internal bool RaiseItem(Form form, BoEventTypes type, string itemUID = "", string colUID = "", int row = -1, Action action = null, ItemEvent template = null, bool beforeToo = true)
        {
            bool bubble = true;
            if (beforeToo)
            {
                var before = (template?.Clone() ?? new ItemEvent());
                before.Fill(form, type, itemUID, colUID, row, true);
                bubble = DeliverItem(form, before);
                if (!bubble) return false;
            }
            action?.Invoke();
            if (!form.Exists && type != BoEventTypes.et_FORM_CLOSE) return true;
            var after = (template?.Clone() ?? new ItemEvent());
            after.Fill(form, type, itemUID, colUID, row, false);
            DeliverItem(form, after);
            return true;
        }

        bool DeliverItem(Form form, ItemEvent e)
        {
            bool bubble = true;
            if (ItemEvent != null && Passes(e.EventType, form.TypeEx))
            {
                var ev = e;
                foreach (_IApplicationEvents_ItemEventEventHandler h in ItemEvent.GetInvocationList())
                {
                    h(form.UniqueID, ref ev, ref bubble);
                }
            }
            return bubble || !e.BeforeAction;
        }

        /// <summary>The after event carries the record's key as the action left it (afterKey), as
        /// an add or update gives the saved record's key.</summary>
        internal bool RaiseFormData(Form form, BoEventTypes type, string objectKey, string objectType, Action action = null, Func<string> afterKey = null)
        {
            bool bubble = true;
            var before = new BusinessObjectInfo { FormUID = form.UniqueID, FormTypeEx = form.TypeEx, EventType = type, BeforeAction = true, ObjectKey = objectKey, Type = objectType };
            if (FormDataEvent != null && Passes(type, form.TypeEx)) FormDataEvent(ref before, ref bubble);
            if (!bubble) return false;
            action?.Invoke();
            var after = new BusinessObjectInfo { FormUID = form.UniqueID, FormTypeEx = form.TypeEx, EventType = type, BeforeAction = false, ObjectKey = afterKey?.Invoke() ?? objectKey, Type = objectType };
            bool b2 = true;
            if (FormDataEvent != null && Passes(type, form.TypeEx)) FormDataEvent(ref after, ref b2);
            return true;
        }

        public void RaiseAppEvent(BoAppEventTypes type) => AppEvent?.Invoke(type);

        /// <summary>Chooses a menu as a user does: before event (a handler may cancel), the
        /// client's own action, after event.</summary>
        public void ActivateMenuItem(string MenuUID)
        {
            if (!menus.TryGetValue(MenuUID, out var m)) throw new COMException("Menu introuvable : " + MenuUID);
            if (!m.Enabled) throw new COMException("Menu désactivé : " + MenuUID);
            var active = forms.LastOrDefault();
            if (active != null && active.disabledMenus.Contains(MenuUID)) throw new COMException("Menu désactivé sur ce formulaire : " + MenuUID);
            bool bubble = true;
            bool pass = MenuEvent != null && Passes(BoEventTypes.et_MENU_CLICK, "");
            var before = new MenuEvent { MenuUID = MenuUID, BeforeAction = true };
            if (pass) MenuEvent(ref before, ref bubble);
            if (!bubble) return;
            m.System?.Invoke();
            var after = new MenuEvent { MenuUID = MenuUID, BeforeAction = false };
            bool b2 = true;
            if (pass) MenuEvent(ref after, ref b2);
        }

        // ------------------------------------------------------------------ batch actions

        /// <summary>Adds or updates menus and forms described by the client's XML.</summary>
        public void LoadBatchActions(string XmlStr)
        {
            var doc = new XmlDocument();
            doc.LoadXml(XmlStr);
            foreach (XmlElement action in doc.SelectNodes("/Application/Menus/action"))
            {
                foreach (XmlElement me in action.SelectNodes("Menu"))
                {
                    string uid = me.GetAttribute("UniqueID");
                    if (action.GetAttribute("type") == "remove") { if (menus.ContainsKey(uid)) Menus.RemoveEx(uid); continue; }
                    if (menus.ContainsKey(uid)) throw new COMException("Le menu existe déjà : " + uid);
                    string father = me.GetAttribute("FatherUID");
                    if (father != "" && !menus.ContainsKey(father)) throw new COMException("Menu parent introuvable : " + father);
                    int.TryParse(me.GetAttribute("Position"), out int pos);
                    if (pos == 0) pos = menus.Values.Count(x => x.Father == father) + 1;
                    menus[uid] = new MenuItem(this)
                    {
                        UID = uid, String = me.GetAttribute("String"), Father = father, Position = pos, Image = me.GetAttribute("Image"),
                        Type = me.GetAttribute("Type") == "2" ? BoMenuType.mt_POPUP : BoMenuType.mt_STRING,
                        Enabled = me.GetAttribute("Enabled") != "0", Checked = me.GetAttribute("Checked") == "1"
                    };
                }
            }
            foreach (XmlElement action in doc.SelectNodes("/Application/forms/action"))
            {
                foreach (XmlElement fe in action.SelectNodes("form"))
                {
                    if (action.GetAttribute("type") == "update")
                    {
                        var f = forms.FirstOrDefault(x => x.UniqueID == fe.GetAttribute("uid")) ?? throw new COMException("Formulaire introuvable : " + fe.GetAttribute("uid"));
                        f.Update(fe);
                    }
                    else AddForm(fe);
                }
            }
        }

        internal Form AddForm(XmlElement fe)
        {
            string uid = fe.GetAttribute("uid");
            if (uid == "") uid = "F_" + (++formCounter);
            if (forms.Any(f => f.UniqueID == uid)) throw new COMException("Un formulaire porte déjà l'identifiant " + uid);
            var form = new Form(this, uid, fe);
            forms.Add(form);
            RaiseItem(form, BoEventTypes.et_FORM_LOAD, beforeToo: false);
            return form;
        }

        internal Form AddForm(string uid, string type)
        {
            var form = new Form(this, uid, type);
            forms.Add(form);
            return form;
        }

        internal string NewFormUID() => "F_" + (++formCounter);

        // ------------------------------------------------------------------ the client's own menus

        void SystemMenus()
        {
            void Add(string uid, string text, string father, Action sys = null, BoMenuType type = BoMenuType.mt_STRING)
                => menus[uid] = new MenuItem(this) { UID = uid, String = text, Father = father, Type = type, System = sys, Position = menus.Count + 1 };
            Add("43520", "Modules", "", null, BoMenuType.mt_POPUP);
            Add("43525", "Gestion - Définition", "", null, BoMenuType.mt_POPUP);
            Add("1280", "Données", "", null, BoMenuType.mt_POPUP);
            Add("1281", "Rechercher", "1280", () => ActiveForm()?.Navigate("1281"));
            Add("1282", "Créer", "1280", () => ActiveForm()?.Navigate("1282"));
            Add("1288", "Enregistrement suivant", "1280", () => ActiveForm()?.Navigate("1288"));
            Add("1289", "Enregistrement précédent", "1280", () => ActiveForm()?.Navigate("1289"));
            Add("1290", "Premier enregistrement", "1280", () => ActiveForm()?.Navigate("1290"));
            Add("1291", "Dernier enregistrement", "1280", () => ActiveForm()?.Navigate("1291"));
            Add("2048", "Ventes", "43520", null, BoMenuType.mt_POPUP);
            Add("2049", "Offre", "2048", () => SystemForms.Open(this, "149", null));
            Add("2051", "Livraison", "2048", () => SystemForms.Open(this, "140", null));
            Add("2053", "Facture client", "2048", () => SystemForms.Open(this, "133", null));
            Add("2058", "Impression de documents", "2048", () => SystemForms.Open(this, "2058", null));
            Add("2304", "Achats", "43520", null, BoMenuType.mt_POPUP);
            Add("2306", "Réception de marchandises", "2304", () => SystemForms.Open(this, "143", null));
            Add("3584", "Service", "43520", null, BoMenuType.mt_POPUP);
            Add("3585", "Contrat de service", "3584", () => SystemForms.Open(this, "60126", null));
            Add("3591", "Fiche d'équipement client", "3584", () => SystemForms.Open(this, "60150", null));
            Add("43524", "Affichage", "", null, BoMenuType.mt_POPUP);
            Add("6913", "Champs utilisateur", "43524", () => { var m = menus["6913"]; m.Checked = !m.Checked; });
            Add("2560", "Partenaires", "43520", null, BoMenuType.mt_POPUP);
            Add("2561", "Données de base partenaire", "2560", () => SystemForms.Open(this, "134", null));
        }

        internal Form ActiveForm() => forms.LastOrDefault(f => f.Visible) ?? forms.LastOrDefault();
    }

    /// <summary>Lines the user typed, shared by the console and the message boxes.</summary>
    public class Input
    {
        readonly Queue<string> lines = new Queue<string>();
        bool closed;
        public void Add(string line) { lock (lines) { lines.Enqueue(line); Monitor.PulseAll(lines); } }
        public void Close() { lock (lines) { closed = true; Monitor.PulseAll(lines); } }
        public bool TryTake(out string line) { lock (lines) { if (lines.Count > 0) { line = lines.Dequeue(); return true; } line = null; return false; } }
        /// <summary>Waits for the next line; null once the input has ended.</summary>
        public string Next()
        {
            lock (lines)
            {
                while (lines.Count == 0 && !closed) Monitor.Wait(lines);
                return lines.Count > 0 ? lines.Dequeue() : null;
            }
        }
    }
}
