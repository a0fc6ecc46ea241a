// Stand-in for Microsoft SQL Server (not the real product): SQL types <-> TDS type info and values.
using System;
using System.Globalization;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn
{
    public static class TdsTypes
    {
        /// <summary>Code page of the server collation (SQL_Latin1_General_CP1_CI_AS) for varchar data.</summary>
        public static readonly Encoding Ansi;
        static readonly DateTime Epoch = new DateTime(1900, 1, 1);
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        static TdsTypes()
        {
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            // All varchar, char and text data is encoded in code page 1252 here, to match the one
            // collation the stub declares. SQL Server encodes each column by its own collation.
            Ansi = Encoding.GetEncoding(1252);
        }

        enum Kind { Guid, Int, Bit, Float, Decimal, Money, DateTime, DateTime2, Ansi, Unicode, Binary }

        static Kind KindOf(string sqlType, out int size)
        {
            size = 0;
            switch ((sqlType ?? "").ToLowerInvariant())
            {
                case "uniqueidentifier": return Kind.Guid;
                case "bigint": size = 8; return Kind.Int;
                case "int": size = 4; return Kind.Int;
                case "smallint": size = 2; return Kind.Int;
                case "tinyint": size = 1; return Kind.Int;
                case "bit": return Kind.Bit;
                case "float": size = 8; return Kind.Float;
                case "real": size = 4; return Kind.Float;
                case "decimal": case "numeric": return Kind.Decimal;
                // smallmoney goes out in 8 bytes like money, where SQL Server sends it in 4.
                case "money": case "smallmoney": return Kind.Money;
                // smalldatetime and date are both sent as an 8-byte datetime here. SQL Server uses
                // 4 bytes for smalldatetime and its own DATEN type for date.
                case "datetime": case "smalldatetime": case "date": return Kind.DateTime;
                case "datetime2": return Kind.DateTime2;   // any year: the 2010/2011 source's dates before 1753
                case "varchar": case "char": size = 8000; return Kind.Ansi;
                // text goes out here as varchar(max) in PLP chunks, while SQL Server sends text
                // columns as the TEXT type with a text pointer.
                case "text": return Kind.Ansi;
                // xml travels as nvarchar here, where SQL Server sends it as the XML type.
                case "nvarchar": case "nchar": case "sysname": case "xml": size = 4000; return Kind.Unicode;
                case "varbinary": case "binary": case "timestamp": case "rowversion": size = 8000; return Kind.Binary;
                // image likewise goes as varbinary(max) instead of as the IMAGE type.
                case "image": return Kind.Binary;
                default: return Kind.Unicode;
            }
        }

        /// <summary>Long types and lengths past the in-row limit are sent as PLP (varchar(max) and friends).</summary>
        static bool IsPlp(ResultColumn c, Kind k, int limit) =>
            (k == Kind.Ansi || k == Kind.Unicode || k == Kind.Binary) && (limit == 0 || c.MaxLength <= 0 || c.MaxLength > limit);

        /// <summary>A NOT NULL column of a fixed-size type goes as the fixed type (INT4, not INTN): SqlClient reads it so.</summary>
        public static bool IsFixed(ResultColumn c, bool nullable)
        {
            var k = KindOf(c.SqlType, out _);
            return !nullable && (k == Kind.Int || k == Kind.Bit || k == Kind.Float || k == Kind.Money || k == Kind.DateTime);
        }

        public static void WriteTypeInfo(TdsWriter w, ResultColumn c, bool nullable = true)
        {
            var k = KindOf(c.SqlType, out int size);
            bool plp = IsPlp(c, k, size);
            if (IsFixed(c, nullable))
            {
                w.Byte(k switch
                {
                    Kind.Int => size == 8 ? 0x7F : size == 4 ? 0x38 : size == 2 ? 0x34 : 0x30,
                    Kind.Bit => 0x32, Kind.Float => size == 8 ? 0x3E : 0x3B, Kind.Money => 0x3C, _ => 0x3D,
                });
                return;
            }
            switch (k)
            {
                case Kind.Guid: w.Byte(0x24); w.Byte(16); break;
                case Kind.Int: w.Byte(0x26); w.Byte(size); break;
                case Kind.Bit: w.Byte(0x68); w.Byte(1); break;
                case Kind.Float: w.Byte(0x6D); w.Byte(size); break;
                case Kind.Decimal:
                    var (prec, scale) = PrecScale(c);
                    // The decimal type is always declared, and each value sent, in 17 bytes. SQL
                    // Server uses 5, 9, 13 or 17 bytes depending on precision.
                    w.Byte(0x6A); w.Byte(17); w.Byte(prec); w.Byte(scale); break;
                case Kind.Money: w.Byte(0x6E); w.Byte(8); break;
                case Kind.DateTime: w.Byte(0x6F); w.Byte(8); break;
                // datetime2 is always declared with scale 7 here, whatever the column's scale. SQL
                // Server sends the column's own scale.
                case Kind.DateTime2: w.Byte(0x2A); w.Byte(7); break;
                case Kind.Ansi: w.Byte(0xA7); w.UShort(plp ? 0xFFFF : c.MaxLength); w.Bytes(TdsTokens.Collation); break;
                case Kind.Unicode: w.Byte(0xE7); w.UShort(plp ? 0xFFFF : c.MaxLength * 2); w.Bytes(TdsTokens.Collation); break;
                case Kind.Binary: w.Byte(0xA5); w.UShort(plp ? 0xFFFF : c.MaxLength); break;
            }
        }

        static (byte, byte) PrecScale(ResultColumn c)
        {
            byte prec = c.Precision == 0 ? (byte)18 : Math.Min(c.Precision, (byte)38);
            return (prec, Math.Min(c.Scale, prec));
        }

        /// <summary>Writes one value of a column, converting it to the column's type. Throws FormatException,
        /// InvalidCastException or OverflowException when it cannot be converted.</summary>
        public static void WriteValue(TdsWriter w, ResultColumn c, object v, bool nullable = true)
        {
            var k = KindOf(c.SqlType, out int size);
            bool plp = IsPlp(c, k, size);
            bool fix = IsFixed(c, nullable); // fixed types carry no length byte
            if (v == null || v is DBNull)
            {
                if (k == Kind.Ansi || k == Kind.Unicode || k == Kind.Binary) { if (plp) w.Long(-1); else w.UShort(0xFFFF); }
                else w.Byte(0);
                return;
            }
            switch (k)
            {
                case Kind.Guid: w.Byte(16); w.Bytes(ToGuid(v).ToByteArray()); break;
                case Kind.Int:
                    if (!fix) w.Byte(size);
                    var n = ToLong(v);
                    if (size == 8) w.Long(n);
                    else if (size == 4) w.Int(checked((int)n));
                    else if (size == 2) w.UShort(checked((short)n));
                    else w.Byte(checked((byte)n));
                    break;
                case Kind.Bit: if (!fix) w.Byte(1); w.Byte(ToBool(v) ? 1 : 0); break;
                case Kind.Float:
                    var d = ToDouble(v);
                    if (!fix) w.Byte(size);
                    if (size == 8) w.Long(BitConverter.DoubleToInt64Bits(d)); else w.Int(BitConverter.SingleToInt32Bits((float)d));
                    break;
                case Kind.Decimal: WriteDecimal(w, ToDecimal(v), PrecScale(c).Item2); break;
                case Kind.Money:
                    var units = (long)Math.Round(ToDecimal(v) * 10000m, MidpointRounding.AwayFromZero);
                    if (!fix) w.Byte(8);
                    w.Int((int)(units >> 32)); w.Int((int)units);
                    break;
                case Kind.DateTime:
                    var dt = ToDateTime(v);
                    int days = (dt.Date - Epoch).Days;
                    long ticks = (long)(dt.TimeOfDay.Ticks / (double)TimeSpan.TicksPerMillisecond * 0.3 + 0.5);
                    if (ticks >= 300L * 86400) { days++; ticks = 0; }
                    if (!fix) w.Byte(8);
                    w.Int(days); w.Int((int)ticks);
                    break;
                case Kind.DateTime2: // scale 7: 100 ns units of the day (5 bytes), days since 0001-01-01 (3 bytes)
                    var d2 = ToDateTime(v);
                    w.Byte(8);
                    for (int i = 0; i < 5; i++) w.Byte((int)((d2.TimeOfDay.Ticks >> (8 * i)) & 0xFF));
                    for (int i = 0; i < 3; i++) w.Byte(((d2.Date - DateTime.MinValue).Days >> (8 * i)) & 0xFF);
                    break;
                default:
                    var bytes = k == Kind.Binary ? ToBytes(v) : k == Kind.Ansi ? Ansi.GetBytes(ToStr(v)) : Encoding.Unicode.GetBytes(ToStr(v));
                    if (plp)
                    {
                        w.Long(bytes.Length);
                        if (bytes.Length > 0) { w.Int(bytes.Length); w.Bytes(bytes); }
                        w.Int(0);
                    }
                    else
                    {
                        if (bytes.Length > 0xFFFE) Array.Resize(ref bytes, 0xFFFE); // cannot exceed a USHORT length
                        w.UShort(bytes.Length); w.Bytes(bytes);
                    }
                    break;
            }
        }

        static void WriteDecimal(TdsWriter w, decimal d, int scale)
        {
            d = Math.Round(d, Math.Min(scale, 28), MidpointRounding.AwayFromZero);
            var bits = decimal.GetBits(d);
            int sc = (bits[3] >> 16) & 0xFF;
            var m = ((BigInteger)(uint)bits[2] << 64) | ((BigInteger)(uint)bits[1] << 32) | (uint)bits[0];
            if (scale > sc) m *= BigInteger.Pow(10, scale - sc);
            var mag = m.ToByteArray(isUnsigned: true, isBigEndian: false);
            w.Byte(17);
            w.Byte(bits[3] < 0 && !m.IsZero ? 0 : 1);
            var b16 = new byte[16];
            Array.Copy(mag, b16, Math.Min(16, mag.Length));
            w.Bytes(b16);
        }

        // ---- conversions of engine values to the column type ----

        static Guid ToGuid(object v) => v switch
        {
            Guid g => g,
            byte[] b when b.Length == 16 => new Guid(b),
            string s => Guid.Parse(s.Trim()),
            _ => throw new InvalidCastException($"cannot convert {v.GetType().Name} to uniqueidentifier"),
        };

        static long ToLong(object v) => v switch
        {
            bool b => b ? 1 : 0,
            string s => s.Trim().Contains('.') ? (long)decimal.Parse(s.Trim(), NumberStyles.Float, Inv) : long.Parse(s.Trim(), NumberStyles.Integer, Inv),
            double or float or decimal => (long)Convert.ToDecimal(v, Inv),
            _ => Convert.ToInt64(v, Inv),
        };

        static bool ToBool(object v) => v switch
        {
            bool b => b,
            string s => s.Trim() == "1" || s.Trim().Equals("true", StringComparison.OrdinalIgnoreCase) ? true
                : s.Trim() == "0" || s.Trim().Equals("false", StringComparison.OrdinalIgnoreCase) ? false
                : throw new FormatException($"Conversion failed when converting the value '{s}' to data type bit."),
            _ => Convert.ToDouble(v, Inv) != 0,
        };

        static double ToDouble(object v) => v is string s ? double.Parse(s.Trim(), NumberStyles.Float, Inv) : Convert.ToDouble(v, Inv);

        static decimal ToDecimal(object v) => v switch
        {
            string s => decimal.Parse(s.Trim(), NumberStyles.Float, Inv),
            double d => (decimal)d,
            float f => (decimal)f,
            _ => Convert.ToDecimal(v, Inv),
        };

        static DateTime ToDateTime(object v) => v switch
        {
            DateTime d => d,
            DateTimeOffset o => o.DateTime,
            string s => DateTime.Parse(s.Trim(), Inv, DateTimeStyles.AllowWhiteSpaces),
            double d => Epoch.AddDays(d),   // SQL Server's float-to-datetime rule
            _ => throw new InvalidCastException($"cannot convert {v.GetType().Name} to datetime"),
        };

        static string ToStr(object v) => v switch
        {
            string s => s,
            Guid g => g.ToString().ToUpperInvariant(),
            DateTime d => d.ToString(d.TimeOfDay.Ticks == 0 ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss.fff", Inv),
            bool b => b ? "1" : "0",
            byte[] b => Encoding.UTF8.GetString(b),
            _ => Convert.ToString(v, Inv),
        };

        static byte[] ToBytes(object v) => v switch
        {
            byte[] b => b,
            Guid g => g.ToByteArray(),
            string s => Ansi.GetBytes(s),
            long l => BitConverter.GetBytes(l),
            int i => BitConverter.GetBytes(i),
            _ => throw new InvalidCastException($"cannot convert {v.GetType().Name} to varbinary"),
        };

        // ---- RPC parameters (MS-TDS 2.2.6.6) ----

        /// <summary>Reads one RPC parameter; <paramref name="type"/> describes its TDS type for a RETURNVALUE.</summary>
        public static SqlParam ReadParam(TdsReader r, out ResultColumn type)
        {
            var p = new SqlParam { Name = r.BVarChar() };
            p.IsOutput = (r.Byte() & 0x01) != 0;
            byte t = r.Byte();
            type = new ResultColumn { Name = p.Name };
            int n;
            switch (t)
            {
                case 0x24: // GUIDTYPE
                    r.Byte(); p.SqlType = "uniqueidentifier";
                    n = r.Byte();
                    p.Value = n == 0 ? null : new Guid(r.Bytes(16));
                    break;
                case 0x26: // INTN
                    n = r.Byte();
                    p.SqlType = n == 8 ? "bigint" : n == 4 ? "int" : n == 2 ? "smallint" : "tinyint";
                    n = r.Byte();
                    p.Value = n switch { 0 => null, 1 => (object)r.Byte(), 2 => (short)r.UShort(), 4 => r.Int(), _ => r.Long() };
                    break;
                case 0x68: // BITN
                    r.Byte(); p.SqlType = "bit";
                    p.Value = r.Byte() == 0 ? null : (object)(r.Byte() != 0);
                    break;
                case 0x6D: // FLTN
                    p.SqlType = r.Byte() == 4 ? "real" : "float";
                    n = r.Byte();
                    p.Value = n == 0 ? null : n == 4 ? BitConverter.Int32BitsToSingle(r.Int()) : (object)BitConverter.Int64BitsToDouble(r.Long());
                    break;
                case 0x6A: case 0x6C: // DECIMALN, NUMERICN
                    r.Byte(); type.Precision = r.Byte(); type.Scale = r.Byte(); p.SqlType = "decimal";
                    n = r.Byte();
                    if (n > 0)
                    {
                        bool neg = r.Byte() == 0;
                        var mag = new BigInteger(r.Bytes(n - 1), isUnsigned: true);
                        var d = (decimal)mag;
                        for (int i = 0; i < type.Scale; i++) d /= 10;
                        p.Value = neg ? -d : d;
                    }
                    break;
                case 0x6E: // MONEYN
                    p.SqlType = r.Byte() == 4 ? "smallmoney" : "money";
                    n = r.Byte();
                    if (n == 4) p.Value = r.Int() / 10000m;
                    else if (n == 8) { long hi = r.Int(); long lo = r.UInt(); p.Value = ((hi << 32) | lo) / 10000m; }
                    break;
                case 0x6F: // DATETIMN
                    p.SqlType = r.Byte() == 4 ? "smalldatetime" : "datetime";
                    n = r.Byte();
                    if (n == 4) { int days = r.UShort(); p.Value = Epoch.AddDays(days).AddMinutes(r.UShort()); }
                    else if (n == 8) { int days = r.Int(); uint ticks = r.UInt(); p.Value = Epoch.AddDays(days).AddMilliseconds((int)(ticks / 0.3 + 0.5)); }
                    break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD: // BIGVARCHR, BIGCHAR, NVARCHAR, NCHAR, BIGVARBIN, BIGBINARY
                {
                    int max = r.UShort();
                    bool bin = t == 0xA5 || t == 0xAD, uni = t == 0xE7 || t == 0xEF;
                    if (!bin) r.Bytes(5); // collation
                    p.SqlType = t switch { 0xA7 => "varchar", 0xAF => "char", 0xE7 => "nvarchar", 0xEF => "nchar", 0xA5 => "varbinary", _ => "binary" };
                    type.MaxLength = max == 0xFFFF ? -1 : uni ? max / 2 : max;
                    byte[] data;
                    if (max == 0xFFFF) data = ReadPlp(r);
                    else { n = r.UShort(); data = n == 0xFFFF ? null : r.Bytes(n); }
                    p.Value = data == null ? null : bin ? data : uni ? (object)Encoding.Unicode.GetString(data) : Ansi.GetString(data);
                    break;
                }
                case 0x23: case 0x63: case 0x22: // TEXT, NTEXT, IMAGE
                {
                    r.Int(); // max length
                    if (t != 0x22) r.Bytes(5);
                    p.SqlType = t == 0x23 ? "text" : t == 0x63 ? "ntext" : "image";
                    type.MaxLength = -1;
                    n = r.Int();
                    var data = n == -1 ? null : r.Bytes(n);
                    p.Value = data == null ? null : t == 0x22 ? data : t == 0x63 ? (object)Encoding.Unicode.GetString(data) : Ansi.GetString(data);
                    break;
                }
                default:
                    // Parameters of the date, time, datetime2, datetimeoffset, xml or sql_variant
                    // types, among others, raise NotSupportedException here; SQL Server accepts
                    // them.
                    throw new NotSupportedException($"The parameter type 0x{t:X2} of {p.Name} is not supported.");
            }
            type.SqlType = p.SqlType;
            return p;
        }

        static byte[] ReadPlp(TdsReader r)
        {
            if ((ulong)r.Long() == ulong.MaxValue) return null;
            var ms = new System.IO.MemoryStream();
            for (int n; (n = r.Int()) != 0;) ms.Write(r.Bytes(n), 0, n);
            return ms.ToArray();
        }
    }
}
