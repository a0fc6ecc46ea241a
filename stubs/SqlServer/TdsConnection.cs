// Stand-in for Microsoft SQL Server (not the real product): one client connection speaking TDS 7.4
// (PRELOGIN without encryption, LOGIN7, SQL batch, RPC, attention).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using static SqlServerStandIn.TdsTokens;

namespace SqlServerStandIn
{
    public sealed class TdsConnection
    {
        static int lastSpid = 50;
        // SqlClient wraps a KeyInfo / SchemaOnly command in " SET FMTONLY OFF; SET NO_BROWSETABLE ON;" ... " SET NO_BROWSETABLE OFF;"
        const string OptionList = @"(?:\s*\bSET\s+(?:FMTONLY|NO_BROWSETABLE)\s+(?:ON|OFF)\s*;?)+\s*";
        static readonly Regex LeadingOptions = new Regex("^" + OptionList, RegexOptions.IgnoreCase);
        static readonly Regex TrailingOptions = new Regex(OptionList + "$", RegexOptions.IgnoreCase);
        static readonly Regex SetOption = new Regex(@"(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)", RegexOptions.IgnoreCase);
        static readonly string[] ProcNames = { null, "sp_cursor", "sp_cursoropen", "sp_cursorprepare", "sp_cursorexecute",
            "sp_cursorprepexec", "sp_cursorunprepare", "sp_cursorfetch", "sp_cursoroption", "sp_cursorclose",
            "sp_executesql", "sp_prepare", "sp_execute", "sp_prepexec", "sp_prepexecrpc", "sp_unprepare" };

        readonly TcpClient client;
        readonly NetworkStream stream;
        readonly IEngine engine;
        readonly int spid = Interlocked.Increment(ref lastSpid);
        readonly TdsWriter w = new TdsWriter();
        IEngineSession session;
        int packetSize = 4096;
        byte packetId;
        string loginDatabase, currentDatabase;
        bool browse, fmtOnly;

        public TdsConnection(TcpClient client, IEngine engine)
        {
            this.client = client;
            this.engine = engine;
            client.NoDelay = true;
            stream = client.GetStream();
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    var msg = ReadMessage(out byte type, out byte status);
                    if (msg == null || !Handle(type, status, msg)) break;
                }
            }
            catch (IOException) { }
            catch (SocketException) { }
            catch (Exception e) { Console.Error.WriteLine($"connection {spid}: {e}"); }
            finally
            {
                try { session?.Dispose(); } catch (Exception e) { Console.Error.WriteLine($"connection {spid}: {e.Message}"); }
                client.Dispose();
            }
        }

        /// <summary>Reads packets up to the end-of-message one; null when the client went away.</summary>
        byte[] ReadMessage(out byte type, out byte status)
        {
            type = status = 0;
            var body = new MemoryStream();
            var header = new byte[8];
            bool first = true;
            while (true)
            {
                if (!ReadExactly(header, 8)) return null;
                if (first) { type = header[0]; status = header[1]; first = false; }
                int length = (header[2] << 8) | header[3];
                if (length < 8) return null;
                var data = new byte[length - 8];
                if (!ReadExactly(data, data.Length)) return null;
                body.Write(data, 0, data.Length);
                if ((header[1] & 0x01) != 0) return body.ToArray();
            }
        }

        bool ReadExactly(byte[] buf, int count)
        {
            for (int off = 0; off < count;)
            {
                int n = stream.Read(buf, off, count - off);
                if (n <= 0) return false;
                off += n;
            }
            return true;
        }

        /// <summary>Sends what the writer holds as a tabular-result message, split into packets.</summary>
        void Send()
        {
            var data = w.ToArray();
            w.Clear();
            int max = packetSize - 8, off = 0;
            var packet = new byte[packetSize];
            do
            {
                int n = Math.Min(max, data.Length - off);
                bool last = off + n >= data.Length;
                packet[0] = 0x04; packet[1] = (byte)(last ? 1 : 0);
                packet[2] = (byte)((n + 8) >> 8); packet[3] = (byte)(n + 8);
                packet[4] = (byte)(spid >> 8); packet[5] = (byte)spid;
                packet[6] = ++packetId; packet[7] = 0;
                Array.Copy(data, off, packet, 8, n);
                stream.Write(packet, 0, n + 8);
                off += n;
            } while (off < data.Length);
        }

        bool Handle(byte type, byte status, byte[] msg)
        {
            if (type == 0x12) { PreLogin(); return true; }
            if (type == 0x10) return Login(msg);
            if (session == null) return false;
            if ((status & 0x18) != 0) ResetConnection();
            switch (type)
            {
                case 0x01: Batch(msg); break;
                case 0x03: Rpc(msg); break;
                case 0x06: WriteDone(w, Done, DoneAttn, 0, 0); break; // attention: the request already ran to its end
                // Any other message type, such as a transaction manager request, ends the
                // connection without a reply, whereas SQL Server answers those.
                default: return false;
            }
            Send();
            return true;
        }

        /// <summary>
        /// The client's PRELOGIN options are never read, so every client gets the same fixed reply;
        /// SQL Server reads them, for example to agree on encryption.
        /// </summary>
        void PreLogin()
        {
            // option table: VERSION, ENCRYPTION (NOT_SUP), INSTOPT (instance matches), THREADID (empty), MARS (off)
            var options = new (byte token, byte[] data)[]
            {
                (0x00, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (0x01, new byte[] { 0x02 }), (0x02, new byte[] { 0x00 }),
                (0x03, new byte[0]), (0x04, new byte[] { 0x00 }),
            };
            int offset = options.Length * 5 + 1;
            foreach (var (token, data) in options)
            {
                w.Byte(token); w.Byte(offset >> 8); w.Byte(offset); w.Byte(data.Length >> 8); w.Byte(data.Length);
                offset += data.Length;
            }
            w.Byte(0xFF);
            foreach (var (_, data) in options) w.Bytes(data);
            Send();
        }

        bool Login(byte[] msg)
        {
            string Field(int at) => Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, at), BitConverter.ToUInt16(msg, at + 2) * 2);
            int requestedPacketSize = BitConverter.ToInt32(msg, 8);
            bool integrated = (msg[25] & 0x80) != 0;
            string user = Field(40), database = Field(68);
            var pw = new byte[BitConverter.ToUInt16(msg, 46) * 2];
            Array.Copy(msg, BitConverter.ToUInt16(msg, 44), pw, 0, pw.Length);
            for (int i = 0; i < pw.Length; i++) { int b = pw[i] ^ 0xA5; pw[i] = (byte)(((b & 0x0F) << 4) | (b >> 4)); }
            string password = Encoding.Unicode.GetString(pw);

            try
            {
                // Integrated (Windows) authentication is always refused here, whereas SQL Server
                // accepts it through SSPI.
                if (integrated)
                    throw new EngineException(18452, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.");
                session = engine.OpenSession(user, password, database, false);
            }
            catch (Exception e)
            {
                int number = e is EngineException ee ? ee.Number : 18456;
                WriteMessage(w, true, number, 1, (byte)(number == 4060 ? 11 : 14), e.Message);
                WriteDone(w, Done, DoneError, 0, 0);
                Send();
                return false;
            }

            loginDatabase = currentDatabase = session.Database;
            WriteEnvString(w, 1, currentDatabase, "master");
            WriteMessage(w, false, 5701, 2, 0, $"Changed database context to '{currentDatabase}'.");
            WriteEnvString(w, 2, "us_english", "");
            WriteMessage(w, false, 5703, 1, 0, "Changed language setting to us_english.");
            WriteEnvBytes(w, 7, Collation, new byte[0]);
            WriteLoginAck(w);
            int size = requestedPacketSize < 512 || requestedPacketSize > 32767 ? 4096 : requestedPacketSize;
            WriteEnvString(w, 4, size.ToString(), "4096");
            WriteDone(w, Done, DoneFinal, 0, 0);
            Send();
            packetSize = size;
            return true;
        }

        static void SkipAllHeaders(TdsReader r)
        {
            if (r.Remaining < 4) return;
            int total = r.Int();
            r.Pos += total >= 4 && total - 4 <= r.Remaining ? total - 4 : -4;
        }

        /// <summary>A pooled connection is reused: like sp_reset_connection, go back to the login database.</summary>
        void ResetConnection()
        {
            // Only the browse and FMTONLY switches and the database are reset, whereas SQL
            // Server's sp_reset_connection also resets much other session state, such as temporary
            // tables, open cursors and SET options; a failure to switch back to the login database
            // is ignored and the session stays where it was.
            browse = fmtOnly = false;
            if (!string.Equals(session.Database, loginDatabase, StringComparison.OrdinalIgnoreCase))
                try { session.UseDatabase(loginDatabase); } catch (Exception) { }
        }

        static IList<BatchItem> Execute(Func<IList<BatchItem>> run)
        {
            try { return run() ?? new List<BatchItem>(); }
            catch (EngineException e) { return new[] { new BatchItem { ErrorNumber = e.Number, ErrorMessage = e.Message } }; }
            catch (Exception e)
            {
                Console.Error.WriteLine("engine: " + e);
                return new[] { new BatchItem { ErrorNumber = 50000, ErrorMessage = e.Message } };
            }
        }

        static bool IsError(BatchItem item) => item.ErrorNumber != 0 || item.ErrorMessage != null;

        void Batch(byte[] msg)
        {
            var r = new TdsReader(msg);
            SkipAllHeaders(r);
            string sql = StripOptions(r.Unicode(r.Remaining), out string trailing);
            var items = sql.Trim().Length == 0 ? new BatchItem[0] : Execute(() => session.ExecuteBatch(sql));
            WriteDatabaseChange();
            for (int i = 0; i < items.Count; i++) WriteItem(items[i], Done, i < items.Count - 1, "");
            if (items.Count == 0) WriteDone(w, Done, DoneFinal, 0, 0);
            ApplyOptions(trailing);
        }

        /// <summary>Applies the leading SET FMTONLY / NO_BROWSETABLE statements and cuts them and the trailing ones
        /// (to apply after the statement ran) off.</summary>
        string StripOptions(string sql, out string trailing)
        {
            var lead = LeadingOptions.Match(sql);
            if (lead.Success) { ApplyOptions(lead.Value); sql = sql.Substring(lead.Length); }
            var trail = TrailingOptions.Match(sql);
            trailing = trail.Success ? trail.Value : "";
            return trail.Success ? sql.Substring(0, trail.Index) : sql;
        }

        /// <summary>Browse mode (TABNAME/COLINFO after COLMETADATA) and schema-only mode (no rows) switches.</summary>
        void ApplyOptions(string options)
        {
            foreach (Match m in SetOption.Matches(options))
            {
                bool on = m.Groups[2].Value.Equals("ON", StringComparison.OrdinalIgnoreCase);
                if (m.Groups[1].Value.Equals("FMTONLY", StringComparison.OrdinalIgnoreCase)) fmtOnly = on; else browse = on;
            }
        }

        void Rpc(byte[] msg)
        {
            var r = new TdsReader(msg);
            SkipAllHeaders(r);
            while (r.Remaining > 0)
            {
                int nameLength = r.UShort();
                string proc;
                if (nameLength == 0xFFFF) { int id = r.UShort(); proc = id < ProcNames.Length && ProcNames[id] != null ? ProcNames[id] : "proc " + id; }
                else proc = r.Unicode(nameLength * 2);
                r.UShort(); // option flags
                var parameters = new List<SqlParam>();
                var types = new List<ResultColumn>();
                IList<BatchItem> items;
                var saved = (browse, fmtOnly);
                try
                {
                    while (r.Remaining > 0 && r.Byte() is var b && b != 0xFF && b != 0x80)
                    {
                        r.Pos--;
                        parameters.Add(TdsTypes.ReadParam(r, out var t));
                        types.Add(t);
                    }
                    // SET options inside sp_executesql's statement last only for that call, as on SQL Server
                    if (proc == "sp_executesql" && parameters.Count > 0 && parameters[0].Value is string stmt)
                        parameters[0].Value = StripOptions(stmt, out _);
                    items = Execute(() => session.ExecuteRpc(proc, parameters));
                }
                catch (Exception e)
                {
                    items = new[] { new BatchItem { ErrorNumber = 8016, ErrorMessage = e.Message } };
                    r.Pos = msg.Length; // cannot find the next request after an unreadable parameter
                }
                WriteDatabaseChange();
                foreach (var item in items) WriteItem(item, DoneInProc, true, proc);
                WriteReturnStatus(w, items.Count > 0 ? items[items.Count - 1].ReturnStatus : 0);
                for (int i = 0; i < parameters.Count; i++)
                {
                    if (!parameters[i].IsOutput) continue;
                    long at = w.Length;
                    try { WriteReturnValue(w, i, parameters[i], types[i]); }
                    catch (Exception e) { w.Truncate(at); Console.Error.WriteLine($"output {parameters[i].Name}: {e.Message}"); }
                }
                WriteDone(w, DoneProc, (items.Any(IsError) ? DoneError : 0) | (r.Remaining > 0 ? DoneMore : 0), 0, 0);
                (browse, fmtOnly) = saved;
            }
        }

        /// <summary>
        /// A row count that comes without a result set is always reported with the INSERT command
        /// code, whatever statement produced it, whereas SQL Server reports the kind of statement
        /// that ran.
        /// </summary>
        void WriteItem(BatchItem item, byte token, bool more, string proc)
        {
            int moreFlag = more ? DoneMore : 0;
            if (IsError(item))
            {
                // Engine errors always go out with state 1 and severity 16, whereas SQL Server
                // sends each error's own state and severity.
                WriteMessage(w, true, item.ErrorNumber == 0 ? 50000 : item.ErrorNumber, 1, 16, item.ErrorMessage ?? "", proc);
                WriteDone(w, token, moreFlag | DoneError, 0, 0);
            }
            else if (item.Rows != null && item.Rows.Columns.Count > 0)
            {
                var cols = item.Rows.Columns;
                var nullable = NullableColumns(item.Rows);
                long start = w.Length;
                try
                {
                    WriteColMetadata(w, cols, nullable);
                    if (browse) WriteBrowseInfo(w, cols);
                    if (fmtOnly) { WriteDone(w, token, moreFlag, CmdSelect, 0); return; }
                    foreach (var row in item.Rows.Rows) WriteRow(w, cols, nullable, row);
                    WriteDone(w, token, moreFlag | DoneCount, CmdSelect, item.Rows.Rows.Count);
                }
                catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException)
                {
                    w.Truncate(start);
                    WriteMessage(w, true, 245, 1, 16, "Conversion failed: " + e.Message, proc);
                    WriteDone(w, token, moreFlag | DoneError, 0, 0);
                }
            }
            else if (item.RowsAffected != null) WriteDone(w, token, moreFlag | DoneCount, CmdInsert, item.RowsAffected.Value);
            else WriteDone(w, token, moreFlag, 0, 0);
        }

        void WriteDatabaseChange()
        {
            string db = session.Database;
            if (db == currentDatabase) return;
            WriteEnvString(w, 1, db, currentDatabase);
            WriteMessage(w, false, 5701, 2, 0, $"Changed database context to '{db}'.");
            currentDatabase = db;
        }
    }
}
