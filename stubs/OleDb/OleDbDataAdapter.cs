// STAND-IN, not the real OLE DB provider (see OleDbConnection.cs): the data adapter and command
// builder wrap SqlDataAdapter and SqlCommandBuilder; on a Jet connection the adapter fills from
// the data file (SELECT * FROM <table> [WHERE <filter>], the filter as DataTable.Select reads it).
// Only the members the project's code calls are here.
using System.Data.SqlClient;
using System.Text.RegularExpressions;

namespace System.Data.OleDb
{
    public sealed class OleDbDataAdapter : IDisposable
    {
        internal readonly SqlDataAdapter Sql = new SqlDataAdapter();
        private OleDbCommand _select;

        public OleDbDataAdapter() { }

        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection)
        {
            SelectCommand = new OleDbCommand(selectCommandText, selectConnection);
        }

        public OleDbCommand SelectCommand
        {
            get { return _select; }
            set
            {
                _select = value;
                Sql.SelectCommand = value == null ? null : value.Sql;
            }
        }

        public int Fill(DataTable dataTable)
        {
            if (IsJet) return FillJet(dataTable, 0, 0);
            Prepare();
            return Sql.Fill(dataTable);
        }

        public int Fill(DataSet dataSet, string srcTable)
        {
            return Fill(dataSet, 0, 0, srcTable);
        }

        public int Fill(DataSet dataSet, int startRecord, int maxRecords, string srcTable)
        {
            if (IsJet)
            {
                DataTable t = dataSet.Tables.Contains(srcTable) ? dataSet.Tables[srcTable] : dataSet.Tables.Add(srcTable);
                return FillJet(t, startRecord, maxRecords);
            }
            Prepare();
            return Sql.Fill(dataSet, startRecord, maxRecords, srcTable);
        }

        public int Update(DataTable dataTable)
        {
            Prepare();
            return Sql.Update(dataTable);
        }

        public int Update(DataSet dataSet, string srcTable)
        {
            Prepare();
            return Sql.Update(dataSet, srcTable);
        }

        public void Dispose()
        {
            Sql.Dispose();
        }

        private bool IsJet
        {
            get { return _select != null && _select.Connection != null && _select.Connection.JetFile != null; }
        }

        // The select command as it stands now (its text may have changed since it was set).
        private void Prepare()
        {
            if (_select != null) Sql.SelectCommand = _select.Prepared();
        }

        private static readonly Regex JetSelect = new Regex(
            @"^\s*SELECT\s+\*\s+FROM\s+\[?(?<table>[^\]\s;]+)\]?(\s+WHERE\s+(?<where>.*?))?\s*;?\s*$",
            RegexOptions.IgnoreCase | RegexOptions.Singleline);

        private int FillJet(DataTable target, int startRecord, int maxRecords)
        {
            OleDbConnection cn = _select.Connection;
            // The real adapter opens a closed connection for Fill and closes it again afterwards.
            // On a Jet connection this stub throws instead, unless Open has already read the data
            // file.
            if (cn.JetData == null)
                throw new InvalidOperationException("Fill: the connection is not open.");
            Match m = JetSelect.Match(_select.CommandText ?? "");
            if (!m.Success)
                throw new NotSupportedException("The Jet data file stand-in answers only SELECT * FROM <table> [WHERE ...]: " + _select.CommandText);
            string table = m.Groups["table"].Value;
            if (!cn.JetData.Tables.Contains(table))
                throw new InvalidOperationException("The Microsoft Jet database engine cannot find the input table or query '" + table + "'.");
            DataTable src = cn.JetData.Tables[table];
            DataRow[] rows = m.Groups["where"].Success ? src.Select(m.Groups["where"].Value) : src.Select();

            // Columns come from the source only when the target has none. The real adapter's
            // default MissingSchemaAction.Add would also add source columns that a non-empty
            // target lacks; here those columns are dropped.
            if (target.Columns.Count == 0)
                foreach (DataColumn c in src.Columns)
                    target.Columns.Add(c.ColumnName, c.DataType);
            int n = 0;
            target.BeginLoadData();
            for (int i = startRecord; i < rows.Length && (maxRecords <= 0 || n < maxRecords); i++, n++)
            {
                object[] values = new object[target.Columns.Count];
                for (int c = 0; c < values.Length; c++)
                {
                    string name = target.Columns[c].ColumnName;
                    values[c] = src.Columns.Contains(name) ? rows[i][name] : DBNull.Value;
                }
                target.LoadDataRow(values, true);
            }
            target.EndLoadData();
            return n;
        }
    }

    public sealed class OleDbCommandBuilder
    {
        private readonly SqlCommandBuilder _sql;

        public OleDbCommandBuilder(OleDbDataAdapter adapter)
        {
            _sql = new SqlCommandBuilder(adapter.Sql);
        }

        public ConflictOption ConflictOption
        {
            get { return _sql.ConflictOption; }
            set { _sql.ConflictOption = value; }
        }
    }
}
