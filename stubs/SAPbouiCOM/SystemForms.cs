// Stand-in for the ERP client's UI API (SAPbouiCOM): the ERP's own forms (minimal .srf files in
// forms/ holding the items the add-on uses, bound to their tables). Item "1" saves through the
// data objects and raises FORM_DATA_ADD/UPDATE; find and navigation load a record and raise
// FORM_DATA_LOAD; "Copier vers" opens a new document copied from the one shown. Also the keyboard
// of SendKeys.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml;

namespace SAPbouiCOM
{
    internal static class SystemForms
    {
        // object type -> form type, for OpenForm and link arrows
        internal static readonly Dictionary<string, string> FormOfObject = new Dictionary<string, string>
        {
            { "2", "134" }, { "23", "149" }, { "17", "139" }, { "15", "140" }, { "13", "133" }, { "176", "60150" }, { "190", "60126" }
        };

        static string Folder => System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(SystemForms).Assembly.Location), "forms");

        /// <summary>Opens an ERP form; with a key, on that record.</summary>
        internal static Form Open(Application app, string formType, string key)
        {
            string file = System.IO.Path.Combine(Folder, formType + ".srf");
            if (!System.IO.File.Exists(file)) throw new COMException("Formulaire du client non disponible : " + formType);
            var doc = new XmlDocument();
            doc.Load(file);
            var fe = (XmlElement)doc.SelectSingleNode("/Application/forms/action/form");
            fe.SetAttribute("uid", app.NewFormUID());
            var form = app.AddForm(fe);
            if (form.Mode == BoFormMode.fm_ADD_MODE || form.Mode == BoFormMode.fm_FIND_MODE) form.ClearForNew(form.Mode);
            if (!string.IsNullOrEmpty(key)) form.LoadRecord(key);
            UserFieldsForm(app, form);
            // Shown on the screen at its size: the client raises FORM_RESIZE once it is drawn.
            form.Resize(0, 0);
            return form;
        }

        /// <summary>The side form of a record's user fields (type "-" + the form's type, same type
        /// count): one field an item, on the form's own data.</summary>
        static void UserFieldsForm(Application app, Form form)
        {
            var main = form.Main;
            if (main == null) return;
            var fields = app.DI.Columns(main.TableName).Keys.Where(k => k.StartsWith("U_", StringComparison.OrdinalIgnoreCase)).ToList();
            if (fields.Count == 0) return;
            var doc = new XmlDocument();
            var fe = doc.CreateElement("form");
            fe.SetAttribute("FormType", "-" + form.TypeEx);
            fe.SetAttribute("title", "Champs utilisateur");
            var items = (XmlElement)fe.AppendChild(doc.CreateElement("items")).AppendChild(doc.CreateElement("action"));
            items.SetAttribute("type", "add");
            int top = 5;
            foreach (var f in fields)
            {
                var item = (XmlElement)items.AppendChild(doc.CreateElement("item"));
                item.SetAttribute("uid", f); item.SetAttribute("type", "16"); item.SetAttribute("top", (top += 16).ToString(CultureInfo.InvariantCulture));
                var bind = (XmlElement)item.AppendChild(doc.CreateElement("specific")).AppendChild(doc.CreateElement("databind"));
                bind.SetAttribute("databound", "1"); bind.SetAttribute("table", main.TableName); bind.SetAttribute("alias", f);
            }
            var udf = app.AddForm(fe);
            udf.dataSources.dbs.Clear();
            udf.dataSources.dbs.Add(main);
            udf.TypeCount = form.TypeCount;
            form.Select();
        }

        /// <summary>"Copier vers": a new document of that form for the shown document's customer,
        /// with its lines, each based on the line it comes from.</summary>
        internal static Form CopyTo(Form source, string formType)
        {
            var target = Open(source.app, formType, null);
            var head = source.Main;
            target.Main.SetValue("CardCode", 0, head.GetValue("CardCode", head.Offset));
            var from = source.Lines;
            var to = target.Lines;
            to.Clear();
            foreach (var r in from.rows)
            {
                var l = to.EmptyRow();
                foreach (var k in l.Keys.ToList()) if (r.TryGetValue(k, out var v) && k != "LineStatus" && k != "TargetType") l[k] = v;
                l["BaseType"] = source.objectType; l["BaseEntry"] = head.GetValue("DocEntry", head.Offset); l["BaseLine"] = r["LineNum"];
                to.rows.Add(l);
            }
            foreach (var m in target.items.Select(i => i.specific).OfType<Matrix>()) m.LoadFromDataSource();
            return target;
        }

        internal static Form OpenObject(Application app, string objectType, string key)
        {
            if (!FormOfObject.TryGetValue(objectType, out var type)) throw new COMException("Pas de formulaire pour l'objet " + objectType);
            return Open(app, type, key);
        }
    }

    public partial class Application
    {
        /// <summary>
        /// The ObjectType string is ignored here, and only the object types listed in FormOfObject
        /// open a form, while any other type throws. The client opens forms for many more objects,
        /// and it uses ObjectType for user-defined objects.
        /// </summary>
        public Form OpenForm(BoFormObjectEnum objectType, string ObjectType, string ObjectKey)
            => SystemForms.OpenObject(this, ((int)objectType).ToString(CultureInfo.InvariantCulture), ObjectKey);

        public Form OpenForm(int objectType, string ObjectType, string ObjectKey)
            => SystemForms.OpenObject(this, objectType.ToString(CultureInfo.InvariantCulture), ObjectKey);
    }

    public partial class Form
    {
        internal DBDataSource Main => dataSources.dbs.FirstOrDefault();
        internal DBDataSource Lines => dataSources.dbs.Skip(1).FirstOrDefault(d => d.TableName.Length == 4 && d.TableName.EndsWith("1"));
        string KeyColumn => browseBy != "" ? Find(browseBy)?.bind.Alias ?? browseBy : Main?.Types.Keys.First();

        internal void ClearForNew(BoFormMode m)
        {
            var main = Main;
            if (main != null && objectType != "") { main.Clear(); main.rows.Add(main.EmptyRow()); }
            // A new document starts with one empty line.
            foreach (var lines in dataSources.dbs.Skip(1).Where(d => d.TableName.Length == 4 && d.TableName.EndsWith("1")))
            {
                lines.Clear();
                if (m == BoFormMode.fm_ADD_MODE) lines.rows.Add(lines.EmptyRow());
            }
            foreach (var x in items.Select(i => i.specific).OfType<Matrix>()) x.LoadFromDataSource();
            mode = m;
        }

        /// <summary>Loads one record of the form's table by its key and raises FORM_DATA_LOAD.</summary>
        internal void LoadRecord(string key)
        {
            var main = Main ?? throw new COMException("Le formulaire n'a pas de table");
            var r = app.DI.Engine.Select("SELECT * FROM [" + main.TableName + "] WHERE [" + KeyColumn + "]=@p0", key);
            if (r.Rows.Count == 0) throw new COMException("Enregistrement introuvable : " + key);
            ShowRecord(r, key);
        }

        void ShowRecord(SAPbobsCOM.QueryResult r, string key)
        {
            app.RaiseFormData(this, BoEventTypes.et_FORM_DATA_LOAD, ObjectKeyXml(key), objectType, () =>
            {
                Main.Load(r);
                foreach (var other in dataSources.dbs.Skip(1).Where(d => d.TableName.Length == 4 && d.TableName.EndsWith("1")))
                    other.Load(app.DI.Engine.Select("SELECT * FROM [" + other.TableName + "] WHERE [" + KeyColumn + "]=@p0", key));
                foreach (var m in items.Select(i => i.specific).OfType<Matrix>()) m.LoadFromDataSource();
                mode = BoFormMode.fm_OK_MODE;
            });
        }

        internal string ObjectKeyXml(string key)
        {
            string root = objectType == "190" ? "ServiceContractParams" : objectType == "176" ? "CustomerEquipmentCardParams" : objectType == "2" ? "BusinessPartnerParams" : "DocumentParams";
            string field = objectType == "190" ? "ContractID" : objectType == "176" ? "EquipmentCardNum" : objectType == "2" ? "CardCode" : "DocEntry";
            return "<?xml version=\"1.0\" encoding=\"UTF-16\" ?><" + root + "><" + field + ">" + System.Security.SecurityElement.Escape(key) + "</" + field + "></" + root + ">";
        }

        /// <summary>Find (1281), new (1282) and record navigation (1288-1291).</summary>
        internal void Navigate(string menu)
        {
            var main = Main;
            if (main == null) return;
            switch (menu)
            {
                case "1281": ClearForNew(BoFormMode.fm_FIND_MODE); return;
                case "1282": ClearForNew(BoFormMode.fm_ADD_MODE); return;
            }
            string key = KeyColumn;
            string current = main.Size > 0 ? main.GetValue(key, main.Offset) : "";
            bool numeric = main.Types[key].StartsWith("INT");
            string cmp = numeric ? "CAST([" + key + "] AS INTEGER)" : "[" + key + "]";
            string sql;
            switch (menu)
            {
                case "1288": sql = current == "" ? "ORDER BY " + cmp + " LIMIT 1" : "WHERE " + cmp + " > @p0 ORDER BY " + cmp + " LIMIT 1"; break;
                case "1289": sql = current == "" ? "ORDER BY " + cmp + " DESC LIMIT 1" : "WHERE " + cmp + " < @p0 ORDER BY " + cmp + " DESC LIMIT 1"; break;
                case "1290": sql = "ORDER BY " + cmp + " LIMIT 1"; break;
                default: sql = "ORDER BY " + cmp + " DESC LIMIT 1"; break;
            }
            object arg = numeric && int.TryParse(current, out int n) ? (object)n : current;
            var r = app.DI.Engine.Select("SELECT * FROM [" + main.TableName + "] " + sql, arg);
            if (r.Rows.Count == 0) { app.Status("Pas d'autre enregistrement", BoStatusBarMessageType.smt_Warning); return; }
            ShowRecord(r, Convert.ToString(r.Rows[0][r.IndexOf(key)], CultureInfo.InvariantCulture));
        }

        /// <summary>Item "1": find, add, update or OK as the form's mode says.</summary>
        internal void DefaultButton()
        {
            var main = Main;
            switch (mode)
            {
                case BoFormMode.fm_OK_MODE:
                    if (Exists) Close();
                    return;
                case BoFormMode.fm_FIND_MODE:
                    if (main == null || objectType == "") return;
                    var args = new List<object>();
                    var filled = main.Size > 0 ? main.rows[0].Where(kv => kv.Value != "").ToList() : new List<KeyValuePair<string, string>>();
                    string where = filled.Count == 0 ? "" : " WHERE " + string.Join(" AND ", filled.Select(kv => { args.Add(kv.Value); return "CAST([" + kv.Key + "] AS TEXT) LIKE @p" + (args.Count - 1) + "||'%'"; }));
                    // When several records match, this stub shows only the first one the query
                    // returns. The client lists the matches for the user to choose from.
                    var r = app.DI.Engine.Select("SELECT * FROM [" + main.TableName + "]" + where + " LIMIT 1", args.ToArray());
                    if (r.Rows.Count == 0) { app.Status("Aucun enregistrement correspondant", BoStatusBarMessageType.smt_Error); return; }
                    ShowRecord(r, Convert.ToString(r.Rows[0][r.IndexOf(KeyColumn)], CultureInfo.InvariantCulture));
                    return;
                case BoFormMode.fm_ADD_MODE:
                case BoFormMode.fm_UPDATE_MODE:
                    if (main == null || objectType == "") { mode = BoFormMode.fm_OK_MODE; return; }
                    bool adding = mode == BoFormMode.fm_ADD_MODE;
                    string key = "";
                    bool ok = app.RaiseFormData(this, adding ? BoEventTypes.et_FORM_DATA_ADD : BoEventTypes.et_FORM_DATA_UPDATE, "", objectType, () =>
                    {
                        key = ObjectWriter.Save(this, main, adding);
                    }, () => key == "" ? "" : ObjectKeyXml(key));
                    if (ok && key != "")
                    {
                        mode = adding ? BoFormMode.fm_ADD_MODE : BoFormMode.fm_OK_MODE;
                        if (adding) ClearForNew(BoFormMode.fm_ADD_MODE);
                    }
                    return;
            }
        }
    }

    /// <summary>Saves an ERP form's record through the data API object of its type.</summary>
    internal static class ObjectWriter
    {
        internal static string Save(Form form, DBDataSource main, bool adding)
        {
            var di = form.app.DI;
            var values = main.rows[main.Offset];
            var obj = di.GetBusinessObject((SAPbobsCOM.BoObjectTypes)int.Parse(form.objectType)) as SAPbobsCOM.TableObject;
            if (obj == null) throw new COMException("Objet non enregistrable : " + form.objectType);
            string keyCol = obj.keyColumn;
            if (!adding)
            {
                var get = obj.GetType().GetMethod("GetByKey");
                var p = get.GetParameters()[0].ParameterType;
                object k = p == typeof(int) ? (object)int.Parse(values[keyCol]) : values[keyCol];
                if (!(bool)get.Invoke(obj, new[] { k })) { form.app.Status(di.GetLastErrorDescription(), BoStatusBarMessageType.smt_Error); return ""; }
            }
            foreach (var kv in values)
            {
                if (string.Equals(kv.Key, keyCol, StringComparison.OrdinalIgnoreCase) && (adding || kv.Value == "")) continue;
                obj.row[kv.Key] = kv.Value == "" ? null : (object)kv.Value;
            }
            // A document's lines: the matrix's rows, priced from the customer's price list where
            // no price was typed, as the client does when an item is entered.
            var lines = form.Lines;
            if (obj is SAPbobsCOM.Documents doc && lines != null)
            {
                foreach (var m in form.items.Select(i => i.specific).OfType<Matrix>()) m.FlushToDataSource();
                doc.Lines.rows = lines.rows.Select(r => r.Where(kv => kv.Value != "" && !kv.Key.Equals("DocEntry", StringComparison.OrdinalIgnoreCase) && !kv.Key.Equals("LineNum", StringComparison.OrdinalIgnoreCase))
                                                        .ToDictionary(kv => kv.Key, kv => lines.TypeOf(kv.Key) == BoDataType.dt_SUM ? (object)double.Parse(kv.Value, CultureInfo.InvariantCulture) : kv.Value, StringComparer.OrdinalIgnoreCase)).ToList();
                foreach (var l in doc.Lines.rows.Where(l => l.ContainsKey("ItemCode") && !l.ContainsKey("Price")))
                    l["Price"] = di.Engine.Scalar("SELECT Price FROM ITM1 WHERE ItemCode=@p0 AND PriceList=(SELECT ListNum FROM OCRD WHERE CardCode=@p1)", l["ItemCode"], values["CardCode"]);
                if (doc.Lines.rows.Count == 0) doc.Lines.rows.Add(SAPbobsCOM.TableObject.NewRow());
            }
            var add = obj.GetType().GetMethod(adding ? "Add" : "Update");
            int rc = (int)add.Invoke(obj, null);
            if (rc != 0) { form.app.Status(di.GetLastErrorDescription(), BoStatusBarMessageType.smt_Error); throw new COMException(di.GetLastErrorDescription()); }
            string key = adding ? di.GetNewObjectKey() : values[keyCol];
            form.app.Status("Opération achevée avec succès", BoStatusBarMessageType.smt_Success);
            return key;
        }
    }

    /// <summary>SendKeys: typed characters go into the item that has the focus; TAB leaves it,
    /// and opens the field's choose-from-list when it leaves it empty.</summary>
    internal static class Keyboard
    {
        internal static void Send(Application app, string keys)
        {
            var form = app.ActiveForm();
            if (form == null) return;
            var item = form.Find(form.ActiveItem);
            if (keys == "{TAB}" && item?.specific is EditText picker && item.cflUID != "" && picker.Value == "") { picker.ClickPicker(); return; }
            // Braced key codes other than a TAB that opens a picker, and the characters ^ ( ) > %
            // +, are dropped here instead of being sent as keystrokes. A TAB does not move the
            // focus in this stub, unlike real key input in the client.
            string text = System.Text.RegularExpressions.Regex.Replace(keys ?? "", @"\{[^}]*\}|[\^\(\)>%+]", "");
            if (item?.specific is EditText e && text != "") e.Value = e.Value + text;
            else if (item?.specific is Matrix m && form.activeCell != null && text != "")
            {
                var c = m.columns.FirstOrDefault(x => x.UniqueID == form.activeCell.Item1);
                if (c != null) c.values[form.activeCell.Item2 - 1] += text;
            }
        }
    }

    public partial class Form
    {
        internal Tuple<string, int> activeCell;
    }
}
