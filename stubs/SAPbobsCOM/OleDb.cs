// Stand-in for the OLE DB client the document merge uses to fill its DataSet (Mono has no OLE DB):
// the command's Transact-SQL runs through the company database's SQL engine (SqlEngine).
using System;
using System.Data;
using System.Globalization;

namespace StandIn.OleDb
{
    /// <summary>A connection to the company database; its connection string names the file
    /// ("Data Source=path").</summary>
    public class OleDbConnection
    {
        public string ConnectionString { get; set; } = "";

        internal SAPbobsCOM.SqlEngine Engine
        {
            get
            {
                string path = ConnectionString;
                foreach (var part in ConnectionString.Split(';'))
                {
                    var kv = part.Split(new[] { '=' }, 2);
                    if (kv.Length == 2 && kv[0].Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase)) path = kv[1].Trim();
                }
                return SAPbobsCOM.SqlEngine.Open(path);
            }
        }
    }

    public class OleDbCommand
    {
        public string CommandText { get; set; }
        public OleDbConnection Connection { get; set; }
        public OleDbCommand(string cmdText, OleDbConnection connection) { CommandText = cmdText; Connection = connection; }
    }

    /// <summary>Fills a DataSet's table with the rows of its select command, appending to a table
    /// of that name that already exists, as a data adapter does.</summary>
    public class OleDbDataAdapter
    {
        public OleDbCommand SelectCommand { get; set; }

        public int Fill(DataSet dataSet, string srcTable)
        {
            var rows = SelectCommand.Connection.Engine.QueryTable(SelectCommand.CommandText);
            var target = dataSet.Tables.Contains(srcTable) ? dataSet.Tables[srcTable] : dataSet.Tables.Add(srcTable);
            foreach (System.Data.DataColumn c in rows.Columns)
                if (!target.Columns.Contains(c.ColumnName)) target.Columns.Add(c.ColumnName, c.DataType);
            foreach (DataRow r in rows.Rows)
            {
                var n = target.NewRow();
                foreach (System.Data.DataColumn c in rows.Columns)
                    n[c.ColumnName] = r[c] is DBNull || target.Columns[c.ColumnName].DataType == c.DataType || target.Columns[c.ColumnName].DataType == typeof(object) ? r[c] : Convert.ChangeType(r[c], target.Columns[c.ColumnName].DataType, CultureInfo.InvariantCulture);
                target.Rows.Add(n);
            }
            return rows.Rows.Count;
        }
    }
}
