// Stand-in for Microsoft SQL Server (not the real product): byte reader/writer and the TDS tokens it sends.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>Little-endian reader over one client message.</summary>
    public sealed class TdsReader
    {
        readonly byte[] buf;
        public int Pos;
        public TdsReader(byte[] buf, int pos = 0) { this.buf = buf; Pos = pos; }
        public int Remaining => buf.Length - Pos;
        public byte Byte() => buf[Pos++];
        public ushort UShort() { var v = BitConverter.ToUInt16(buf, Pos); Pos += 2; return v; }
        public int Int() { var v = BitConverter.ToInt32(buf, Pos); Pos += 4; return v; }
        public uint UInt() => (uint)Int();
        public long Long() { var v = BitConverter.ToInt64(buf, Pos); Pos += 8; return v; }
        public byte[] Bytes(int n) { var b = new byte[n]; Array.Copy(buf, Pos, b, 0, n); Pos += n; return b; }
        public string Unicode(int byteCount) { var s = Encoding.Unicode.GetString(buf, Pos, byteCount); Pos += byteCount; return s; }
        public string BVarChar() => Unicode(Byte() * 2);
        public string UsVarChar() => Unicode(UShort() * 2);
    }

    /// <summary>Builds a token stream in memory (split into packets when sent).</summary>
    public sealed class TdsWriter
    {
        readonly MemoryStream ms = new MemoryStream();
        public long Length => ms.Length;
        public void Truncate(long length) { ms.SetLength(length); ms.Position = length; }
        public byte[] ToArray() => ms.ToArray();
        public void Clear() => Truncate(0);
        public void Byte(int v) => ms.WriteByte((byte)v);
        public void UShort(int v) { Byte(v); Byte(v >> 8); }
        public void Int(int v) { UShort(v); UShort(v >> 16); }
        public void Long(long v) { Int((int)v); Int((int)(v >> 32)); }
        public void Bytes(byte[] b) => ms.Write(b, 0, b.Length);
        public void Unicode(string s) => Bytes(Encoding.Unicode.GetBytes(s ?? ""));
        public void BVarChar(string s) { s ??= ""; Byte(s.Length); Unicode(s); }
        public void UsVarChar(string s) { s ??= ""; UShort(s.Length); Unicode(s); }
        /// <summary>Overwrites a USHORT written earlier (for length-prefixed tokens).</summary>
        public void PatchUShort(long at, int v)
        {
            var end = ms.Position;
            ms.Position = at; Byte(v); Byte(v >> 8);
            ms.Position = end;
        }
    }

    /// <summary>Token writers (MS-TDS 2.2.7).</summary>
    public static class TdsTokens
    {
        public const ushort DoneFinal = 0x00, DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttn = 0x20;
        public const byte Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
        public const ushort CmdSelect = 0xC1, CmdInsert = 0xC3;
        /// <summary>
        /// Every varchar and nvarchar type info in this stub carries this single collation, while
        /// SQL Server sends each column's own collation.
        /// </summary>
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        /// <summary>
        /// Every ERROR and INFO token names the server with this fixed text, where SQL Server sends
        /// its own server name.
        /// </summary>
        public const string ServerName = "localhost";

        public static void WriteDone(TdsWriter w, byte token, int status, int curCmd, long count)
        {
            w.Byte(token); w.UShort(status); w.UShort(curCmd); w.Long(count);
        }

        /// <summary>ERROR (class 11 and up) or INFO token.</summary>
        public static void WriteMessage(TdsWriter w, bool error, int number, byte state, byte cls, string message, string proc = "", int line = 1)
        {
            w.Byte(error ? 0xAA : 0xAB);
            var at = w.Length; w.UShort(0);
            var start = w.Length;
            w.Int(number); w.Byte(state); w.Byte(cls);
            w.UsVarChar(message); w.BVarChar(ServerName); w.BVarChar(proc); w.Int(line);
            w.PatchUShort(at, (int)(w.Length - start));
        }

        static void EnvChange(TdsWriter w, byte type, Action body)
        {
            w.Byte(0xE3);
            var at = w.Length; w.UShort(0);
            var start = w.Length;
            w.Byte(type); body();
            w.PatchUShort(at, (int)(w.Length - start));
        }

        public static void WriteEnvString(TdsWriter w, byte type, string newValue, string oldValue) =>
            EnvChange(w, type, () => { w.BVarChar(newValue); w.BVarChar(oldValue); });

        public static void WriteEnvBytes(TdsWriter w, byte type, byte[] newValue, byte[] oldValue) =>
            EnvChange(w, type, () => { w.Byte(newValue.Length); w.Bytes(newValue); w.Byte(oldValue.Length); w.Bytes(oldValue); });

        /// <summary>
        /// The stub always acknowledges TDS 7.4 and reports version 15.0.2000, whatever the client
        /// offered. SQL Server answers with the TDS version agreed for the login and its own build
        /// number.
        /// </summary>
        public static void WriteLoginAck(TdsWriter w)
        {
            w.Byte(0xAD);
            var at = w.Length; w.UShort(0);
            var start = w.Length;
            w.Byte(1);                                     // SQL_TSQL
            w.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 }); // TDS 7.4, sent high byte first
            w.BVarChar("Microsoft SQL Server");
            w.Bytes(new byte[] { 15, 0, 0x07, 0xD0 });      // 15.0.2000
            w.PatchUShort(at, (int)(w.Length - start));
        }

        /// <summary>Whether each column is sent as nullable: as declared, or when a NULL turns up in it anyway.</summary>
        public static bool[] NullableColumns(ResultSet rs)
        {
            var nullable = new bool[rs.Columns.Count];
            for (int i = 0; i < nullable.Length; i++)
                nullable[i] = rs.Columns[i].Nullable || rs.Rows.Exists(r => r == null || i >= r.Length || r[i] == null || r[i] is DBNull);
            return nullable;
        }

        public static void WriteColMetadata(TdsWriter w, IList<ResultColumn> cols, bool[] nullable)
        {
            w.Byte(0x81); w.UShort(cols.Count);
            for (int i = 0; i < cols.Count; i++)
            {
                var c = cols[i];
                w.Int(0); // user type
                int flags = nullable[i] ? 0x01 : 0;
                // identity: read-only; others "unknown" (0x08), which SqlClient's mask (0x0B) keeps as updatable
                flags |= c.IsIdentity ? 0x10 : 0x08;
                w.UShort(flags);
                TdsTypes.WriteTypeInfo(w, c, nullable[i]);
                w.BVarChar(c.Name);
            }
        }

        /// <summary>Browse-mode metadata: TABNAME then COLINFO.</summary>
        public static void WriteBrowseInfo(TdsWriter w, IList<ResultColumn> cols)
        {
            var tables = new List<string>();
            foreach (var c in cols)
                if (c.BaseTable != null && !tables.Contains(c.BaseTable)) tables.Add(c.BaseTable);
            w.Byte(0xA4);
            var at = w.Length; w.UShort(0);
            var start = w.Length;
            foreach (var t in tables)
            {
                var parts = t.Split('.');
                w.Byte(parts.Length);
                foreach (var p in parts) w.UsVarChar(p.Trim('[', ']'));
            }
            w.PatchUShort(at, (int)(w.Length - start));

            w.Byte(0xA5);
            at = w.Length; w.UShort(0);
            start = w.Length;
            for (int i = 0; i < cols.Count; i++)
            {
                var c = cols[i];
                w.Byte(i + 1);
                if (c.BaseTable == null) { w.Byte(0); w.Byte(0x04); continue; } // expression
                w.Byte(tables.IndexOf(c.BaseTable) + 1);
                var baseColumn = string.IsNullOrEmpty(c.BaseColumn) ? c.Name : c.BaseColumn;
                bool different = baseColumn != c.Name;
                w.Byte((c.IsKey ? 0x08 : 0) | (different ? 0x20 : 0));
                if (different) w.BVarChar(baseColumn);
            }
            w.PatchUShort(at, (int)(w.Length - start));
        }

        public static void WriteRow(TdsWriter w, IList<ResultColumn> cols, bool[] nullable, object[] row)
        {
            w.Byte(0xD1);
            for (int i = 0; i < cols.Count; i++)
                TdsTypes.WriteValue(w, cols[i], row != null && i < row.Length ? row[i] : null, nullable[i]);
        }

        public static void WriteReturnStatus(TdsWriter w, int status) { w.Byte(0x79); w.Int(status); }

        public static void WriteReturnValue(TdsWriter w, int ordinal, SqlParam p, ResultColumn type)
        {
            w.Byte(0xAC);
            w.UShort(ordinal);
            w.BVarChar(p.Name);
            w.Byte(0x01);   // output parameter
            w.Int(0);       // user type
            w.UShort(0x01); // nullable
            TdsTypes.WriteTypeInfo(w, type);
            TdsTypes.WriteValue(w, type, p.Value);
        }
    }
}
