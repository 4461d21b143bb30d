// Stand-in for the ERP's data API (SAPbobsCOM): the company, its recordsets and fields, on the
// SQLite company file of SqlEngine. Only the members the add-on calls.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

namespace SAPbobsCOM
{
    public enum BoObjectTypes
    {
        oBusinessPartners = 2, oInvoices = 13, oCreditNotes = 14, oDeliveryNotes = 15, oReturns = 16, oOrders = 17,
        oPurchaseInvoices = 18, oPurchaseDeliveryNotes = 20, oQuotations = 23, oContacts = 33, oDrafts = 112,
        oUserFields = 152, oContractTemplates = 170, oCustomerEquipmentCards = 176, oServiceContracts = 190,
        oServiceCalls = 191, oAttachments2 = 221, BoRecordset = 300
    }
    public enum BoFieldTypes { db_Alpha = 0, db_Memo = 1, db_Numeric = 2, db_Date = 3, db_Float = 4 }
    public enum BoWfTransOpt { wf_RollBack = 0, wf_Commit = 1 }
    public enum BoYesNoEnum { tNO = 0, tYES = 1 }
    public enum BoStatus { bost_Open = 0, bost_Close = 1, bost_Paid = 2, bost_Delivered = 3 }
    public enum BoSvcContractStatus { scs_Approved = 0, scs_Frozen = 1, scs_Draft = 2, scs_Terminated = 3 }
    public enum BoServiceTypes { bst_Regular = 0, bst_Warranty = 1 }
    public enum BoContractTypes { ct_Customer = 0, ct_ItemGroup = 1, ct_SerialNumber = 2 }
    public enum BoSerialNumberStatus { sns_Active = 0, sns_Returned = 1, sns_Terminated = 2, sns_Loaned = 3, sns_InLab = 4 }

    public class Company
    {
        internal SqlEngine db;
        int lastErrorCode;
        string lastErrorDescription = "";
        string newObjectKey = "";
        internal readonly Dictionary<string, UserTable> userTables = new Dictionary<string, UserTable>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, Dictionary<string, string>> columns = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);

        public string CompanyDB { get; set; }
        public string UserName { get; set; } = "";
        public int XmlExportType { get; set; }
        public bool XMLAsString { get; set; }

        /// <summary>Opens the company file named by CompanyDB; 0 when connected.</summary>
        public int Connect()
        {
            try
            {
                if (!System.IO.File.Exists(CompanyDB)) return SetError(-8037, "Base de données de la société introuvable : " + CompanyDB);
                db = new SqlEngine(CompanyDB);
                // An empty UserName takes the first user of OUSR, and no password is asked for or
                // checked, whereas the data API's Connect needs a valid user name and password.
                if (UserName == "") UserName = Convert.ToString(db.Scalar("SELECT USER_CODE FROM OUSR ORDER BY USERID LIMIT 1") ?? "manager");
                return 0;
            }
            catch (Exception ex) { return SetError(-1, ex.Message); }
        }

        public SqlEngine Engine => db;
        public bool Connected => db != null;
        public string CompanyName => Convert.ToString(db.Scalar("SELECT CompnyName FROM OADM LIMIT 1"));
        public string AttachMentPath => Convert.ToString(db.Scalar("SELECT AttachPath FROM OADP LIMIT 1"));

        public object GetBusinessObject(BoObjectTypes Object)
        {
            switch (Object)
            {
                case BoObjectTypes.BoRecordset: return new Recordset(this);
                case BoObjectTypes.oServiceContracts: return new ServiceContracts(this);
                case BoObjectTypes.oCustomerEquipmentCards: return new CustomerEquipmentCards(this);
                case BoObjectTypes.oUserFields: return new UserFieldsMD(this);
                case BoObjectTypes.oBusinessPartners: return new BusinessPartners(this);
                case BoObjectTypes.oContractTemplates: return new ContractTemplates(this);
                case BoObjectTypes.oContacts: return new Contacts(this);
                case BoObjectTypes.oServiceCalls: return new ServiceCalls(this);
                case BoObjectTypes.oAttachments2: return new Attachments2(this);
                default:
                    if (Documents.Tables.ContainsKey(Object)) return new Documents(this, Object);
                    // Object types not handled above throw a COMException here, whereas the data
                    // API gives a business object for each of its object types.
                    throw new COMException("Type d'objet non géré : " + Object);
            }
        }

        public UserTables UserTables => new UserTables(this);

        public void GetLastError(out int errCode, out string errMsg) { errCode = lastErrorCode; errMsg = lastErrorDescription; }
        public string GetLastErrorDescription() => lastErrorDescription;
        public int GetLastErrorCode() => lastErrorCode;
        public string GetNewObjectKey() => newObjectKey;

        public bool InTransaction => db.Transaction != null;
        public void StartTransaction()
        {
            if (db.Transaction != null) throw new COMException("Une transaction est déjà en cours");
            db.Transaction = db.Connection.BeginTransaction();
        }
        public void EndTransaction(BoWfTransOpt endType)
        {
            if (db.Transaction == null) throw new COMException("Aucune transaction en cours");
            var t = db.Transaction; db.Transaction = null;
            if (endType == BoWfTransOpt.wf_Commit) t.Commit(); else t.Rollback();
            columns.Clear();
        }

        internal int SetError(int code, string message) { lastErrorCode = code; lastErrorDescription = message ?? ""; return code; }
        internal void ClearError() { lastErrorCode = 0; lastErrorDescription = ""; }
        internal void SetNewObjectKey(object key) { newObjectKey = Convert.ToString(key, CultureInfo.InvariantCulture); }

        /// <summary>Declared type of each column of a table, upper case, by column name.</summary>
        internal Dictionary<string, string> Columns(string table)
        {
            if (!columns.TryGetValue(table, out var cols))
            {
                cols = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                var r = db.Select("PRAGMA table_info([" + table + "])");
                foreach (var row in r.Rows) cols[Convert.ToString(row[1])] = Convert.ToString(row[2]).ToUpperInvariant();
                columns[table] = cols;
            }
            return cols;
        }
        internal void ForgetColumns(string table) => columns.Remove(table);

        /// <summary>Next key of an object from ONNM, as the ERP numbers its objects.</summary>
        internal int NextKey(string objectCode, string table, string keyColumn)
        {
            object auto = db.Scalar("SELECT AutoKey FROM ONNM WHERE ObjectCode=@p0", objectCode);
            int max = Convert.ToInt32(db.Scalar("SELECT IFNULL(MAX(CAST(" + keyColumn + " AS INTEGER)),0) FROM " + table));
            int key = auto == null || auto is DBNull ? max + 1 : Math.Max(Convert.ToInt32(auto), max + 1);
            if (auto == null) db.Exec("INSERT INTO ONNM (ObjectCode, AutoKey) VALUES (@p0, @p1)", objectCode, key + 1);
            else db.Exec("UPDATE ONNM SET AutoKey=@p1 WHERE ObjectCode=@p0", objectCode, key + 1);
            return key;
        }
    }

    /// <summary>One value of a row, read and written through Value.</summary>
    public class Field
    {
        readonly IDictionary<string, object> row;
        readonly string declared;
        public string Name { get; }

        internal Field(IDictionary<string, object> row, string name, string declared)
        {
            this.row = row; Name = name; this.declared = declared;
        }

        // A recordset's values are already typed (no declared type); an object's values are
        // typed by their column.
        public object Value
        {
            get
            {
                row.TryGetValue(Name, out var v);
                return declared == null ? v : SqlEngine.FromDb(SqlEngine.ToDb(v), declared);
            }
            set
            {
                // A time given to a number field is kept as HHmm, as the client keeps times.
                if (declared != null && declared.StartsWith("INT") && value is DateTime t) value = t.Hour * 100 + t.Minute;
                if (declared != null && value is string s)
                {
                    // Texts given to date and number fields are read as the data API reads them.
                    if (declared.StartsWith("DATE")) value = s == "" ? null : (object)(SqlEngine.ParseDate(s) ?? DateTime.Parse(s, CultureInfo.CurrentCulture));
                    else if (declared.StartsWith("INT")) value = s.Trim() == "" ? null : (object)Convert.ToInt64(double.Parse(s.Replace(',', '.'), CultureInfo.InvariantCulture));
                    else if (declared.StartsWith("NUMERIC") || declared.StartsWith("REAL")) value = s.Trim() == "" ? null : (object)double.Parse(s.Replace(',', '.'), CultureInfo.InvariantCulture);
                }
                row[Name] = value;
            }
        }

        public void SetNullValue() => row[Name] = null;
    }

    /// <summary>The fields of a recordset row or of an object's user fields.</summary>
    public class Fields
    {
        readonly Func<IDictionary<string, object>> row;
        readonly List<string> names;
        readonly Func<string, string> declared;

        internal Fields(Func<IDictionary<string, object>> row, List<string> names, Func<string, string> declared)
        {
            this.row = row; this.names = names; this.declared = declared;
        }

        public int Count => names.Count;

        public Field this[object Index]
        {
            get
            {
            string name;
            if (Index is string s)
            {
                name = names.FirstOrDefault(n => string.Equals(n, s, StringComparison.OrdinalIgnoreCase));
                if (name == null) throw new COMException("Champ introuvable : " + s);
            }
            else
            {
                int i = Convert.ToInt32(Index);
                if (i < 0 || i >= names.Count) throw new COMException("Index de champ hors limites : " + i);
                name = names[i];
            }
            return new Field(row(), name, declared(name));
            }
        }
    }

    public class UserFields
    {
        public Fields Fields { get; }
        internal UserFields(Fields fields) { Fields = fields; }
    }

    public class Recordset
    {
        readonly Company co;
        QueryResult result = new QueryResult();
        int pos;

        internal Recordset(Company co) { this.co = co; }

        public void DoQuery(string QueryStr)
        {
            try { result = co.db.Query(QueryStr); }
            catch (Exception ex) { throw new COMException("Erreur SQL : " + ex.Message + " [" + QueryStr + "]"); }
            pos = 0;
        }

        public bool EoF => pos >= result.Rows.Count;
        public bool BoF => pos == 0;
        public int RecordCount => result.Rows.Count;
        public void MoveNext() { if (pos < result.Rows.Count) pos++; }
        public void MoveFirst() { pos = 0; }

        public Fields Fields
        {
            get
            {
                return new Fields(() =>
                {
                    var d = new Dictionary<string, object>();
                    if (pos < result.Rows.Count)
                        for (int i = 0; i < result.Columns.Count; i++) d[ColumnKey(i)] = result.Rows[pos][i];
                    // Past the last row (an empty result) a field reads as its type's empty value.
                    else
                        for (int i = 0; i < result.Columns.Count; i++) d[ColumnKey(i)] = SqlEngine.FromDb(null, result.Types[i] ?? "");
                    return d;
                }, Enumerable.Range(0, result.Columns.Count).Select(ColumnKey).ToList(), n => null);
            }
        }

        // Duplicate column names keep their place: the first is found by name, the others by index.
        string ColumnKey(int i)
        {
            string n = result.Columns[i];
            return result.IndexOf(n) == i ? n : n + "\u0001" + i;
        }
    }
}
