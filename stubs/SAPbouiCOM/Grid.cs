// Stand-in for the ERP client's UI API (SAPbouiCOM): grids (rows of a data table, with a
// selection) and matrices (rows of cells, bound column by column to data sources).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml;

namespace SAPbouiCOM
{
    /// <summary>
    /// Imitates the client's grids and matrices. A grid's rows come from a data table named in the
    /// form's XML, and clicks select them. A matrix keeps its cells as strings, column by column,
    /// and copies them to and from user and DB data sources. Grid rows count from zero and matrix
    /// rows from one. Wrappers such as Rows, Columns and Cells are built anew on each access and
    /// read their owner's lists.
    /// </summary>
    public class SelectedRows
    {
        internal readonly List<int> rows = new List<int>();
        readonly Grid grid;
        internal SelectedRows(Grid grid) { this.grid = grid; }
        public int Count => rows.Count;
        public void Add(int rowIndex)
        {
            if (grid != null && (rowIndex < 0 || rowIndex >= grid.RowCount)) throw new COMException("Ligne invalide : " + rowIndex);
            if (!rows.Contains(rowIndex)) rows.Add(rowIndex);
        }
        public void Remove(int rowIndex) => rows.Remove(rowIndex);
        public void Clear() => rows.Clear();
        /// <summary>The selected row at a place in row order or in the order of selection.</summary>
        public int Item(object Index, BoOrderType OrderType = BoOrderType.ot_SelectionOrder)
        {
            int i = Convert.ToInt32(Index);
            var list = OrderType == BoOrderType.ot_RowOrder ? rows.OrderBy(r => r).ToList() : rows;
            if (i < 0 || i >= list.Count) throw new COMException("Index de sélection invalide : " + i);
            return list[i];
        }
    }

    public interface IGridRows
    {
        int Count { get; }
        SelectedRows SelectedRows { get; }
        bool IsSelected(int rowIndex);
    }

    public class GridRows : IGridRows
    {
        readonly Grid grid;
        internal GridRows(Grid grid) { this.grid = grid; }
        public int Count => grid.RowCount;
        public SelectedRows SelectedRows => grid.selected;
        public bool IsSelected(int rowIndex) => grid.selected.rows.Contains(rowIndex);
    }

    public class TitleObject
    {
        public string Caption { get; set; } = "";
        public bool Sortable { get; set; }
    }

    public class GridColumn
    {
        readonly Grid grid;
        internal GridColumn(Grid grid, string uid) { this.grid = grid; UniqueID = uid; TitleObject = new TitleObject { Caption = uid }; }
        public string UniqueID { get; }
        public bool Visible { get; set; } = true;
        public bool Editable { get; set; } = true;
        public string Description { get; set; } = "";
        public bool RightJustified { get; set; }
        public TitleObject TitleObject { get; }
        public int Width { get; set; } = 80;
    }

    /// <summary>A grid column of text cells; its link arrow opens a record of LinkedObjectType.</summary>
    public class EditTextColumn : GridColumn
    {
        internal EditTextColumn(Grid grid, string uid) : base(grid, uid) { }
        public string LinkedObjectType { get; set; } = "";
    }

    public class GridColumns
    {
        readonly Grid grid;
        internal GridColumns(Grid grid) { this.grid = grid; }
        public int Count => grid.Cols.Count;
        public GridColumn this[object Index] => Index is string s ? grid.Cols.FirstOrDefault(c => c.UniqueID == s) ?? throw new COMException("Colonne introuvable : " + s) : grid.Cols[Convert.ToInt32(Index)];
    }

    /// <summary>Rows of a data table shown as a list; the user selects rows by clicking them.</summary>
    public class Grid : ISpecific
    {
        internal readonly Item item;
        internal readonly SelectedRows selected;
        DataTable table;
        string tableUid = "";
        List<GridColumn> cols = new List<GridColumn>();
        internal Grid(Item item) { this.item = item; selected = new SelectedRows(this); }

        public BoMatrixSelect SelectionMode { get; set; } = BoMatrixSelect.ms_None;
        /// <summary>
        /// This value is only stored here. The client groups the grid's rows under that many
        /// leading columns, which this stub never does.
        /// </summary>
        public int CollapseLevel { get; set; }

        public DataTable DataTable
        {
            get
            {
                if (table == null && tableUid != "") { table = item.form.dataSources.DataTables[tableUid]; table.grid = this; }
                return table;
            }
            set { table = value; if (table != null) table.grid = this; Reset(); }
        }

        internal int RowCount => DataTable?.rows.Count ?? 0;
        internal List<GridColumn> Cols
        {
            get
            {
                var t = DataTable;
                if (t != null && (cols.Count != t.columns.Count || cols.Where((c, i) => c.UniqueID != t.columns[i].Name).Any()))
                    cols = t.columns.Select(c => cols.FirstOrDefault(x => x.UniqueID == c.Name) ?? new EditTextColumn(this, c.Name)).ToList();
                return cols;
            }
        }

        public IGridRows Rows => new GridRows(this);
        public GridColumns Columns => new GridColumns(this);
        /// <summary>
        /// Gives the row number back unchanged. In the client, a grid row and its data table row
        /// can differ once rows are grouped or sorted.
        /// </summary>
        public int GetDataTableRowIndex(int RowIndex) => RowIndex;
        /// <summary>
        /// Does nothing in this stub, whereas the client sizes the grid's columns to fit their
        /// contents.
        /// </summary>
        public void AutoResizeColumns() { }
        internal void Reset() => selected.Clear();

        public void Load(XmlElement sp)
        {
            if (sp.HasAttribute("DataTable")) tableUid = sp.GetAttribute("DataTable");
            if (sp.HasAttribute("SelectionMode")) SelectionMode = (BoMatrixSelect)int.Parse(sp.GetAttribute("SelectionMode"));
        }

        /// <summary>A user's click on a cell: the selection follows the grid's mode; a click with a
        /// key held leaves a single-selection grid's selection as it is.</summary>
        internal void ClickRow(int row, string col, BoModifiersEnum modifiers)
        {
            if (row < 0 || col == "") return;
            if ((SelectionMode == BoMatrixSelect.ms_Single || SelectionMode == BoMatrixSelect.ms_Auto) && modifiers == BoModifiersEnum.mt_None) { selected.Clear(); selected.Add(row); }
            else if (SelectionMode == BoMatrixSelect.ms_Auto) { if (selected.rows.Contains(row)) selected.Remove(row); else selected.Add(row); }
        }
    }

    // ------------------------------------------------------------------ matrices

    public class Cell
    {
        readonly Column column;
        readonly int row;
        internal Cell(Column column, int row) { this.column = column; this.row = row; }
        public object Specific => column.SpecificFor(row);
        /// <summary>The cell takes the focus (SendKeys types into it), then is clicked.</summary>
        public void Click(BoCellClickType ClickType = BoCellClickType.ct_Regular, int Modifiers = 0)
        {
            var f = column.matrix.item.form;
            f.ActiveItem = column.matrix.item.UniqueID;
            f.activeCell = Tuple.Create(column.UniqueID, row);
            column.matrix.ClickCell(column.UniqueID, row, ClickType);
        }
    }

    public class Cells
    {
        readonly Column column;
        internal Cells(Column column) { this.column = column; }
        public int Count => column.matrix.RowCount;
        public Cell this[object Index]
        {
            get
            {
            int r = Convert.ToInt32(Index);
            if (r < 1 || r > column.matrix.RowCount) throw new COMException("Ligne de matrice invalide : " + r);
            return new Cell(column, r);
            }
        }
    }

    public class Column
    {
        internal readonly Matrix matrix;
        internal readonly List<string> values = new List<string>();
        internal readonly ValidValues validValues = new ValidValues();
        internal BoFormItemTypes type;
        internal readonly DataBind bind;
        internal string valOn = "Y", valOff = "N";
        public string UniqueID { get; }
        public bool Visible { get; set; } = true;
        public bool Editable { get; set; } = true;
        public string Description { get; set; } = "";
        public TitleObject TitleObject { get; } = new TitleObject();
        public int Width { get; set; } = 80;
        public BoFormItemTypes Type => type;
        public DataBind DataBind => bind;
        public ValidValues ValidValues => validValues;
        public string ChooseFromListUID { get; set; } = "";
        public string ChooseFromListAlias { get; set; } = "";
        public string LinkedObjectType { get; set; } = "";
        internal Column(Matrix m, string uid, BoFormItemTypes type) { matrix = m; UniqueID = uid; this.type = type; bind = new DataBind(m.item); }
        public Cells Cells => new Cells(this);

        internal BoDataType DataType
        {
            get
            {
                if (!bind.DataBound) return BoDataType.dt_SHORT_TEXT;
                if (bind.TableName == "") return matrix.item.form.dataSources.UserDataSources[bind.Alias].DataType;
                return matrix.item.form.dataSources.DBDataSources[bind.TableName].TypeOf(bind.Alias);
            }
        }

        internal object SpecificFor(int row)
        {
            Func<string> get = () => values[row - 1];
            Action<string> set = v => values[row - 1] = v ?? "";
            switch (type)
            {
                case BoFormItemTypes.it_COMBO_BOX: return new ComboBox(matrix.item, get, set, validValues);
                case BoFormItemTypes.it_CHECK_BOX: return new CheckBox(matrix.item, get, set, valOn, valOff);
                default: return new EditText(matrix.item, get, set, () => DataType);
            }
        }
    }

    public class Columns
    {
        readonly Matrix m;
        internal Columns(Matrix m) { this.m = m; }
        public int Count => m.columns.Count;
        public Column this[object Index] => Index is string s ? m.columns.FirstOrDefault(c => c.UniqueID == s) ?? throw new COMException("Colonne introuvable : " + s) : m.columns[Convert.ToInt32(Index)];
        public Column Add(string UID, BoFormItemTypes Type)
        {
            var c = new Column(m, UID, Type);
            for (int i = 0; i < m.RowCount; i++) c.values.Add("");
            m.columns.Add(c);
            return c;
        }
    }

    /// <summary>Rows of cells; a column bound to a user data source takes its value when a row is
    /// added and gives it back with GetLineData, as the client's matrices do.</summary>
    public class Matrix : ISpecific
    {
        internal readonly Item item;
        internal readonly List<Column> columns = new List<Column>();
        readonly List<int> selection = new List<int>();
        int rowCount;
        internal Matrix(Item item) { this.item = item; }

        public Columns Columns => new Columns(this);
        public int RowCount => rowCount;
        public BoMatrixSelect SelectionMode { get; set; } = BoMatrixSelect.ms_None;

        string BoundValue(Column c)
        {
            if (!c.bind.DataBound || c.bind.TableName != "") return "";
            return item.form.dataSources.UserDataSources[c.bind.Alias].ValueEx;
        }

        public void AddRow(int RowCount = 1, int Position = -1)
        {
            for (int n = 0; n < RowCount; n++)
            {
                int at = Position < 0 || Position > rowCount ? rowCount : Position;
                foreach (var c in columns) c.values.Insert(at, BoundValue(c));
                rowCount++;
            }
        }

        public void DeleteRow(int RowIndex)
        {
            if (RowIndex < 1 || RowIndex > rowCount) throw new COMException("Ligne de matrice invalide : " + RowIndex);
            foreach (var c in columns) c.values.RemoveAt(RowIndex - 1);
            rowCount--;
            selection.Remove(RowIndex);
        }

        public void Clear() { foreach (var c in columns) c.values.Clear(); rowCount = 0; selection.Clear(); }
        public void ClearSelections() => selection.Clear();
        public void SelectRow(int RowIndex, bool Select, bool MultiSelect)
        {
            if (!MultiSelect) selection.Clear();
            if (Select) { if (!selection.Contains(RowIndex)) selection.Add(RowIndex); } else selection.Remove(RowIndex);
        }
        public bool IsRowSelected(int RowIndex) => selection.Contains(RowIndex);
        public int GetNextSelectedRow(int FirstRowToCheck = 0, BoOrderType OrderType = BoOrderType.ot_RowOrder)
        {
            var list = OrderType == BoOrderType.ot_RowOrder ? selection.OrderBy(r => r).ToList() : selection;
            foreach (var r in list) if (r > FirstRowToCheck) return r;
            return -1;
        }

        /// <summary>Copies a row's cells into the user data sources its columns are bound to.</summary>
        public void GetLineData(int RowIndex)
        {
            foreach (var c in columns.Where(c => c.bind.DataBound && c.bind.TableName == ""))
                item.form.dataSources.UserDataSources[c.bind.Alias].ValueEx = c.values[RowIndex - 1];
        }

        public void SetLineData(int RowIndex)
        {
            foreach (var c in columns.Where(c => c.bind.DataBound && c.bind.TableName == ""))
                c.values[RowIndex - 1] = item.form.dataSources.UserDataSources[c.bind.Alias].ValueEx;
        }

        /// <summary>Fills the rows from the DB data source its columns are bound to.</summary>
        public void LoadFromDataSource()
        {
            var bound = columns.FirstOrDefault(c => c.bind.DataBound && c.bind.TableName != "");
            if (bound == null) return;
            var ds = item.form.dataSources.DBDataSources[bound.bind.TableName];
            Clear();
            for (int r = 0; r < ds.Size; r++)
            {
                foreach (var c in columns) c.values.Add(c.bind.DataBound && c.bind.TableName == ds.TableName ? ds.GetValue(c.bind.Alias, r) : "");
                rowCount++;
            }
        }

        public void FlushToDataSource()
        {
            var bound = columns.FirstOrDefault(c => c.bind.DataBound && c.bind.TableName != "");
            if (bound == null) return;
            var ds = item.form.dataSources.DBDataSources[bound.bind.TableName];
            // A row keeps the values of the columns the matrix does not show.
            while (ds.rows.Count > rowCount) ds.rows.RemoveAt(ds.rows.Count - 1);
            for (int r = 0; r < rowCount; r++)
            {
                if (r == ds.rows.Count) ds.rows.Add(ds.EmptyRow());
                foreach (var c in columns.Where(c => c.bind.DataBound && c.bind.TableName == ds.TableName)) ds.SetValue(c.bind.Alias, r, c.values[r]);
            }
        }

        /// <summary>
        /// Does nothing in this stub, whereas the client sizes the matrix's columns to fit their
        /// contents.
        /// </summary>
        public void AutoResizeColumns() { }

        public void Load(XmlElement sp)
        {
            if (sp.HasAttribute("SelectionMode")) SelectionMode = (BoMatrixSelect)int.Parse(sp.GetAttribute("SelectionMode"));
            foreach (XmlElement ce in sp.SelectNodes("columns/action/column"))
            {
                var c = Columns.Add(ce.GetAttribute("uid"), (BoFormItemTypes)int.Parse(ce.GetAttribute("type") == "" ? "16" : ce.GetAttribute("type")));
                c.TitleObject.Caption = ce.GetAttribute("title");
                if (ce.GetAttribute("visible") == "0") c.Visible = false;
                if (ce.GetAttribute("editable") == "0") c.Editable = false;
                if (ce.HasAttribute("val_on")) c.valOn = ce.GetAttribute("val_on");
                if (ce.HasAttribute("val_off")) c.valOff = ce.GetAttribute("val_off");
                if (ce.HasAttribute("ChooseFromListUID")) c.ChooseFromListUID = ce.GetAttribute("ChooseFromListUID");
                if (ce.HasAttribute("ChooseFromListAlias")) c.ChooseFromListAlias = ce.GetAttribute("ChooseFromListAlias");
                if (ce.HasAttribute("linkedObject")) c.LinkedObjectType = ce.GetAttribute("linkedObject");
                var db = ce.SelectSingleNode("databind") as XmlElement;
                if (db != null && db.GetAttribute("databound") == "1") c.bind.SetBound(true, db.GetAttribute("table"), db.GetAttribute("alias"));
                foreach (XmlElement v in ce.SelectNodes("ValidValues/action/ValidValue")) c.validValues.Add(v.GetAttribute("value"), v.GetAttribute("description"));
            }
        }

        /// <summary>A user's click on a cell: row selection, then the click and press events.</summary>
        internal void ClickCell(string col, int row, BoCellClickType type)
        {
            var f = item.form;
            if (type == BoCellClickType.ct_Double) { f.app.RaiseItem(f, BoEventTypes.et_DOUBLE_CLICK, item.UniqueID, col, row); return; }
            if (type == BoCellClickType.ct_Linked) { f.app.RaiseItem(f, BoEventTypes.et_MATRIX_LINK_PRESSED, item.UniqueID, col, row, action: () => FollowLink(col, row)); return; }
            if (!f.app.RaiseItem(f, BoEventTypes.et_CLICK, item.UniqueID, col, row, action: () =>
            {
                if (row > 0 && (SelectionMode == BoMatrixSelect.ms_Single || SelectionMode == BoMatrixSelect.ms_Auto)) SelectRow(row, true, false);
            })) return;
            var c = columns.FirstOrDefault(x => x.UniqueID == col);
            f.app.RaiseItem(f, BoEventTypes.et_ITEM_PRESSED, item.UniqueID, col, row, action: () =>
            {
                if (c != null && c.type == BoFormItemTypes.it_CHECK_BOX && c.Editable && row > 0) c.values[row - 1] = c.values[row - 1] == c.valOn ? c.valOff : c.valOn;
            });
        }

        void FollowLink(string col, int row)
        {
            var c = columns.FirstOrDefault(x => x.UniqueID == col);
            if (c == null || c.LinkedObjectType == "" || row < 1) return;
            SystemForms.OpenObject(item.form.app, c.LinkedObjectType, c.values[row - 1]);
        }
    }
}
