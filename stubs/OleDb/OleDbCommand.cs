// STAND-IN, not the real OLE DB provider (see OleDbConnection.cs): the command, its parameters
// and its reader, each a thin layer over System.Data.SqlClient. A command on a Jet connection is
// only read through OleDbDataAdapter.Fill. Only the members the project's code calls are here.
using System.Collections.Generic;
using System.Data.SqlClient;

namespace System.Data.OleDb
{
    public sealed class OleDbCommand : IDisposable
    {
        // The SqlCommand every setting goes to; the data adapter and command builder use it too.
        internal readonly SqlCommand Sql = new SqlCommand();
        private OleDbConnection _connection;
        private readonly OleDbParameterCollection _parameters = new OleDbParameterCollection();
        private OleDbDataReader _reader;

        public OleDbCommand() { }

        public OleDbCommand(string commandText)
        {
            CommandText = commandText;
        }

        public OleDbCommand(string commandText, OleDbConnection connection)
        {
            CommandText = commandText;
            Connection = connection;
        }

        public string CommandText
        {
            get { return Sql.CommandText; }
            set { Sql.CommandText = value; }
        }

        public CommandType CommandType
        {
            get { return Sql.CommandType; }
            set { Sql.CommandType = value; }
        }

        public int CommandTimeout
        {
            get { return Sql.CommandTimeout; }
            set { Sql.CommandTimeout = value; }
        }

        public OleDbConnection Connection
        {
            get { return _connection; }
            set
            {
                _connection = value;
                Sql.Connection = value == null ? null : value.Sql;
            }
        }

        public OleDbParameterCollection Parameters
        {
            get { return _parameters; }
        }

        public int ExecuteNonQuery()
        {
            return Prepared().ExecuteNonQuery();
        }

        public object ExecuteScalar()
        {
            return Prepared().ExecuteScalar();
        }

        public OleDbDataReader ExecuteReader()
        {
            _reader = new OleDbDataReader(Prepared().ExecuteReader());
            return _reader;
        }

        public void Dispose()
        {
            if (_reader != null) _reader.Close();
            Sql.Dispose();
        }

        // The SqlCommand with the parameters as they stand now.
        internal SqlCommand Prepared()
        {
            if (_connection == null)
                throw new InvalidOperationException("ExecuteReader: Connection property has not been initialized.");
            if (_connection.Sql == null)
                throw new NotSupportedException("The Jet data file stand-in answers only SELECT through OleDbDataAdapter.Fill.");
            Sql.Parameters.Clear();
            foreach (OleDbParameter p in _parameters.Items)
                Sql.Parameters.AddWithValue(p.ParameterName, p.Value ?? DBNull.Value);
            return Sql;
        }
    }

    public sealed class OleDbParameter
    {
        internal string ParameterName;
        public object Value { get; set; }
    }

    public sealed class OleDbParameterCollection
    {
        internal readonly List<OleDbParameter> Items = new List<OleDbParameter>();

        public OleDbParameter AddWithValue(string parameterName, object value)
        {
            OleDbParameter p = new OleDbParameter();
            p.ParameterName = parameterName;
            p.Value = value;
            Items.Add(p);
            return p;
        }
    }

    public sealed class OleDbDataReader
    {
        private readonly SqlDataReader _reader;

        internal OleDbDataReader(SqlDataReader reader)
        {
            _reader = reader;
        }

        // A rowset read to its end frees the connection for the next command, as the provider's
        // forward-only rowset does.
        public bool Read()
        {
            if (_reader.IsClosed) return false;
            if (_reader.Read()) return true;
            _reader.Close();
            return false;
        }

        public object this[int ordinal]
        {
            get { return _reader[ordinal]; }
        }

        internal void Close()
        {
            _reader.Close();
        }
    }
}
