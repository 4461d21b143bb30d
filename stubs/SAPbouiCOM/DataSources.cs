// Stand-in for the ERP client's UI API (SAPbouiCOM): the data sources of a form (user data
// sources, DB data sources on the company's tables, data tables filled by SQL), conditions and
// choose-from-lists.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

namespace SAPbouiCOM
{
    public class DataSources
    {
        internal readonly Form form;
        internal readonly List<UserDataSource> uds = new List<UserDataSource>();
        internal readonly List<DBDataSource> dbs = new List<DBDataSource>();
        internal readonly List<DataTable> dts = new List<DataTable>();
        internal DataSources(Form form) { this.form = form; }
        public UserDataSources UserDataSources => new UserDataSources(this);
        public DBDataSources DBDataSources => new DBDataSources(this);
        public DataTables DataTables => new DataTables(this);
        internal DataTable Table(string uid) => dts.FirstOrDefault(t => t.UniqueID == uid);
    }

    public class UserDataSources
    {
        readonly DataSources ds;
        internal UserDataSources(DataSources ds) { this.ds = ds; }
        public int Count => ds.uds.Count;
        public UserDataSource this[object Index]
        {
            get
            {
                // The client finds a user data source whatever the case of its name.
                if (Index is string s) return ds.uds.FirstOrDefault(u => u.UID == s) ?? ds.uds.FirstOrDefault(u => string.Equals(u.UID, s, StringComparison.OrdinalIgnoreCase)) ?? throw new COMException("Source de données utilisateur introuvable : " + s);
                return ds.uds[Convert.ToInt32(Index)];
            }
        }
        public UserDataSource Add(string UID, BoDataType DataType, int Length = 0)
        {
            if (ds.uds.Any(u => u.UID == UID)) throw new COMException("Source de données déjà existante : " + UID);
            var u = new UserDataSource(UID, DataType, Length);
            ds.uds.Add(u);
            return u;
        }
    }

    /// <summary>A value of the form. Dates: Value reads dd/MM/yyyy and takes what a user types
    /// (ddMMyyyy, dd/MM/yyyy...); ValueEx reads and takes yyyyMMdd.</summary>
    public class UserDataSource
    {
        string data = "";
        public string UID { get; }
        public BoDataType DataType { get; }
        public int Length { get; }
        internal UserDataSource(string uid, BoDataType type, int length) { UID = uid; DataType = type; Length = length; }

        public string ValueEx
        {
            get => data;
            set => data = DataType == BoDataType.dt_DATE ? DateToData(ParseData(value)) : Number(value);
        }

        public string Value
        {
            get => DataType == BoDataType.dt_DATE ? DateToDisplay(ParseData(data)) : data;
            set => data = DataType == BoDataType.dt_DATE ? DateToData(ParseInput(value)) : Number(value);
        }

        // Numbers are kept with a point as decimal separator, as the client gives them.
        string Number(string v)
        {
            v = v ?? "";
            bool numeric = DataType == BoDataType.dt_SUM || DataType == BoDataType.dt_PRICE || DataType == BoDataType.dt_QUANTITY || DataType == BoDataType.dt_RATE || DataType == BoDataType.dt_PERCENT || DataType == BoDataType.dt_MEASURE;
            if (numeric) v = v.Replace(',', '.');
            if ((DataType == BoDataType.dt_SHORT_TEXT || DataType == BoDataType.dt_LONG_TEXT) && Length > 0 && v.Length > Length) v = v.Substring(0, Length);
            return v;
        }

        internal static DateTime? ParseData(string v)
        {
            v = (v ?? "").Trim();
            if (v == "") return null;
            if (DateTime.TryParseExact(v, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var d)) return d;
            return ParseInput(v);
        }

        /// <summary>A date as a user types it: ddMMyyyy, ddMMyy, dd/MM/yyyy, dd.MM.yy, yyyyMMdd.</summary>
        internal static DateTime? ParseInput(string v)
        {
            v = (v ?? "").Trim();
            if (v == "") return null;
            string[] formats = { "ddMMyyyy", "ddMMyy", "dd/MM/yyyy", "d/M/yyyy", "dd/MM/yy", "dd.MM.yyyy", "dd.MM.yy", "dd-MM-yyyy", "yyyy-MM-dd", "dd/MM/yyyy HH:mm:ss", "d/M/yyyy H:mm:ss" };
            if (v.Length == 8 && v.All(char.IsDigit) && DateTime.TryParseExact(v, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var iso) && iso.Year >= 1900 && iso.Year < 2200
                && !(DateTime.TryParseExact(v, "ddMMyyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out var fr) && fr.Year >= 1900 && fr.Year < 2200))
                return iso;
            if (DateTime.TryParseExact(v, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d)) return d;
            throw new COMException("Date invalide : " + v);
        }

        internal static string DateToData(DateTime? d) => d.HasValue ? d.Value.ToString("yyyyMMdd", CultureInfo.InvariantCulture) : "";
        internal static string DateToDisplay(DateTime? d) => d.HasValue ? d.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) : "";
    }

    public class DBDataSources
    {
        readonly DataSources ds;
        internal DBDataSources(DataSources ds) { this.ds = ds; }
        public int Count => ds.dbs.Count;
        public DBDataSource this[object Index]
        {
            get
            {
                if (Index is string s) return ds.dbs.FirstOrDefault(d => string.Equals(d.TableName, s, StringComparison.OrdinalIgnoreCase)) ?? throw new COMException("Source de données introuvable : " + s);
                return ds.dbs[Convert.ToInt32(Index)];
            }
        }
        public DBDataSource Add(string TableName)
        {
            var d = ds.dbs.FirstOrDefault(x => string.Equals(x.TableName, TableName, StringComparison.OrdinalIgnoreCase));
            if (d != null) return d;
            d = new DBDataSource(ds.form, TableName);
            ds.dbs.Add(d);
            return d;
        }
    }

    /// <summary>Rows of a company table held by a form; values are texts in data format.</summary>
    public class DBDataSource
    {
        readonly Form form;
        internal readonly List<Dictionary<string, string>> rows = new List<Dictionary<string, string>>();
        Dictionary<string, string> types;
        public string TableName { get; }
        public int Offset { get; set; }
        public int Size => rows.Count;
        internal DBDataSource(Form form, string table) { this.form = form; TableName = table; }

        internal Dictionary<string, string> Types
        {
            get
            {
                if (types != null) return types;
                types = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (var r in form.app.DI.Engine.Select("PRAGMA table_info([" + TableName + "])").Rows) types[Convert.ToString(r[1])] = Convert.ToString(r[2]).ToUpperInvariant();
                if (types.Count == 0) throw new COMException("Table introuvable : " + TableName);
                return types;
            }
        }

        internal BoDataType TypeOf(string field) => Types.TryGetValue(field, out var t) && t.StartsWith("DATE") ? BoDataType.dt_DATE :
            t != null && (t.StartsWith("NUMERIC") || t.StartsWith("REAL")) ? BoDataType.dt_SUM : t != null && t.StartsWith("INT") ? BoDataType.dt_LONG_NUMBER : BoDataType.dt_SHORT_TEXT;

        Dictionary<string, string> Row(int row)
        {
            if (rows.Count == 0) { rows.Add(EmptyRow()); }
            if (row < 0 || row >= rows.Count) throw new COMException("Ligne invalide : " + row);
            return rows[row];
        }

        internal Dictionary<string, string> EmptyRow() => Types.Keys.ToDictionary(k => k, k => "", StringComparer.OrdinalIgnoreCase);

        public string GetValue(object Index, int RecordNumber)
        {
            string field = Index is string s ? s : Types.Keys.ElementAt(Convert.ToInt32(Index));
            if (!Types.ContainsKey(field)) throw new COMException("Champ introuvable : " + TableName + "." + field);
            return Row(RecordNumber).TryGetValue(field, out var v) ? v : "";
        }

        public void SetValue(object Index, int RecordNumber, string NewVal)
        {
            string field = Index is string s ? s : Types.Keys.ElementAt(Convert.ToInt32(Index));
            if (!Types.ContainsKey(field)) throw new COMException("Champ introuvable : " + TableName + "." + field);
            Row(RecordNumber)[field] = TypeOf(field) == BoDataType.dt_DATE ? UserDataSource.DateToData(UserDataSource.ParseData(NewVal)) : NewVal ?? "";
        }

        public void Clear() { rows.Clear(); Offset = 0; }
        public void InsertRecord(int RecordNumber) => rows.Insert(Math.Min(RecordNumber, rows.Count), EmptyRow());
        public void RemoveRecord(int RecordNumber) => rows.RemoveAt(RecordNumber);

        /// <summary>Loads the table's rows that meet the conditions.</summary>
        public void Query(Conditions pConditions = null)
        {
            var args = new List<object>();
            string where = pConditions == null || pConditions.list.Count == 0 ? "" : " WHERE " + pConditions.ToSql(args);
            var r = form.app.DI.Engine.Select("SELECT * FROM [" + TableName + "]" + where, args.ToArray());
            Load(r);
        }

        internal void Load(SAPbobsCOM.QueryResult r)
        {
            rows.Clear();
            foreach (var row in r.Rows)
            {
                var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < r.Columns.Count; i++) d[r.Columns[i]] = DataText(SAPbobsCOM.SqlEngine.FromDb(row[i], r.Types[i]));
                rows.Add(d);
            }
            Offset = 0;
        }

        internal static string DataText(object v)
        {
            if (v is DateTime d) return d.Year < 1901 ? "" : d.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            if (v is double x) return x.ToString(CultureInfo.InvariantCulture);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }
    }

    public class DataTables
    {
        readonly DataSources ds;
        internal DataTables(DataSources ds) { this.ds = ds; }
        public int Count => ds.dts.Count;
        public DataTable this[object Index]
        {
            get
            {
                if (Index is string s) return ds.dts.FirstOrDefault(d => d.UniqueID == s) ?? throw new COMException("Table de données introuvable : " + s);
                return ds.dts[Convert.ToInt32(Index)];
            }
        }
        public DataTable Add(string UID)
        {
            if (ds.dts.Any(d => d.UniqueID == UID)) throw new COMException("Table de données déjà existante : " + UID);
            var t = new DataTable(ds.form, UID);
            ds.dts.Add(t);
            return t;
        }
    }

    public class DataColumn
    {
        public string Name { get; internal set; }
        public BoFieldsType Type { get; internal set; } = BoFieldsType.ft_AlphaNumeric;
        public int MaxLength { get; internal set; }
    }

    public class DataColumns
    {
        readonly DataTable t;
        internal DataColumns(DataTable t) { this.t = t; }
        public int Count => t.columns.Count;
        public DataColumn this[object Index] => Index is string s ? t.columns.First(c => c.Name == s) : t.columns[Convert.ToInt32(Index)];
        public DataColumn Add(string UID, BoFieldsType ColFieldType, int MaxLength = 0)
        {
            var c = new DataColumn { Name = UID, Type = ColFieldType, MaxLength = MaxLength };
            t.columns.Add(c);
            foreach (var r in t.rows) r.Add(null);
            return c;
        }
    }

    public class DataRows
    {
        readonly DataTable t;
        internal DataRows(DataTable t) { this.t = t; }
        public int Count => t.rows.Count;
        public void Add(int Count = 1) { for (int i = 0; i < Count; i++) t.rows.Add(t.columns.Select(c => (object)null).ToList()); }
        public void Remove(int Index) => t.rows.RemoveAt(Index);
        /// <summary>The selection of the grid showing this table.</summary>
        public SelectedRows SelectedRows => t.grid?.selected ?? new SelectedRows(null);
    }

    /// <summary>Rows and typed columns, filled by ExecuteQuery through the company's SQL engine.</summary>
    public class DataTable
    {
        readonly Form form;
        internal readonly List<DataColumn> columns = new List<DataColumn>();
        internal readonly List<List<object>> rows = new List<List<object>>();
        internal Grid grid;
        public string UniqueID { get; }
        internal string query = "";
        internal DataTable(Form form, string uid) { this.form = form; UniqueID = uid; }

        public DataColumns Columns => new DataColumns(this);
        public DataRows Rows => new DataRows(this);
        public bool IsEmpty => rows.Count == 0;

        public void Clear() { columns.Clear(); rows.Clear(); grid?.Reset(); }

        public void ExecuteQuery(string QueryString)
        {
            var r = form.app.DI.Engine.Query(QueryString);
            query = QueryString;
            columns.Clear(); rows.Clear();
            for (int i = 0; i < r.Columns.Count; i++)
            {
                string name = r.Columns[i];
                while (columns.Any(c => c.Name == name)) name += "_";
                object sample = r.Rows.Select(x => x[i]).FirstOrDefault(x => x != null && !(x is DBNull));
                var type = sample is DateTime ? BoFieldsType.ft_Date : sample is double ? BoFieldsType.ft_Float : sample is int || sample is long ? BoFieldsType.ft_Integer : BoFieldsType.ft_AlphaNumeric;
                columns.Add(new DataColumn { Name = name, Type = type });
            }
            foreach (var row in r.Rows) rows.Add(row.Select(v => v is long l && l >= int.MinValue && l <= int.MaxValue ? (object)(int)l : v).ToList());
            grid?.Reset();
        }

        int Col(object c)
        {
            if (c is string s)
            {
                int i = columns.FindIndex(x => x.Name == s);
                if (i < 0) i = columns.FindIndex(x => string.Equals(x.Name, s, StringComparison.OrdinalIgnoreCase));
                if (i < 0) throw new COMException("Colonne introuvable : " + s);
                return i;
            }
            return Convert.ToInt32(c);
        }

        public object GetValue(object Column, int rowIndex)
        {
            int c = Col(Column);
            // A table no query filled still reads as one empty row, as in the client.
            if (rowIndex < 0 || rowIndex >= Math.Max(rows.Count, 1)) throw new COMException("Ligne invalide : " + rowIndex);
            var v = rows.Count == 0 ? null : rows[rowIndex][c];
            if (v == null || v is DBNull) return columns[c].Type == BoFieldsType.ft_Date ? (object)new DateTime(1899, 12, 30) : columns[c].Type == BoFieldsType.ft_Integer ? 0 : columns[c].Type == BoFieldsType.ft_Float ? (object)0.0 : "";
            return v;
        }

        public void SetValue(object Column, int rowIndex, object Value)
        {
            int c = Col(Column);
            if (columns[c].Type == BoFieldsType.ft_Date && Value is string s) Value = s == "" ? null : (object)UserDataSource.ParseData(s);
            if (rowIndex == 0 && rows.Count == 0) rows.Add(columns.Select(x => (object)null).ToList());
            rows[rowIndex][c] = Value;
        }

        // The first row of a column, for an item bound to it: in data format, as a data source gives it.
        internal string DataValue(string column)
        {
            var v = GetValue(column, 0);
            return v is DateTime d ? (d.Year <= 1899 ? "" : UserDataSource.DateToData(d)) : v is double f ? f.ToString(CultureInfo.InvariantCulture) : Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        internal BoDataType DataType(string column) => columns[Col(column)].Type == BoFieldsType.ft_Date ? BoDataType.dt_DATE : BoDataType.dt_SHORT_TEXT;
    }

    // ------------------------------------------------------------------ conditions and choose-from-lists

    public class Condition
    {
        public string Alias { get; set; } = "";
        public BoConditionOperation Operation { get; set; } = BoConditionOperation.co_EQUAL;
        public string CondVal { get; set; } = "";
        public string CondEndVal { get; set; } = "";
        public BoConditionRelationship Relationship { get; set; } = BoConditionRelationship.cr_NONE;
        public int BracketOpenNum { get; set; }
        public int BracketCloseNum { get; set; }
    }

    public class Conditions
    {
        internal readonly List<Condition> list = new List<Condition>();
        public int Count => list.Count;
        public Condition Add() { var c = new Condition(); list.Add(c); return c; }
        public Condition this[int Index] => list[Index];

        /// <summary>The conditions as a WHERE clause, values as parameters.</summary>
        internal string ToSql(List<object> args)
        {
            var sb = new System.Text.StringBuilder();
            for (int i = 0; i < list.Count; i++)
            {
                var c = list[i];
                sb.Append(new string('(', c.BracketOpenNum));
                string col = "[" + c.Alias + "]";
                string p() { args.Add(c.CondVal); return "@p" + (args.Count - 1); }
                switch (c.Operation)
                {
                    case BoConditionOperation.co_EQUAL: sb.Append(col + "=" + p()); break;
                    case BoConditionOperation.co_NOT_EQUAL: sb.Append("IFNULL(" + col + ",'')<>" + p()); break;
                    case BoConditionOperation.co_GRATER_THAN: sb.Append(col + ">" + p()); break;
                    case BoConditionOperation.co_LESS_THAN: sb.Append(col + "<" + p()); break;
                    case BoConditionOperation.co_GRATER_EQUAL: sb.Append(col + ">=" + p()); break;
                    case BoConditionOperation.co_LESS_EQUAL: sb.Append(col + "<=" + p()); break;
                    case BoConditionOperation.co_CONTAIN: sb.Append(col + " LIKE '%'||" + p() + "||'%'"); break;
                    case BoConditionOperation.co_NOT_CONTAIN: sb.Append(col + " NOT LIKE '%'||" + p() + "||'%'"); break;
                    case BoConditionOperation.co_START: sb.Append(col + " LIKE " + p() + "||'%'"); break;
                    case BoConditionOperation.co_END: sb.Append(col + " LIKE '%'||" + p()); break;
                    case BoConditionOperation.co_IS_NULL: sb.Append("IFNULL(" + col + ",'')=''"); break;
                    case BoConditionOperation.co_NOT_NULL: sb.Append("IFNULL(" + col + ",'')<>''"); break;
                    case BoConditionOperation.co_BETWEEN: sb.Append(col + " BETWEEN " + p()); args.Add(c.CondEndVal); sb.Append(" AND @p" + (args.Count - 1)); break;
                    default: sb.Append(col + "=" + p()); break;
                }
                sb.Append(new string(')', c.BracketCloseNum));
                if (i < list.Count - 1) sb.Append(c.Relationship == BoConditionRelationship.cr_OR ? " OR " : " AND ");
            }
            return sb.ToString();
        }
    }

    public interface IChooseFromList
    {
        string UniqueID { get; }
        string ObjectType { get; }
        void SetConditions(Conditions Conditions);
        Conditions GetConditions();
    }

    /// <summary>A list of the records of an object that a field offers to choose from.</summary>
    public class ChooseFromList : IChooseFromList
    {
        internal readonly Form form;
        Conditions conditions = new Conditions();
        public string UniqueID { get; }
        public string ObjectType { get; }
        public bool MultiSelection { get; }
        internal ChooseFromList(Form form, string uid, string objectType, bool multi) { this.form = form; UniqueID = uid; ObjectType = objectType; MultiSelection = multi; }
        public void SetConditions(Conditions Conditions) => conditions = Conditions ?? new Conditions();
        public Conditions GetConditions() => conditions;

        internal static readonly Dictionary<string, string[]> Objects = new Dictionary<string, string[]>
        {
            // object type -> table, key column
            { "2", new[] { "OCRD", "CardCode" } }, { "4", new[] { "OITM", "ItemCode" } }, { "23", new[] { "OQUT", "DocNum" } },
            { "15", new[] { "ODLN", "DocNum" } }, { "13", new[] { "OINV", "DocNum" } }, { "17", new[] { "ORDR", "DocNum" } },
            { "33", new[] { "OCLG", "ClgCode" } }, { "176", new[] { "OINS", "insID" } }, { "190", new[] { "OCTR", "ContractID" } },
            { "191", new[] { "OSCL", "callID" } }, { "170", new[] { "OCTT", "TmpltName" } }, { "52", new[] { "OITB", "ItmsGrpCod" } },
            { "10", new[] { "OCRG", "GroupCode" } }, { "64", new[] { "OWHS", "WhsCode" } }, { "53", new[] { "OSLP", "SlpCode" } }
        };

        /// <summary>The user typed a value in a field of this list: the record whose alias column
        /// holds it (under the list's conditions) is chosen, with before and after events; false
        /// when none is.</summary>
        internal bool Choose(Item item, string colUID, int row, string typed, string alias)
        {
            // Only the object types listed in Objects map to a table and key column. Any other
            // type, including standard ones the client knows, is read as the user table "@" + type
            // keyed on Code. For example, "ABC" becomes table @ABC, column Code.
            if (!Objects.TryGetValue(ObjectType, out var obj)) obj = new[] { ObjectType.StartsWith("@") ? ObjectType : "@" + ObjectType, "Code" };
            var args = new List<object>();
            string where = conditions.list.Count == 0 ? "1=1" : "(" + conditions.ToSql(args) + ")";
            string col = string.IsNullOrEmpty(alias) ? obj[1] : alias;
            args.Add(typed);
            var r = form.app.DI.Engine.Select("SELECT * FROM [" + obj[0] + "] WHERE " + where + " AND CAST([" + col + "] AS TEXT)=@p" + (args.Count - 1), args.ToArray());
            if (r.Rows.Count == 0)
            {
                form.app.Status("Aucun enregistrement correspondant : " + typed, BoStatusBarMessageType.smt_Error);
                return false;
            }
            // The first matching row is chosen and no selection window opens, even when several
            // rows match or MultiSelection is set. The client instead shows its list so the user
            // can pick among matches.
            var selected = new DataTable(form, UniqueID + "_SEL");
            foreach (var c in r.Columns) selected.columns.Add(new DataColumn { Name = c });
            selected.rows.Add(r.Rows[0].Select((v, i) => SAPbobsCOM.SqlEngine.FromDb(v, r.Types[i])).ToList());
            var template = new ChooseFromListEvent { ChooseFromListUID = UniqueID, SelectedObjects = null };
            return form.app.RaiseItem(form, BoEventTypes.et_CHOOSE_FROM_LIST, item.UniqueID, colUID ?? "", row, template: template, beforeToo: true, action: () =>
            {
                template.SelectedObjects = selected;
            });
        }
    }

    public class ChooseFromLists
    {
        readonly Form form;
        internal ChooseFromLists(Form form) { this.form = form; }
        public int Count => form.cfls.Count;
        public ChooseFromList this[object Index] => Index is string s ? form.cfls.FirstOrDefault(c => c.UniqueID == s) ?? throw new COMException("Liste de choix introuvable : " + s) : form.cfls[Convert.ToInt32(Index)];
    }

    // ------------------------------------------------------------------ events

    public class ItemEvent
    {
        public string FormUID { get; internal set; } = "";
        public string FormTypeEx { get; internal set; } = "";
        public int FormType { get; internal set; }
        public int FormTypeCount { get; internal set; }
        public string ItemUID { get; internal set; } = "";
        public string ColUID { get; internal set; } = "";
        public int Row { get; internal set; } = -1;
        public BoEventTypes EventType { get; internal set; }
        public bool BeforeAction { get; internal set; }
        public bool ActionSuccess { get; internal set; } = true;
        public bool InnerEvent { get; internal set; }
        public int CharPressed { get; internal set; }
        public BoModifiersEnum Modifiers { get; internal set; }
        public int FormMode { get; internal set; }
        public bool ItemChanged { get; internal set; }

        internal virtual ItemEvent Clone() => (ItemEvent)MemberwiseClone();

        internal void Fill(Form form, BoEventTypes type, string item, string col, int row, bool before)
        {
            FormUID = form.UniqueID; FormTypeEx = form.TypeEx; FormType = form.Type; FormTypeCount = form.TypeCount;
            EventType = type; ItemUID = item ?? ""; ColUID = col ?? ""; Row = row; BeforeAction = before; FormMode = (int)form.Mode;
        }
    }

    public interface IChooseFromListEvent
    {
        string ChooseFromListUID { get; }
        DataTable SelectedObjects { get; }
    }

    public class ChooseFromListEvent : ItemEvent, IChooseFromListEvent
    {
        public string ChooseFromListUID { get; internal set; } = "";
        public DataTable SelectedObjects { get; internal set; }
        internal override ItemEvent Clone() => (ItemEvent)MemberwiseClone();
    }
}
