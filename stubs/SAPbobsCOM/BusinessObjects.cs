// Stand-in for the ERP's data API (SAPbobsCOM): the business objects the add-on uses, each
// reading and writing its table (and its line table) of the SQLite company file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace SAPbobsCOM
{
    /// <summary>A row of a table with its user fields; the base of every business object.</summary>
    public abstract class TableObject
    {
        internal readonly Company co;
        internal readonly string table;
        internal readonly string keyColumn;
        internal Dictionary<string, object> row = NewRow();
        internal bool loaded;

        internal TableObject(Company co, string table, string keyColumn) { this.co = co; this.table = table; this.keyColumn = keyColumn; }

        internal static Dictionary<string, object> NewRow() => new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal string Declared(string table, string col) => co.Columns(table).TryGetValue(col, out var t) ? t : "";

        internal object Get(string col) => SqlEngine.FromDb(SqlEngine.ToDb(row.TryGetValue(col, out var v) ? v : null), Declared(table, col));
        internal string GetStr(string col) => Convert.ToString(Get(col), CultureInfo.InvariantCulture);
        internal int GetInt(string col) { var v = Get(col); return v is string s ? (int.TryParse(s, out var i) ? i : 0) : Convert.ToInt32(v); }
        internal DateTime GetDate(string col) => (DateTime)(SqlEngine.ParseDate(row.TryGetValue(col, out var v) ? v : null) ?? new DateTime(1899, 12, 30));
        internal void Set(string col, object v) => row[col] = v;

        public UserFields UserFields => new UserFields(new Fields(() => row,
            co.Columns(table).Keys.Where(k => k.StartsWith("U_", StringComparison.OrdinalIgnoreCase)).ToList(), n => Declared(table, n)));

        internal bool LoadRow(object key)
        {
            var r = co.db.SelectRaw("SELECT * FROM [" + table + "] WHERE " + keyColumn + "=@p0", key);
            loaded = r.Rows.Count > 0;
            row = NewRow();
            if (!loaded) { co.SetError(-2028, "Aucune donnée correspondante trouvée (" + table + " " + key + ")"); return false; }
            for (int i = 0; i < r.Columns.Count; i++) row[r.Columns[i]] = r.Rows[0][i];
            co.ClearError();
            return true;
        }

        /// <summary>Writes the row's known columns: an INSERT for a new row, an UPDATE otherwise.</summary>
        internal void WriteRow(Dictionary<string, object> values, string tableName, bool insert, string where, params object[] whereArgs)
        {
            var cols = co.Columns(tableName);
            var names = values.Keys.Where(k => cols.ContainsKey(k)).ToList();
            var args = new List<object>();
            string sql;
            if (insert)
            {
                sql = "INSERT INTO [" + tableName + "] (" + string.Join(",", names.Select(n => "[" + n + "]")) + ") VALUES (" +
                      string.Join(",", names.Select((n, i) => "@p" + i)) + ")";
                args.AddRange(names.Select(n => values[n]));
            }
            else
            {
                sql = "UPDATE [" + tableName + "] SET " + string.Join(",", names.Select((n, i) => "[" + n + "]=@p" + i));
                args.AddRange(names.Select(n => values[n]));
                string w = where;
                for (int i = 0; i < whereArgs.Length; i++) w = w.Replace("@w" + i, "@p" + (names.Count + i));
                sql += " WHERE " + w;
                args.AddRange(whereArgs);
            }
            co.db.Exec(sql, args.Select(a => ToStored(cols, a)).ToArray());
        }

        static object ToStored(Dictionary<string, string> cols, object v) => SqlEngine.ToDb(v);

        /// <summary>Runs a write, turning a failure into the data API's error code and text.</summary>
        internal int Try(Action write)
        {
            // Every failure surfaces here as -5002 with the exception text, whereas the data API
            // returns a code that depends on what went wrong.
            try { write(); co.ClearError(); return 0; }
            catch (Exception ex) { return co.SetError(-5002, ex.Message); }
        }

        internal static string StatusChar(BoSvcContractStatus s) => s == BoSvcContractStatus.scs_Approved ? "A" : s == BoSvcContractStatus.scs_Frozen ? "F" : s == BoSvcContractStatus.scs_Draft ? "D" : "T";
        internal static BoSvcContractStatus StatusOf(string c) => c == "F" ? BoSvcContractStatus.scs_Frozen : c == "D" ? BoSvcContractStatus.scs_Draft : c == "T" ? BoSvcContractStatus.scs_Terminated : BoSvcContractStatus.scs_Approved;
    }

    /// <summary>Lines of an object: one current line, addressed by SetCurrentLine, added by Add.</summary>
    public abstract class LinesBase
    {
        internal List<Dictionary<string, object>> rows = new List<Dictionary<string, object>> { TableObject.NewRow() };
        internal int current;
        internal readonly TableObject owner;
        internal readonly string table;
        internal LinesBase(TableObject owner, string table) { this.owner = owner; this.table = table; }

        internal Dictionary<string, object> Row => rows[current];
        internal object Get(string col) => SqlEngine.FromDb(SqlEngine.ToDb(Row.TryGetValue(col, out var v) ? v : null), owner.Declared(table, col));
        internal string GetStr(string col) => Convert.ToString(Get(col), CultureInfo.InvariantCulture);
        internal DateTime GetDate(string col) => (DateTime)(SqlEngine.ParseDate(Row.TryGetValue(col, out var v) ? v : null) ?? new DateTime(1899, 12, 30));
        internal void Set(string col, object v) => Row[col] = v;

        public int Count => rows.Count;
        public void SetCurrentLine(int LineNum)
        {
            if (LineNum < 0 || LineNum >= rows.Count) throw new COMException("Numéro de ligne invalide : " + LineNum);
            current = LineNum;
        }
        public void Add() { rows.Add(TableObject.NewRow()); current = rows.Count - 1; }
        public void Delete() { rows.RemoveAt(current); if (rows.Count == 0) rows.Add(TableObject.NewRow()); current = Math.Min(current, rows.Count - 1); }

        public UserFields UserFields => new UserFields(new Fields(() => Row,
            owner.co.Columns(table).Keys.Where(k => k.StartsWith("U_", StringComparison.OrdinalIgnoreCase)).ToList(), n => owner.Declared(table, n)));

        /// <summary>Lines that hold something: an untouched line is not saved.</summary>
        internal IEnumerable<Dictionary<string, object>> Filled => rows.Where(r => r.Values.Any(v => v != null && !(v is string s && s == "")));

        internal void Load(string keyColumn, object key, string orderColumn)
        {
            var r = owner.co.db.SelectRaw("SELECT * FROM [" + table + "] WHERE " + keyColumn + "=@p0 ORDER BY " + orderColumn, key);
            rows = new List<Dictionary<string, object>>();
            foreach (var rr in r.Rows)
            {
                var d = TableObject.NewRow();
                for (int i = 0; i < r.Columns.Count; i++) d[r.Columns[i]] = rr[i];
                rows.Add(d);
            }
            if (rows.Count == 0) rows.Add(TableObject.NewRow());
            current = 0;
        }
    }

    // ---------------------------------------------------------------- service contracts (OCTR/CTR1)

    public class ServiceContracts_Lines : LinesBase
    {
        internal ServiceContracts_Lines(TableObject o) : base(o, "CTR1") { }
        public string ItemCode { get => GetStr("ItemCode"); set => Set("ItemCode", value); }
        public string ItemName { get => GetStr("ItemName"); set => Set("ItemName", value); }
        public string ManufacturerSerialNum { get => GetStr("ManufSN"); set => Set("ManufSN", value); }
        public string InternalSerialNum { get => GetStr("InternalSN"); set => Set("InternalSN", value); }
        public int ItemGroup { get => Convert.ToInt32(Get("ItemGroup")); set => Set("ItemGroup", value); }
        public DateTime StartDate { get => GetDate("StartDate"); set => Set("StartDate", value); }
        public DateTime EndDate { get => GetDate("EndDate"); set => Set("EndDate", value); }
        public DateTime TerminationDate { get => GetDate("TermDate"); set => Set("TermDate", value); }
    }

    public class ServiceContracts : TableObject
    {
        public ServiceContracts_Lines Lines { get; private set; }
        internal ServiceContracts(Company co) : base(co, "OCTR", "ContractID") { Lines = new ServiceContracts_Lines(this); }

        public int ContractID => GetInt("ContractID");
        public string CustomerCode { get => GetStr("CstmrCode"); set => Set("CstmrCode", value); }
        public string CustomerName { get => GetStr("CstmrName"); set => Set("CstmrName", value); }
        public int ContactCode { get => GetInt("CntctCode"); set => Set("CntctCode", value); }
        public DateTime StartDate { get => GetDate("StartDate"); set => Set("StartDate", value); }
        public DateTime EndDate { get => GetDate("EndDate"); set => Set("EndDate", value); }
        public DateTime TerminationDate { get => GetDate("TermDate"); set => Set("TermDate", value); }
        public BoSvcContractStatus Status { get => StatusOf(GetStr("Status")); set => Set("Status", StatusChar(value)); }
        public BoContractTypes ContractType
        {
            get { var c = GetStr("CntrcType"); return c == "G" ? BoContractTypes.ct_ItemGroup : c == "C" ? BoContractTypes.ct_Customer : BoContractTypes.ct_SerialNumber; }
            set => Set("CntrcType", value == BoContractTypes.ct_ItemGroup ? "G" : value == BoContractTypes.ct_Customer ? "C" : "S");
        }
        public BoServiceTypes ServiceType { get => GetStr("SrvcType") == "W" ? BoServiceTypes.bst_Warranty : BoServiceTypes.bst_Regular; set => Set("SrvcType", value == BoServiceTypes.bst_Warranty ? "W" : "R"); }
        public string ContractTemplate { get => GetStr("CntrcTmplt"); set => Set("CntrcTmplt", value); }
        public int Owner { get => GetInt("Owner"); set => Set("Owner", value); }
        public string Remarks { get => GetStr("Remarks1"); set => Set("Remarks1", value); }
        public string Description { get => GetStr("Descriptio"); set => Set("Descriptio", value); }
        public int AttachmentEntry { get => GetInt("AtcEntry"); set => Set("AtcEntry", value); }

        public bool GetByKey(int ContractID)
        {
            if (!LoadRow(ContractID)) return false;
            Lines.Load("ContractID", ContractID, "Line");
            return true;
        }

        public int Add()
        {
            return Try(() =>
            {
                int id = co.NextKey("190", "OCTR", "ContractID");
                row["ContractID"] = id;
                Complete();
                WriteRow(row, "OCTR", true, null);
                WriteLines(id);
                co.SetNewObjectKey(id);
                loaded = true;
            });
        }

        public int Update()
        {
            if (!loaded) return co.SetError(-5002, "Aucun contrat chargé");
            return Try(() =>
            {
                Complete();
                WriteRow(row, "OCTR", false, "ContractID=@w0", ContractID);
                WriteLines(ContractID);
            });
        }

        /// <summary>Writes the contract and its lines to an XML file, as the data API saves an object.</summary>
        public void SaveToFile(string FileName)
        {
            // In this stub the elements are named after table columns such as CstmrCode or
            // Descriptio, not after the object's properties, and no AdmInfo element is written,
            // unlike the XML the data API saves.
            var x = new System.Xml.Linq.XElement("BOM", new System.Xml.Linq.XElement("BO",
                new System.Xml.Linq.XElement("ServiceContracts", new System.Xml.Linq.XElement("row", row.Select(kv => new System.Xml.Linq.XElement(kv.Key, SqlEngine.ToDb(kv.Value) is DBNull ? "" : SqlEngine.ToDb(kv.Value))))),
                new System.Xml.Linq.XElement("ServiceContract_Lines", Lines.rows.Select(r => new System.Xml.Linq.XElement("row", r.Select(kv => new System.Xml.Linq.XElement(kv.Key, SqlEngine.ToDb(kv.Value) is DBNull ? "" : SqlEngine.ToDb(kv.Value))))))));
            x.Save(FileName);
        }

        // The customer name follows the code; the end date defaults the lines'.
        void Complete()
        {
            if (CustomerCode == "") throw new COMException("Code client manquant");
            var name = co.db.Scalar("SELECT CardName FROM OCRD WHERE CardCode=@p0", CustomerCode);
            if (name == null) throw new COMException("Client inexistant : " + CustomerCode);
            row["CstmrName"] = name;
            if (!row.ContainsKey("Status") || row["Status"] == null) row["Status"] = "A";
            if (!row.ContainsKey("CntrcType") || row["CntrcType"] == null) row["CntrcType"] = "S";
            if (!row.ContainsKey("SrvcType") || row["SrvcType"] == null) row["SrvcType"] = "R";
        }

        // Lines are rewritten whole. A serial-number line takes its card (InsID, item name,
        // manufacturer serial) from OINS by item code and internal serial; other lines hold no card.
        void WriteLines(int id)
        {
            co.db.Exec("DELETE FROM CTR1 WHERE ContractID=@p0", id);
            int line = 1;
            foreach (var l in Lines.Filled.ToList())
            {
                var v = new Dictionary<string, object>(l, StringComparer.OrdinalIgnoreCase) { ["ContractID"] = id, ["Line"] = line++ };
                string item = Convert.ToString(l.TryGetValue("ItemCode", out var ic) ? ic : null);
                string sn = Convert.ToString(l.TryGetValue("InternalSN", out var isn) ? isn : null);
                if (ContractType == BoContractTypes.ct_SerialNumber && !string.IsNullOrEmpty(sn))
                {
                    var card = co.db.Select("SELECT insID, itemName, manufSN FROM OINS WHERE itemCode=@p0 AND internalSN=@p1 ORDER BY insID DESC", item, sn);
                    if (card.Rows.Count == 0) throw new COMException("Fiche d'équipement introuvable : " + item + " / " + sn);
                    v["InsID"] = card.Rows[0][0];
                    if (string.IsNullOrEmpty(Convert.ToString(v.TryGetValue("ItemName", out var n) ? n : null))) v["ItemName"] = card.Rows[0][1];
                    if (string.IsNullOrEmpty(Convert.ToString(v.TryGetValue("ManufSN", out var m) ? m : null))) v["ManufSN"] = card.Rows[0][2];
                }
                else v["InsID"] = null;
                if (!v.ContainsKey("StartDate") || v["StartDate"] == null) v["StartDate"] = row.TryGetValue("StartDate", out var sd) ? sd : null;
                if (!v.ContainsKey("EndDate") || v["EndDate"] == null) v["EndDate"] = row.TryGetValue("EndDate", out var ed) ? ed : null;
                WriteRow(v, "CTR1", true, null);
            }
        }
    }

    // ---------------------------------------------------------------- equipment cards (OINS)

    public class CustomerEquipmentCards : TableObject
    {
        internal CustomerEquipmentCards(Company co) : base(co, "OINS", "insID") { }

        public int EquipmentCardNum => GetInt("insID");
        public string CustomerCode { get => GetStr("customer"); set => Set("customer", value); }
        public string CustomerName { get => GetStr("custmrName"); set => Set("custmrName", value); }
        public string ItemCode { get => GetStr("itemCode"); set => Set("itemCode", value); }
        public string ItemDescription { get => GetStr("itemName"); set => Set("itemName", value); }
        public string InternalSerialNum { get => GetStr("internalSN"); set => Set("internalSN", value); }
        public string ManufacturerSerialNum { get => GetStr("manufSN"); set => Set("manufSN", value); }
        public string InstallLocation { get => GetStr("instLction"); set => Set("instLction", value); }
        public string Street { get => GetStr("street"); set => Set("street", value); }
        public string Block { get => GetStr("block"); set => Set("block", value); }
        public string County { get => GetStr("county"); set => Set("county", value); }
        public string ZipCode { get => GetStr("zip"); set => Set("zip", value); }
        public string City { get => GetStr("city"); set => Set("city", value); }
        public string CountryCode { get => GetStr("country"); set => Set("country", value); }
        public string StateCode { get => GetStr("state"); set => Set("state", value); }
        public string ReplaceSN { get => GetStr("replaceSN"); set => Set("replaceSN", value); }
        public string ReplacedBySN { get => GetStr("replacedBy"); set => Set("replacedBy", value); }
        public int AttachmentEntry { get => GetInt("AtcEntry"); set => Set("AtcEntry", value); }
        public BoSerialNumberStatus StatusOfSerialNumber
        {
            get { var c = GetStr("status"); return c == "R" ? BoSerialNumberStatus.sns_Returned : c == "T" ? BoSerialNumberStatus.sns_Terminated : c == "L" ? BoSerialNumberStatus.sns_Loaned : c == "I" ? BoSerialNumberStatus.sns_InLab : BoSerialNumberStatus.sns_Active; }
            set => Set("status", "ARTLI".Substring((int)value, 1));
        }

        public bool GetByKey(int EquipmentCardNum) => LoadRow(EquipmentCardNum);

        public int Add()
        {
            return Try(() =>
            {
                int id = co.NextKey("176", "OINS", "insID");
                row["insID"] = id;
                Complete();
                WriteRow(row, "OINS", true, null);
                co.SetNewObjectKey(id);
                loaded = true;
            });
        }

        public int Update()
        {
            if (!loaded) return co.SetError(-5002, "Aucune fiche d'équipement chargée");
            return Try(() => { Complete(); WriteRow(row, "OINS", false, "insID=@w0", EquipmentCardNum); });
        }

        void Complete()
        {
            if (CustomerCode == "") { row["custmrName"] = ""; return; }
            var name = co.db.Scalar("SELECT CardName FROM OCRD WHERE CardCode=@p0", CustomerCode);
            if (name == null) throw new COMException("Client inexistant : " + CustomerCode);
            row["custmrName"] = name;
            if (!row.ContainsKey("status") || row["status"] == null) row["status"] = "A";
        }
    }
}

namespace SAPbobsCOM
{
    // ---------------------------------------------------------------- marketing documents

    public interface IDocument_Lines
    {
        int LineNum { get; }
        string ItemCode { get; set; }
        string ItemDescription { get; set; }
        double Quantity { get; set; }
        double UnitPrice { get; set; }
        double Price { get; set; }
        string VatGroup { get; set; }
        double LineTotal { get; }
        BoStatus LineStatus { get; }
    }

    public class Document_Lines : LinesBase, IDocument_Lines
    {
        internal Document_Lines(TableObject o, string table) : base(o, table) { }
        public int LineNum => Convert.ToInt32(Get("LineNum"));
        public string ItemCode { get => GetStr("ItemCode"); set => Set("ItemCode", value); }
        public string ItemDescription { get => GetStr("Dscription"); set => Set("Dscription", value); }
        public double Quantity { get => Convert.ToDouble(Get("Quantity")); set => Set("Quantity", value); }
        /// <summary>
        /// UnitPrice and Price read and write the same Price column in this stub. In the data API,
        /// UnitPrice is the price before the line discount and Price the price after it, so the two
        /// differ once a discount applies.
        /// </summary>
        public double UnitPrice { get => Convert.ToDouble(Get("Price")); set => Set("Price", value); }
        public double Price { get => Convert.ToDouble(Get("Price")); set => Set("Price", value); }
        public string VatGroup { get => GetStr("VatGroup"); set => Set("VatGroup", value); }
        /// <summary>
        /// LineTotal is read-only here and is only ever computed as quantity times price. The data
        /// API also lets a caller set LineTotal.
        /// </summary>
        public double LineTotal => Convert.ToDouble(Get("LineTotal"));
        public BoStatus LineStatus => GetStr("LineStatus") == "C" ? BoStatus.bost_Close : BoStatus.bost_Open;
    }

    public interface IDocuments
    {
        int DocEntry { get; }
        int DocNum { get; set; }
        string CardCode { get; set; }
        string CardName { get; set; }
        DateTime DocDate { get; set; }
        DateTime DocDueDate { get; set; }
        DateTime TaxDate { get; set; }
        int Series { get; set; }
        string Address2 { get; set; }
        string ShipToCode { get; set; }
        string NumAtCard { get; set; }
        string BPChannelCode { get; set; }
        string Comments { get; set; }
        BoStatus DocumentStatus { get; }
        double DocTotal { get; }
        BoObjectTypes DocObjectCode { get; set; }
    }

    public class DocumentsBrowser
    {
        readonly Documents doc;
        internal DocumentsBrowser(Documents doc) { this.doc = doc; }
        /// <summary>
        /// Index is ignored and the first Documents row of the XML is always read, whereas the data
        /// API reads the object at that position.
        /// </summary>
        public void ReadXml(string XmlString, int Index) => doc.ReadXml(XmlString);
    }

    public class Documents : TableObject, IDocuments
    {
        internal static readonly Dictionary<BoObjectTypes, string> Tables = new Dictionary<BoObjectTypes, string>
        {
            { BoObjectTypes.oQuotations, "OQUT" }, { BoObjectTypes.oOrders, "ORDR" }, { BoObjectTypes.oDeliveryNotes, "ODLN" }, { BoObjectTypes.oReturns, "ORDN" },
            { BoObjectTypes.oInvoices, "OINV" }, { BoObjectTypes.oCreditNotes, "ORIN" }, { BoObjectTypes.oDrafts, "ODRF" },
            { BoObjectTypes.oPurchaseDeliveryNotes, "OPDN" }, { BoObjectTypes.oPurchaseInvoices, "OPCH" }
        };
        readonly BoObjectTypes type;
        public Document_Lines Lines { get; private set; }
        internal Documents(Company co, BoObjectTypes type) : base(co, Tables[type], "DocEntry")
        {
            this.type = type;
            Lines = new Document_Lines(this, LineTable);
        }
        internal string LineTable => table.Substring(1) + "1";

        public int DocEntry => GetInt("DocEntry");
        public int DocNum { get => GetInt("DocNum"); set => Set("DocNum", value); }
        public string CardCode { get => GetStr("CardCode"); set => Set("CardCode", value); }
        public string CardName { get => GetStr("CardName"); set => Set("CardName", value); }
        public DateTime DocDate { get => GetDate("DocDate"); set => Set("DocDate", value); }
        public DateTime DocDueDate { get => GetDate("DocDueDate"); set => Set("DocDueDate", value); }
        public DateTime TaxDate { get => GetDate("TaxDate"); set => Set("TaxDate", value); }
        public int Series { get => GetInt("Series"); set => Set("Series", value); }
        public string Address2 { get => GetStr("Address2"); set => Set("Address2", value); }
        public string ShipToCode { get => GetStr("ShipToCode"); set => Set("ShipToCode", value); }
        public int SalesPersonCode { get => GetInt("SlpCode"); set => Set("SlpCode", value); }
        public int PaymentGroupCode { get => GetInt("GroupNum"); set => Set("GroupNum", value); }
        public string PaymentMethod { get => GetStr("PeyMethod"); set => Set("PeyMethod", value); }
        public string NumAtCard { get => GetStr("NumAtCard"); set => Set("NumAtCard", value); }
        public string BPChannelCode { get => GetStr("BPChCode"); set => Set("BPChCode", value); }
        public string Comments { get => GetStr("Comments"); set => Set("Comments", value); }
        public BoStatus DocumentStatus => GetStr("DocStatus") == "C" ? BoStatus.bost_Close : BoStatus.bost_Open;
        public double DocTotal => Convert.ToDouble(Get("DocTotal"));
        public BoObjectTypes DocObjectCode { get => row.TryGetValue("ObjType", out var o) && o != null ? (BoObjectTypes)Convert.ToInt32(o) : type; set => Set("ObjType", (int)value); }
        public DocumentsBrowser Browser => new DocumentsBrowser(this);

        public bool GetByKey(int DocEntry)
        {
            if (!LoadRow(DocEntry)) return false;
            Lines.Load("DocEntry", DocEntry, "LineNum");
            return true;
        }

        public int Add()
        {
            return Try(() =>
            {
                int entry = co.NextKey(((int)type).ToString(), table, "DocEntry");
                row["DocEntry"] = entry;
                // DocNum is the table's highest DocNum plus one, whatever Series holds, while the
                // data API takes the next number of the document's numbering series.
                row["DocNum"] = Convert.ToInt32(co.db.Scalar("SELECT IFNULL(MAX(DocNum),0)+1 FROM [" + table + "]"));
                if (!row.ContainsKey("DocStatus") || row["DocStatus"] == null) row["DocStatus"] = "O";
                Complete();
                WriteRow(row, table, true, null);
                WriteLines(entry);
                co.SetNewObjectKey(entry);
                loaded = true;
            });
        }

        public int Update()
        {
            if (!loaded) return co.SetError(-5002, "Aucun document chargé");
            return Try(() => { Complete(); WriteRow(row, table, false, "DocEntry=@w0", DocEntry); WriteLines(DocEntry); });
        }

        public int Close()
        {
            if (!loaded) return co.SetError(-5002, "Aucun document chargé");
            return Try(() => { row["DocStatus"] = "C"; co.db.Exec("UPDATE [" + table + "] SET DocStatus='C' WHERE DocEntry=@p0", DocEntry); co.db.Exec("UPDATE [" + LineTable + "] SET LineStatus='C' WHERE DocEntry=@p0", DocEntry); });
        }

        void Complete()
        {
            var name = co.db.Scalar("SELECT CardName FROM OCRD WHERE CardCode=@p0", CardCode);
            if (name == null) throw new COMException("Code client inexistant : " + CardCode);
            row["CardName"] = name;
            // DocTotal here is the plain sum of quantity times price, for example 2 × 10 plus 1 ×
            // 5 gives 25. VatGroup, discounts and rounding play no part, whereas the data API's
            // DocTotal includes tax.
            double total = 0;
            foreach (var l in Lines.Filled)
            {
                // A line without description takes its item's name.
                if (string.IsNullOrEmpty(Convert.ToString(l.TryGetValue("Dscription", out var d) ? d : null)))
                    l["Dscription"] = co.db.Scalar("SELECT ItemName FROM OITM WHERE ItemCode=@p0", Convert.ToString(l.TryGetValue("ItemCode", out var ic) ? ic : null));
                double q = l.TryGetValue("Quantity", out var qv) && qv != null && !(qv is DBNull) ? Convert.ToDouble(qv) : 1;
                double p = l.TryGetValue("Price", out var pv) && pv != null && !(pv is DBNull) ? Convert.ToDouble(pv) : 0;
                l["Quantity"] = q; l["LineTotal"] = q * p; total += q * p;
            }
            row["DocTotal"] = total;
        }

        void WriteLines(int entry)
        {
            co.db.Exec("DELETE FROM [" + LineTable + "] WHERE DocEntry=@p0", entry);
            int n = 0;
            foreach (var l in Lines.Filled.ToList())
            {
                // Lines are renumbered from 0 on every save, so removing a line shifts the LineNum
                // of each line after it. The data API keeps a line's LineNum once the document
                // exists.
                var v = new Dictionary<string, object>(l, StringComparer.OrdinalIgnoreCase) { ["DocEntry"] = entry, ["LineNum"] = n++ };
                if (!v.ContainsKey("LineStatus") || v["LineStatus"] == null) v["LineStatus"] = "O";
                WriteRow(v, LineTable, true, null);
            }
        }

        /// <summary>The document as the data API exports it: BOM/BO with AdmInfo, Documents and
        /// Document_Lines rows, one element a property.</summary>
        public string GetAsXML()
        {
            // Only the properties declared in IDocuments and IDocument_Lines are exported, plus
            // user fields. DocumentSubType, WareHouseUpdateType and NumberOfInstallments are
            // written as fixed values whatever the document holds, unlike the data API, which
            // exports the object's actual values.
            var props = typeof(IDocuments).GetProperties();
            var lineProps = typeof(IDocument_Lines).GetProperties();
            var bo = new System.Xml.Linq.XElement("BO",
                new System.Xml.Linq.XElement("AdmInfo", new System.Xml.Linq.XElement("Object", (int)type)),
                new System.Xml.Linq.XElement("Documents", new System.Xml.Linq.XElement("row",
                    props.Select(p => new System.Xml.Linq.XElement(p.Name, XmlValue(p.GetValue(this)))),
                    new System.Xml.Linq.XElement("DocumentSubType", "bod_None"), new System.Xml.Linq.XElement("WareHouseUpdateType", "dwh_No"),
                    new System.Xml.Linq.XElement("NumberOfInstallments", 1),
                    UserFieldsXml(row, table))),
                new System.Xml.Linq.XElement("Document_Lines", Enumerable.Range(0, Lines.Count).Select(i =>
                {
                    Lines.SetCurrentLine(i);
                    return new System.Xml.Linq.XElement("row", lineProps.Select(p => new System.Xml.Linq.XElement(p.Name, XmlValue(p.GetValue(Lines)))), UserFieldsXml(Lines.Row, LineTable));
                }).ToList()));
            return new System.Xml.Linq.XElement("BOM", bo).ToString();
        }

        IEnumerable<System.Xml.Linq.XElement> UserFieldsXml(Dictionary<string, object> r, string t) =>
            co.Columns(t).Keys.Where(k => k.StartsWith("U_", StringComparison.OrdinalIgnoreCase))
              .Select(k => new System.Xml.Linq.XElement(k, XmlValue(r.TryGetValue(k, out var v) ? v : null)));

        static string XmlValue(object v)
        {
            var d = SqlEngine.ToDb(v);
            if (d is DBNull) return "";
            if (d is double x) return x.ToString(CultureInfo.InvariantCulture);
            return Convert.ToString(d, CultureInfo.InvariantCulture);
        }

        /// <summary>Fills a new document from such an XML: writable properties, user fields, lines.</summary>
        internal void ReadXml(string xml)
        {
            var x = System.Xml.Linq.XElement.Parse(xml);
            var head = x.Descendants("Documents").Elements("row").FirstOrDefault();
            row = NewRow();
            if (head != null) Fill(row, head, typeof(IDocuments), table);
            Lines = new Document_Lines(this, LineTable);
            Lines.rows.Clear();
            foreach (var l in x.Descendants("Document_Lines").Elements("row"))
            {
                var r = NewRow(); Fill(r, l, typeof(IDocument_Lines), LineTable); Lines.rows.Add(r);
            }
            if (Lines.rows.Count == 0) Lines.rows.Add(NewRow());
            Lines.current = 0;
            loaded = false;
        }

        void Fill(Dictionary<string, object> r, System.Xml.Linq.XElement e, Type iface, string t)
        {
            var cols = co.Columns(t);
            foreach (var el in e.Elements())
            {
                string name = el.Name.LocalName;
                if (name.StartsWith("U_", StringComparison.OrdinalIgnoreCase)) { if (cols.ContainsKey(name) && el.Value != "") r[name] = el.Value; continue; }
                var p = iface.GetProperty(name);
                if (p == null || !p.CanWrite || el.Value == "") continue;
                object v = p.PropertyType == typeof(DateTime) ? (object)SqlEngine.ParseDate(el.Value) :
                           p.PropertyType == typeof(double) ? (object)double.Parse(el.Value, CultureInfo.InvariantCulture) :
                           p.PropertyType == typeof(int) ? (object)int.Parse(el.Value, CultureInfo.InvariantCulture) :
                           p.PropertyType.IsEnum ? Enum.Parse(p.PropertyType, el.Value) : el.Value;
                if (iface == typeof(IDocuments)) { var saved = row; row = r; p.SetValue(this, v); row = saved; }
                else { var keep = Lines.rows; Lines.rows = new List<Dictionary<string, object>> { r }; Lines.current = 0; p.SetValue(Lines, v); Lines.rows = keep; }
            }
        }
    }

    // ---------------------------------------------------------------- partners, activities, calls, templates

    public class BPBankAccounts
    {
        readonly BusinessPartners bp;
        List<Dictionary<string, object>> rows;
        int current;
        internal BPBankAccounts(BusinessPartners bp)
        {
            this.bp = bp;
            var r = bp.co.db.Select("SELECT * FROM OCRB WHERE CardCode=@p0 ORDER BY AbsEntry", bp.CardCode);
            rows = r.Rows.Select(x => { var d = TableObject.NewRow(); for (int i = 0; i < r.Columns.Count; i++) d[r.Columns[i]] = x[i]; return d; }).ToList();
        }
        public int Count => rows.Count;
        public void SetCurrentLine(int LineNum) { current = LineNum; }
        public int InternalKey => Convert.ToInt32(rows[current]["AbsEntry"]);
        public string MandateID { get => Convert.ToString(rows[current]["MandateID"]); set => rows[current]["MandateID"] = value; }
        internal void Save() { foreach (var r in rows) bp.co.db.Exec("UPDATE OCRB SET MandateID=@p0 WHERE AbsEntry=@p1", r["MandateID"], r["AbsEntry"]); }
    }

    public class BusinessPartners : TableObject
    {
        BPBankAccounts banks;
        internal BusinessPartners(Company co) : base(co, "OCRD", "CardCode") { }
        public string CardCode { get => GetStr("CardCode"); set => Set("CardCode", value); }
        public string CardName { get => GetStr("CardName"); set => Set("CardName", value); }
        public BPBankAccounts BPBankAccounts => banks ?? (banks = new BPBankAccounts(this));
        public bool GetByKey(string CardCode) { banks = null; return LoadRow(CardCode); }
        public int Update()
        {
            if (!loaded) return co.SetError(-5002, "Aucun partenaire chargé");
            return Try(() => { WriteRow(row, "OCRD", false, "CardCode=@w0", CardCode); banks?.Save(); });
        }
    }

    /// <summary>Activities (OCLG), which the data API calls Contacts.</summary>
    public class Contacts : TableObject
    {
        internal Contacts(Company co) : base(co, "OCLG", "ClgCode") { }
        public int ContactCode => GetInt("ClgCode");
        public bool GetByKey(int ContactCode) => LoadRow(ContactCode);
        public int Update()
        {
            if (!loaded) return co.SetError(-5002, "Aucune activité chargée");
            return Try(() => WriteRow(row, "OCLG", false, "ClgCode=@w0", ContactCode));
        }
    }

    public class ServiceCalls : TableObject
    {
        internal ServiceCalls(Company co) : base(co, "OSCL", "callID") { }
        public int ServiceCallID => GetInt("callID");
        public string CustomerCode { get => GetStr("customer"); set => Set("customer", value); }
        public int ContactCode { get => GetInt("contctCode"); set => Set("contctCode", value); }
        public string ItemCode { get => GetStr("itemCode"); set => Set("itemCode", value); }
        public string InternalSerialNum { get => GetStr("internalSN"); set => Set("internalSN", value); }
        public string ManufacturerSerialNum { get => GetStr("manufSN"); set => Set("manufSN", value); }
        public int ContractID { get => GetInt("contractID"); set => Set("contractID", value); }
        public int Status { get => GetInt("status"); set => Set("status", value); }
        public bool GetByKey(int ServiceCallID) => LoadRow(ServiceCallID);
        public int Update()
        {
            if (!loaded) return co.SetError(-5002, "Aucun appel de service chargé");
            return Try(() => WriteRow(row, "OSCL", false, "callID=@w0", ServiceCallID));
        }
    }

    public class ContractTemplates : TableObject
    {
        internal ContractTemplates(Company co) : base(co, "OCTT", "TmpltName") { }
        public string TemplateName => GetStr("TmpltName");
        public bool GetByKey(string TemplateName) => LoadRow(TemplateName);
    }

    // ---------------------------------------------------------------- attachments (OATC/ATC1)

    public class Attachments2_Lines : LinesBase
    {
        internal Attachments2_Lines(TableObject o) : base(o, "ATC1") { }
        public string SourcePath { get => GetStr("srcPath"); set => Set("srcPath", value); }
        public string FileName { get => GetStr("FileName"); set => Set("FileName", value); }
        public string FileExtension { get => GetStr("FileExt"); set => Set("FileExt", value); }
        public BoYesNoEnum Override { get => GetStr("Override") == "Y" ? BoYesNoEnum.tYES : BoYesNoEnum.tNO; set => Set("Override", value == BoYesNoEnum.tYES ? "Y" : "N"); }
    }

    public class Attachments2 : TableObject
    {
        public Attachments2_Lines Lines { get; private set; }
        internal Attachments2(Company co) : base(co, "OATC", "AbsEntry") { Lines = new Attachments2_Lines(this); }
        public int AbsoluteEntry => GetInt("AbsEntry");

        public bool GetByKey(int AbsoluteEntry)
        {
            if (!LoadRow(AbsoluteEntry)) return false;
            Lines.Load("AbsEntry", AbsoluteEntry, "Line");
            return true;
        }

        public int Add()
        {
            return Try(() =>
            {
                int id = co.NextKey("221", "OATC", "AbsEntry");
                row["AbsEntry"] = id;
                WriteRow(row, "OATC", true, null);
                WriteLines(id);
                co.SetNewObjectKey(id);
                loaded = true;
            });
        }

        public int Update()
        {
            if (!loaded) return co.SetError(-5002, "Aucune pièce jointe chargée");
            return Try(() => WriteLines(AbsoluteEntry));
        }

        // Each line's file is copied from its source folder into the company's attachment folder.
        void WriteLines(int id)
        {
            string target = co.AttachMentPath;
            co.db.Exec("DELETE FROM ATC1 WHERE AbsEntry=@p0", id);
            int line = 1;
            foreach (var l in Lines.Filled.ToList())
            {
                string name = Convert.ToString(l["FileName"]) + "." + Convert.ToString(l.TryGetValue("FileExt", out var e) ? e : "");
                string src = System.IO.Path.Combine(Convert.ToString(l.TryGetValue("srcPath", out var s) ? s : "").Replace('\\', System.IO.Path.DirectorySeparatorChar), name);
                string dst = System.IO.Path.Combine(target.Replace('\\', System.IO.Path.DirectorySeparatorChar), name);
                bool over = Convert.ToString(l.TryGetValue("Override", out var o) ? o : "") == "Y";
                if (!string.Equals(System.IO.Path.GetFullPath(src), System.IO.Path.GetFullPath(dst)))
                {
                    if (!System.IO.File.Exists(src)) throw new COMException("Fichier source introuvable : " + src);
                    if (System.IO.File.Exists(dst) && !over) throw new COMException("Le fichier existe déjà dans le dossier des pièces jointes : " + dst);
                    System.IO.File.Copy(src, dst, true);
                }
                var v = new Dictionary<string, object>(l, StringComparer.OrdinalIgnoreCase) { ["AbsEntry"] = id, ["Line"] = line++, ["trgtPath"] = target, ["Date"] = DateTime.Today };
                WriteRow(v, "ATC1", true, null);
            }
        }
    }

    // ---------------------------------------------------------------- user tables and fields

    public interface IUserTable
    {
        string Code { get; set; }
        string Name { get; set; }
        UserFields UserFields { get; }
        bool GetByKey(string Code);
        int Add();
        int Update();
        int Remove();
    }

    public class UserTable : TableObject, IUserTable
    {
        internal UserTable(Company co, string name) : base(co, "@" + name.TrimStart('@'), "Code") { }
        public string TableName => table.Substring(1);
        public string Code { get => GetStr("Code"); set => Set("Code", value); }
        public string Name { get => GetStr("Name"); set => Set("Name", value); }
        string loadedCode;
        public bool GetByKey(string Code) { bool ok = LoadRow(Code); loadedCode = ok ? this.Code : null; return ok; }
        public int Add()
        {
            return Try(() =>
            {
                if (co.db.Scalar("SELECT 1 FROM [" + table + "] WHERE Code=@p0", Code) != null) throw new COMException("Cette entrée existe déjà dans la table " + table + " : " + Code);
                WriteRow(row, table, true, null);
                loadedCode = Code; loaded = true;
            });
        }
        public int Update()
        {
            if (!loaded) return co.SetError(-5002, "Aucune ligne chargée dans " + table);
            return Try(() => WriteRow(row, table, false, "Code=@w0", loadedCode));
        }
        public int Remove()
        {
            if (!loaded) return co.SetError(-5002, "Aucune ligne chargée dans " + table);
            return Try(() => { co.db.Exec("DELETE FROM [" + table + "] WHERE Code=@p0", loadedCode); loaded = false; });
        }
    }

    public class UserTables
    {
        readonly Company co;
        internal UserTables(Company co) { this.co = co; }
        public UserTable this[object Index]
        {
            get
            {
            string name = Convert.ToString(Index);
            if (co.db.Scalar("SELECT 1 FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", "@" + name.TrimStart('@')) == null)
                throw new COMException("Table utilisateur introuvable : " + name);
            // The same table object is handed out each time, as the data API does: a row found
            // through one reference is the row read through the next.
            if (!co.userTables.TryGetValue(name, out var t)) co.userTables[name] = t = new UserTable(co, name);
            return t;
            }
        }
    }

    public class ValidValuesMD
    {
        internal readonly List<string[]> values = new List<string[]> { new string[] { "", "" } };
        public string Value { get => values[values.Count - 1][0]; set => values[values.Count - 1][0] = value; }
        public string Description { get => values[values.Count - 1][1]; set => values[values.Count - 1][1] = value; }
        public int Count => values.Count;
        public void Add() => values.Add(new string[] { "", "" });
    }

    /// <summary>User field metadata: Add records the field in CUFD (and UFD1) and adds its U_ column.</summary>
    public class UserFieldsMD
    {
        readonly Company co;
        internal UserFieldsMD(Company co) { this.co = co; }
        public string TableName { get; set; } = "";
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public BoFieldTypes Type { get; set; }
        public int Size { get; set; }
        public int EditSize { get; set; }
        public string LinkedTable { get; set; } = "";
        public string DefaultValue { get; set; } = "";
        public ValidValuesMD ValidValues { get; } = new ValidValuesMD();

        public int Add()
        {
            try
            {
                string t = TableName.StartsWith("@") ? TableName : TableName.ToUpperInvariant();
                if (co.db.Scalar("SELECT 1 FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", t) == null)
                    return co.SetError(-1120, "Table introuvable : " + TableName);
                if (co.db.Scalar("SELECT 1 FROM CUFD WHERE TableID=@p0 AND AliasID=@p1", t, Name) != null || co.Columns(t).ContainsKey("U_" + Name))
                    return co.SetError(-2035, "Le champ U_" + Name + " existe déjà dans la table " + TableName);
                if (!string.IsNullOrEmpty(LinkedTable) && co.db.Scalar("SELECT 1 FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", "@" + LinkedTable) == null)
                    return co.SetError(-1120, "Table liée introuvable : @" + LinkedTable);
                string sqlType = Type == BoFieldTypes.db_Date ? "DATETEXT" : Type == BoFieldTypes.db_Numeric ? "INTEGER" : Type == BoFieldTypes.db_Float ? "NUMERIC" :
                                 Type == BoFieldTypes.db_Memo ? "NTEXT COLLATE NOCASE" : "NVARCHAR(" + Math.Max(Size, EditSize == 0 ? 10 : EditSize) + ") COLLATE NOCASE";
                int fieldId = Convert.ToInt32(co.db.Scalar("SELECT IFNULL(MAX(FieldID),-1)+1 FROM CUFD WHERE TableID=@p0", t));
                string dflt = DefaultValue == "" ? "" : " DEFAULT '" + DefaultValue.Replace("'", "''") + "'";
                co.db.Exec("ALTER TABLE [" + t + "] ADD COLUMN [U_" + Name + "] " + sqlType + dflt);
                co.db.Exec("INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize, Dflt, RTable) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7)",
                    t, fieldId, Name, Description, "AMNDB".Substring((int)Type, 1), Math.Max(Size, EditSize), DefaultValue, LinkedTable);
                int idx = 0;
                foreach (var v in ValidValues.values.Where(v => v[0] != ""))
                    co.db.Exec("INSERT INTO UFD1 (TableID, FieldID, IndexID, FldValue, Descr) VALUES (@p0,@p1,@p2,@p3,@p4)", t, fieldId, idx++, v[0], v[1]);
                co.ForgetColumns(t);
                co.ClearError();
                return 0;
            }
            catch (Exception ex) { return co.SetError(-1, ex.Message); }
        }
    }
}
