// Stand-in for Microsoft SQL Server (not the real product): the contract between the TDS
// protocol layer (Tds*.cs) and the T-SQL engine that runs statements on SQLite (Engine/*.cs).
using System;
using System.Collections.Generic;

namespace SqlServerStandIn
{
    /// <summary>One result column, typed by the declared SQL type of the column it came from.</summary>
    public sealed class ResultColumn
    {
        public string Name = "";
        /// <summary>Lower-case SQL Server type name: int, bigint, smallint, tinyint, bit, float, real, decimal, numeric,
        /// money, datetime, datetime2, uniqueidentifier, varchar, nvarchar, char, nchar, text, ntext, varbinary, image.</summary>
        public string SqlType = "nvarchar";
        /// <summary>Declared length in characters/bytes; -1 for max.</summary>
        public int MaxLength = -1;
        public byte Precision = 18, Scale = 0;
        public bool Nullable = true;
        public bool IsIdentity;
        /// <summary>Browse-mode metadata (sent as TABNAME / COLINFO when the client asked for key info).</summary>
        public string BaseTable;   // null for an expression column
        public string BaseColumn;
        public bool IsKey;
    }

    /// <summary>Values are null (NULL), int, long, short, byte, bool, double, float, decimal, string, Guid, DateTime or byte[].</summary>
    public sealed class ResultSet
    {
        public List<ResultColumn> Columns = new List<ResultColumn>();
        public List<object[]> Rows = new List<object[]>();
    }

    /// <summary>One thing a batch produced, in order: a result set, a rows-affected count, or an error.</summary>
    public sealed class BatchItem
    {
        public ResultSet Rows;          // set for a result set (with its own row count)
        public int? RowsAffected;       // set for INSERT/UPDATE/DELETE/SELECT INTO (DONE with count)
        public int ErrorNumber;         // non-zero for an error
        public string ErrorMessage;
        public int ReturnStatus;        // for a procedure call
    }

    /// <summary>A parameter of an RPC call (sp_executesql or a procedure call) or a declared variable.</summary>
    public sealed class SqlParam
    {
        public string Name = "";        // with its leading @
        public string SqlType = "nvarchar";
        public object Value;            // null for NULL
        /// <summary>Output (or input/output) parameter of an RPC. After ExecuteRpc returns, the engine leaves the parameter's
        /// final value in Value of the same SqlParam object it was given; the TDS layer sends it back as RETURNVALUE.</summary>
        public bool IsOutput;
    }

    /// <summary>One client connection's session with the engine.</summary>
    public interface IEngineSession : IDisposable
    {
        /// <summary>Current database name ("master" after login unless the login names one).</summary>
        string Database { get; }
        /// <summary>Switch database; throws EngineException (number 4060) when it does not exist.</summary>
        void UseDatabase(string name);
        /// <summary>Run a T-SQL batch (language event). Errors stop the batch and come back as an item.</summary>
        IList<BatchItem> ExecuteBatch(string sql);
        /// <summary>Run an RPC: sp_executesql (first parameter the statement, second the declarations, then values),
        /// sp_prepexec and friends are not used; otherwise a stored procedure by name with its parameters.</summary>
        IList<BatchItem> ExecuteRpc(string procName, IList<SqlParam> parameters);
    }

    public interface IEngine
    {
        /// <summary>Login check and new session. Throws EngineException(18456, "Login failed for user '...'.") on a bad login.</summary>
        IEngineSession OpenSession(string user, string password, string database, bool integratedSecurity);
    }

    public sealed class EngineException : Exception
    {
        public int Number { get; }
        public EngineException(int number, string message) : base(message) { Number = number; }
    }
}
