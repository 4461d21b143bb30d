// Stand-in for the ERP client's UI API (SAPbouiCOM): the console through which a user drives the
// client, one command a line on standard input, each run on the add-on's UI thread:
//   menu UID | menus | set FORM ITEM VALUE | set FORM ITEM COL ROW VALUE | select FORM ITEM VALUE
//   click FORM ITEM [COL ROW [ctrl|alt|shift]] | dblclick FORM ITEM [COL ROW [ctrl|alt|shift]] | link FORM ITEM COL ROW
//   close FORM | show FORM | forms | open TYPE [KEY] | docs | quit
// FORM is a form's UID or type (the last one opened). A message box takes the next line as the
// number of the button chosen.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace SAPbouiCOM
{
    public partial class SboGuiApi
    {
        /// <summary>Whether Connect starts reading the console (tests drive the API instead).</summary>
        public static bool ConsoleInput = true;
    }

    public partial class Application
    {
        SynchronizationContext ui;
        bool running, quitting, ended;

        /// <summary>Starts reading standard input. Each line runs on the UI thread that connected,
        /// when its message loop is idle: never inside the add-on's own DoEvents.</summary>
        internal void StartConsole()
        {
            ui = SynchronizationContext.Current;
            var utf8 = new System.Text.UTF8Encoding(false);
            Output = new System.IO.StreamWriter(System.Console.OpenStandardOutput(), utf8) { AutoFlush = true };
            var stdin = new System.IO.StreamReader(System.Console.OpenStandardInput(), utf8);
            System.Windows.Forms.Application.Idle += (s, e) => RunPending();
            var reader = new Thread(() =>
            {
                string line;
                while ((line = stdin.ReadLine()) != null)
                {
                    Input.Add(line);
                    ui?.Post(_ => { }, null);
                }
                ended = true;
                Input.Close();
                ui?.Post(_ => { }, null);
            }) { IsBackground = true, Name = "console" };
            reader.Start();
        }

        /// <summary>The add-on's method that connected: no command runs while it is under way.</summary>
        internal System.Reflection.MethodBase starter;

        void RunPending()
        {
            if (running || quitting) return;
            if (starter != null && new System.Diagnostics.StackTrace().GetFrames().Any(f => f.GetMethod() == starter)) return;
            running = true;
            try
            {
                if (Input.TryTake(out var line)) Run(line);
                else if (ended) Run("quit");
            }
            finally { running = false; }
        }

        /// <summary>Runs one console command.</summary>
        public void Run(string line)
        {
            line = (line ?? "").Trim();
            if (line == "" || line.StartsWith("#")) return;
            Out("> " + line);
            var w = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            string Rest(int from) => string.Join(" ", w.Skip(from));
            try
            {
                switch (w[0].ToLowerInvariant())
                {
                    case "menu": ActivateMenuItem(w[1]); break;
                    case "menus": ShowMenus(w.Length > 1 ? w[1] : ""); break;
                    case "forms": foreach (var f in forms) Out("FORM " + f.UniqueID + " (type " + f.TypeEx + ") \"" + f.Title + "\""); break;
                    case "show": Show(FormOf(w[1])); break;
                    case "close": FormOf(w[1]).Close(); break;
                    case "open": SystemForms.Open(this, w[1], w.Length > 2 ? Rest(2) : null); break;
                    case "docs": ShowDocuments(); break;
                    case "set": UserSet(FormOf(w[1]), w[2], w, Rest); break;
                    case "select": UserSelect(FormOf(w[1]), w[2], Rest(3)); break;
                    case "click": UserClick(FormOf(w[1]), w[2], w.Length > 4 ? w[3] : null, w.Length > 4 ? int.Parse(w[4]) : -1, BoCellClickType.ct_Regular, Modifier(w)); break;
                    case "dblclick": UserClick(FormOf(w[1]), w[2], w.Length > 4 ? w[3] : null, w.Length > 4 ? int.Parse(w[4]) : -1, BoCellClickType.ct_Double, Modifier(w)); break;
                    case "link": UserClick(FormOf(w[1]), w[2], w[3], int.Parse(w[4]), BoCellClickType.ct_Linked); break;
                    case "quit":
                        quitting = true;
                        Out("Arrêt du client.");
                        RaiseAppEvent(BoAppEventTypes.aet_ShutDown);
                        Environment.Exit(0);
                        break;
                    default: Out("ERREUR: commande inconnue : " + w[0]); break;
                }
            }
            catch (Exception ex)
            {
                Out("ERREUR: " + (ex.InnerException ?? ex).Message);
            }
        }

        /// <summary>The key held during a click on a cell: ctrl, alt or shift after the row.</summary>
        static BoModifiersEnum Modifier(string[] w)
            => w.Length > 5 && Enum.TryParse("mt_" + w[5].ToUpperInvariant(), out BoModifiersEnum m) ? m : BoModifiersEnum.mt_None;

        internal Form FormOf(string name)
        {
            return forms.LastOrDefault(f => f.UniqueID == name) ?? forms.LastOrDefault(f => f.TypeEx == name)
                ?? throw new COMException("Formulaire introuvable : " + name);
        }

        void ShowMenus(string root)
        {
            void Walk(string father, int depth)
            {
                foreach (var m in menus.Values.Where(x => x.Father == father).OrderBy(x => x.Position))
                {
                    Out(new string(' ', 2 * depth) + "MENU " + m.UID + " \"" + m.String + "\"" + (m.Checked ? " [coché]" : "") + (m.Enabled ? "" : " [inactif]"));
                    Walk(m.UID, depth + 1);
                }
            }
            if (root != "" && menus.TryGetValue(root, out var r)) { Out("MENU " + r.UID + " \"" + r.String + "\""); Walk(root, 1); }
            else Walk("", 0);
        }

        // ------------------------------------------------------------------ user actions

        void UserSet(Form f, string itemUID, string[] w, Func<int, string> rest)
        {
            var item = f.Find(itemUID) ?? throw new COMException("Élément introuvable : " + itemUID);
            if (!item.Enabled || !item.OnPane) throw new COMException("L'élément n'est pas modifiable : " + itemUID);
            f.ActiveItem = itemUID;
            if (item.specific is Matrix m)
            {
                string col = w[3]; int row = int.Parse(w[4]); string value = rest(5);
                var c = m.columns.FirstOrDefault(x => x.UniqueID == col) ?? throw new COMException("Colonne introuvable : " + col);
                if (!c.Editable) throw new COMException("La colonne n'est pas modifiable : " + col);
                f.activeCell = Tuple.Create(col, row);
                var cell = c.SpecificFor(row);
                if (cell is EditText e) e.Value = value; else if (cell is ComboBox cb) cb.Select(value, BoSearchKey.psk_ByValue);
                f.Touched(item);
                RaiseItem(f, BoEventTypes.et_VALIDATE, itemUID, col, row);
                RaiseItem(f, BoEventTypes.et_LOST_FOCUS, itemUID, col, row, beforeToo: false);
                if (c.ChooseFromListUID != "") f.cfls.First(x => x.UniqueID == c.ChooseFromListUID).Choose(item, col, row, value, c.ChooseFromListAlias);
                return;
            }
            if (item.specific is Grid g)
            {
                string col = w[3]; int row = int.Parse(w[4]); string value = rest(5);
                g.DataTable.SetValue(int.TryParse(col, out var index) ? (object)index : col, row, value);
                RaiseItem(f, BoEventTypes.et_VALIDATE, itemUID, col, row);
                return;
            }
            string v = rest(3);
            // Among the branches below, setting a check box changes Checked and marks the item
            // touched but raises no item event. Ticking a box in the client raises
            // et_ITEM_PRESSED.
            if (item.specific is EditText edit)
            {
                edit.Value = v;
                f.Touched(item);
                RaiseItem(f, BoEventTypes.et_VALIDATE, itemUID);
                RaiseItem(f, BoEventTypes.et_LOST_FOCUS, itemUID, beforeToo: false);
                if (item.cflUID != "" && v != "") f.cfls.First(x => x.UniqueID == item.cflUID).Choose(item, null, -1, v, item.cflAlias);
            }
            else if (item.specific is CheckBox cb) { cb.Checked = v == cb.ValOn || v == "1" || v.Equals("Y", StringComparison.OrdinalIgnoreCase); f.Touched(item); }
            else throw new COMException("Élément non saisissable : " + itemUID);
        }

        void UserSelect(Form f, string itemUID, string value)
        {
            var item = f.Find(itemUID) ?? throw new COMException("Élément introuvable : " + itemUID);
            if (!item.Enabled || !item.OnPane) throw new COMException("L'élément n'est pas modifiable : " + itemUID);
            if (!(item.specific is ComboBox cb)) throw new COMException("Pas une liste déroulante : " + itemUID);
            var vv = cb.ValidValues.list.FirstOrDefault(x => x.Value == value) ?? cb.ValidValues.list.FirstOrDefault(x => x.Description == value)
                     ?? throw new COMException("Valeur absente de la liste : " + value);
            f.ActiveItem = itemUID;
            RaiseItem(f, BoEventTypes.et_COMBO_SELECT, itemUID, action: () => { cb.SetValue(vv.Value); f.Touched(item); });
        }

        void UserClick(Form f, string itemUID, string col, int row, BoCellClickType type, BoModifiersEnum modifiers = BoModifiersEnum.mt_None)
        {
            var item = f.Find(itemUID) ?? throw new COMException("Élément introuvable : " + itemUID);
            if (!item.Enabled || !item.OnPane) throw new COMException("L'élément n'est pas actif : " + itemUID);
            f.ActiveItem = itemUID;
            if (item.specific is Matrix m && col != null) { f.activeCell = Tuple.Create(col, row); m.ClickCell(col, row, type); return; }
            if (item.specific is Grid g && col != null)
            {
                var pressed = new ItemEvent { Modifiers = modifiers };
                if (type == BoCellClickType.ct_Double) { RaiseItem(f, BoEventTypes.et_DOUBLE_CLICK, itemUID, col, row, template: pressed); return; }
                if (type == BoCellClickType.ct_Linked) { RaiseItem(f, BoEventTypes.et_MATRIX_LINK_PRESSED, itemUID, col, row); return; }
                if (!RaiseItem(f, BoEventTypes.et_CLICK, itemUID, col, row, action: () => g.ClickRow(row, col, modifiers), template: pressed)) return;
                RaiseItem(f, BoEventTypes.et_ITEM_PRESSED, itemUID, col, row, template: pressed);
                return;
            }
            item.Click(type);
        }

        // ------------------------------------------------------------------ show

        /// <summary>The word processor's open documents: path, state and text.</summary>
        void ShowDocuments()
        {
            var word = Microsoft.Office.Interop.Word.Documents.Shown;
            lock (word)
                foreach (var d in word)
                {
                    Out("DOC " + d.FullName + (d.ReadOnly ? " (lecture seule)" : "") + (d.Saved ? "" : " (non enregistré)"));
                    foreach (var l in d.Content.Text.TrimEnd('\r', '\n').Replace("\r\n", "\n").Split('\n')) Out("  " + l);
                }
        }

        void Show(Form f)
        {
            Out("FORM " + f.UniqueID + " (type " + f.TypeEx + ") \"" + f.Title + "\" pane=" + f.PaneLevel + " mode=" + f.Mode.ToString().Replace("fm_", "").Replace("_MODE", ""));
            foreach (var i in f.items.Where(x => x.OnPane))
            {
                string state = i.Enabled ? "" : " (inactif)";
                switch (i.specific)
                {
                    case EditText e: Out("  " + i.UniqueID + " [saisie]" + state + " = " + Cell(e.String)); break;
                    case ComboBox c: Out("  " + i.UniqueID + " [liste]" + state + " = " + c.Value + (c.Selected != null && c.Selected.Description != c.Value ? " (" + c.Selected.Description + ")" : "") + "  {" + string.Join(", ", c.ValidValues.list.Select(v => v.Value == v.Description ? v.Value : v.Value + "=" + v.Description)) + "}"); break;
                    case CheckBox c: Out("  " + i.UniqueID + " [case]" + state + " = " + (c.Checked ? "cochée" : "non cochée") + " \"" + c.Caption + "\""); break;
                    case Button b: Out("  " + i.UniqueID + " [bouton]" + state + " \"" + b.Caption + "\""); break;
                    case Folder fo: Out("  " + i.UniqueID + " [onglet]" + state + " \"" + fo.Caption + "\"" + (fo.Selected ? " *" : "")); break;
                    case StaticText s: if (s.Caption != "") Out("  " + i.UniqueID + " [texte] \"" + s.Caption + "\""); break;
                    case Grid g: ShowGrid(i, g); break;
                    case Matrix m: ShowMatrix(i, m); break;
                }
            }
        }

        static string Cell(object v)
        {
            if (v is DateTime d) return d.Year < 1901 ? "" : d.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
            if (v is double x) return x.ToString(CultureInfo.InvariantCulture);
            return Convert.ToString(v, CultureInfo.InvariantCulture)?.Replace("\r", " ").Replace("\n", " ");
        }

        void ShowGrid(Item i, Grid g)
        {
            var t = g.DataTable;
            int rows = t?.rows.Count ?? 0;
            Out("  " + i.UniqueID + " [grille] " + rows + " ligne(s), sélection : " + string.Join(",", g.selected.rows));
            if (t == null) return;
            var cols = g.Cols.Select((c, n) => new { c, n }).Where(x => x.c.Visible).ToList();
            Out("    # | " + string.Join(" | ", cols.Select(x => x.c.TitleObject.Caption)));
            for (int r = 0; r < rows; r++)
                Out("    " + r + (g.selected.rows.Contains(r) ? "*" : "") + " | " + string.Join(" | ", cols.Select(x => Cell(t.rows[r][x.n]))));
        }

        void ShowMatrix(Item i, Matrix m)
        {
            Out("  " + i.UniqueID + " [matrice] " + m.RowCount + " ligne(s)");
            var cols = m.columns.Where(c => c.Visible).ToList();
            Out("    # | " + string.Join(" | ", cols.Select(c => c.UniqueID)));
            for (int r = 1; r <= m.RowCount; r++)
                Out("    " + r + (m.IsRowSelected(r) ? "*" : "") + " | " + string.Join(" | ", cols.Select(c => c.values[r - 1])));
        }
    }
}
