// Part of a stand-in for Microsoft SQL Server (not the real product): SQL Server data types as the
// engine sees them, and the conversions between client values, SQLite storage and result values.
// Storage: uniqueidentifier as upper-case text, datetime as 'yyyy-MM-dd HH:mm:ss.fff' text,
// integers and bit as INTEGER, float/real/decimal/money as REAL, strings as TEXT, binary as BLOB.
using System;
using System.Globalization;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    /// <summary>A SQL Server type: lower-case name, length (-1 max), precision and scale.</summary>
    public sealed class TType
    {
        public readonly string Name;
        public readonly int Len;
        public readonly byte Prec, Scale;

        public TType(string name, int len = -1, int prec = 0, int scale = 0)
        {
            Name = name; Len = len; Prec = (byte)prec; Scale = (byte)scale;
        }

        public static readonly TType Int = new TType("int", 4, 10), BigInt = new TType("bigint", 8, 19),
            SmallInt = new TType("smallint", 2, 5), Bit = new TType("bit", 1, 1), Float = new TType("float", 8, 53),
            DateTime = new TType("datetime", 8, 23, 3), Guid = new TType("uniqueidentifier", 16),
            Null = new TType("null"), NVarChar = new TType("nvarchar", 4000), Money = new TType("money", 8, 19, 4),
            Numeric38 = new TType("numeric", 17, 38, 0), SysName = new TType("nvarchar", 128);

        public static TType Str(int len, bool national = false) => new TType(national ? "nvarchar" : "varchar", len);
        public static TType Dec(int p, int s) => new TType("decimal", 17, Math.Min(38, Math.Max(1, p)), Math.Min(Math.Max(0, s), 38));

        public bool IsNull => Name == "null";
        public bool IsString => Name is "varchar" or "nvarchar" or "char" or "nchar" or "text" or "ntext" or "sysname" or "xml";
        public bool IsNational => Name is "nvarchar" or "nchar" or "ntext" or "sysname" or "xml";
        public bool IsInteger => Name is "int" or "bigint" or "smallint" or "tinyint" or "bit";
        public bool IsApprox => Name is "float" or "real";
        public bool IsExact => Name is "decimal" or "numeric" or "money" or "smallmoney";
        public bool IsNumeric => IsInteger || IsApprox || IsExact;
        public bool IsDate => Name is "datetime" or "smalldatetime" or "date" or "datetime2" or "time" or "datetimeoffset";
        public bool IsGuid => Name == "uniqueidentifier";
        public bool IsBinary => Name is "varbinary" or "binary" or "image" or "timestamp" or "rowversion";
        /// <summary>Stored as text in SQLite (so text comparison rules apply).</summary>
        public bool IsTextStored => IsString || IsDate || IsGuid;

        /// <summary>SQL Server data type precedence (higher wins).</summary>
        public int Precedence => Name switch
        {
            "datetimeoffset" => 34, "datetime2" => 33, "datetime" => 31, "smalldatetime" => 30, "date" => 29, "time" => 28,
            "float" => 25, "real" => 24, "decimal" or "numeric" => 23, "money" => 22, "smallmoney" => 21,
            "bigint" => 20, "int" => 19, "smallint" => 18, "tinyint" => 17, "bit" => 16,
            "ntext" => 15, "text" => 14, "image" => 13, "timestamp" or "rowversion" => 12, "uniqueidentifier" => 11,
            "nvarchar" or "sysname" or "xml" => 10, "nchar" => 9, "varchar" => 8, "char" => 7, "varbinary" => 6, "binary" => 5,
            _ => 0
        };

        /// <summary>The type of a result that mixes a and b (CASE branches, UNION, COALESCE, arithmetic).</summary>
        public static TType Common(TType a, TType b)
        {
            if (a == null || a.IsNull) return b ?? Null;
            if (b == null || b.IsNull) return a;
            if (a.IsString && b.IsString)
            {
                bool nat = a.IsNational || b.IsNational;
                if (a.Name is "text" or "ntext" || b.Name is "text" or "ntext") return new TType(nat ? "ntext" : "text", -1);
                int len = a.Len < 0 || b.Len < 0 ? -1 : Math.Max(a.Len, b.Len);
                return new TType(nat ? "nvarchar" : "varchar", len);
            }
            if (a.IsExact && b.IsExact && a.Name is "decimal" or "numeric" && b.Name is "decimal" or "numeric")
            {
                int s = Math.Max(a.Scale, b.Scale), i = Math.Max(a.Prec - a.Scale, b.Prec - b.Scale);
                return Dec(Math.Min(38, i + s), s);
            }
            var w = a.Precedence >= b.Precedence ? a : b;
            if (w.Name is "decimal" or "numeric")
            {
                var o = w == a ? b : a;
                if (o.IsInteger) return Dec(Math.Max(w.Prec - w.Scale, o.Prec) + w.Scale, w.Scale);
            }
            return w;
        }

        /// <summary>Type from a parsed data type; CAST/CONVERT default lengths when forCast.</summary>
        public static TType FromRef(DataTypeReference r, bool forCast = false)
        {
            string name;
            var ps = (r as ParameterizedDataTypeReference)?.Parameters;
            if (r is SqlDataTypeReference s) name = s.SqlDataTypeOption.ToString().ToLowerInvariant();
            else name = r.Name.BaseIdentifier.Value.ToLowerInvariant();
            int P(int i, int def) => ps != null && ps.Count > i ? (ps[i] is MaxLiteral ? -1 : int.Parse(ps[i].Value)) : def;
            switch (name)
            {
                case "sysname": return SysName;
                case "integer": case "int": return Int;
                case "bigint": return BigInt;
                case "smallint": return SmallInt;
                case "tinyint": return new TType("tinyint", 1, 3);
                case "bit": return Bit;
                case "float": return P(0, 53) <= 24 ? new TType("real", 4, 24) : Float;
                case "real": return new TType("real", 4, 24);
                case "decimal": case "numeric": return new TType(name, 17, P(0, 18), P(1, 0));
                case "money": return Money;
                case "smallmoney": return new TType("smallmoney", 4, 10, 4);
                case "datetime": case "smalldatetime": case "date": case "datetime2": case "time": case "datetimeoffset":
                    // Every date and time type gets precision 23 and scale 3 here, and any written
                    // fractional-seconds precision is ignored, whereas SQL Server gives date
                    // precision 10, scale 0 and datetime2 precision 27, default scale 7.
                    return new TType(name, 8, 23, 3);
                case "uniqueidentifier": return Guid;
                case "varchar": case "nvarchar": case "char": case "nchar": case "varbinary": case "binary":
                    return new TType(name, P(0, forCast ? 30 : 1));
                case "text": case "ntext": case "image": case "xml": return new TType(name, -1);
                case "timestamp": case "rowversion": return new TType("timestamp", 8);
                default: return new TType(name, -1);
            }
        }

        /// <summary>The type named as the contract's ResultColumn.SqlType lists them.</summary>
        public ResultColumn ToColumn(string name)
        {
            var c = new ResultColumn { Name = name ?? "" };
            switch (Name)
            {
                // A bare NULL result column is reported as nvarchar(1) here, whereas SQL Server
                // reports an untyped NULL column as int.
                case "null": c.SqlType = "nvarchar"; c.MaxLength = 1; break;
                case "smalldatetime": case "date": case "datetimeoffset": c.SqlType = "datetime"; break;
                case "time": c.SqlType = "nvarchar"; c.MaxLength = 16; break;
                case "smallmoney": c.SqlType = "money"; break;
                case "sysname": c.SqlType = "nvarchar"; c.MaxLength = 128; break;
                case "xml": c.SqlType = "ntext"; break;
                case "binary": c.SqlType = "varbinary"; c.MaxLength = Len; break;
                case "timestamp": case "rowversion": c.SqlType = "varbinary"; c.MaxLength = 8; break;
                default: c.SqlType = Name; c.MaxLength = Len; break;
            }
            if (c.SqlType is "decimal" or "numeric") { c.Precision = Prec == 0 ? (byte)18 : Prec; c.Scale = Scale; }
            else if (c.SqlType == "money") { c.Precision = 19; c.Scale = 4; }
            if (c.SqlType is "varchar" or "nvarchar" or "char" or "nchar" or "varbinary")
            {
                int max = c.SqlType is "nvarchar" or "nchar" ? 4000 : 8000;
                if (c.MaxLength > max || c.MaxLength == 0) c.MaxLength = -1;
            }
            return c;
        }

        /// <summary>SQLite column declaration (affinity and collation).</summary>
        public string SqliteDecl => IsInteger ? "INT" : (IsApprox || IsExact) ? "REAL" : IsBinary ? "BLOB" : "TEXT COLLATE NOCASE";

        public override string ToString()
        {
            if (Name is "decimal" or "numeric") return $"{Name}({Prec},{Scale})";
            if (Name is "varchar" or "nvarchar" or "char" or "nchar" or "varbinary" or "binary") return $"{Name}({(Len < 0 ? "max" : Len.ToString())})";
            return Name;
        }

        /// <summary>Parse a type name as written in catalog text, e.g. "decimal(18,2)".</summary>
        static readonly System.Collections.Concurrent.ConcurrentDictionary<string, TType> parsed = new System.Collections.Concurrent.ConcurrentDictionary<string, TType>(StringComparer.OrdinalIgnoreCase);
        public static TType Parse(string text) => parsed.GetOrAdd(text, ParseNew);
        static TType ParseNew(string text)
        {
            var p = new TSql160Parser(true);
            var f = p.Parse(new System.IO.StringReader("DECLARE @x " + text), out var errs);
            if (errs.Count > 0) return NVarChar;
            var st = (DeclareVariableStatement)((TSqlScript)f).Batches[0].Statements[0];
            return FromRef(st.Declarations[0].DataType);
        }
    }

    /// <summary>An error that SQL Server would raise: number and message.</summary>
    public sealed class SqlError : Exception
    {
        public readonly int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }

    public static class Values
    {
        public static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static readonly CultureInfo Us = new CultureInfo("en-US");
        public const string IsoFormat = "yyyy-MM-dd HH:mm:ss.fff";
        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
        static readonly string[] DateFormats = {
            "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
            "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFF", "yyyyMMdd HH:mm",
            "M/d/yyyy", "M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm", "M/d/yyyy H:mm:ss.FFF", "M/d/yyyy htt", "M/d/yy",
            "M-d-yyyy", "M.d.yyyy", "M-d-yyyy H:mm:ss", "MMM d yyyy h:mmtt", "MMM d yyyy h:mm tt", "MMM d yyyy", "MMM dd yyyy", "d MMM yyyy", "dd MMM yyyy HH:mm:ss",
            "MMMM d, yyyy", "MMMM d yyyy", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss", "yyyy.MM.dd", "HH:mm:ss", "HH:mm", "h:mm tt", "h:mm:ss tt" };

        public static string Iso(DateTime d) => d.ToString(IsoFormat, Inv);

        /// <summary>A date from text as SQL Server (us_english, mdy) reads it; null if it is no date.</summary>
        public static DateTime? ParseDate(string s)
        {
            if (s == null) return null;
            s = s.Trim();
            if (s.Length == 0) return Base1900;
            if (s.Length >= 19 && s[4] == '-' && s[10] == ' ' && DateTime.TryParseExact(s, "yyyy-MM-dd HH:mm:ss.fff", Inv, DateTimeStyles.None, out var q)) return q;
            if (DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces | DateTimeStyles.NoCurrentDateDefault, out var d))
                return d.Year < 2 ? Base1900.Add(d.TimeOfDay) : d;
            if (DateTime.TryParse(s, Us, DateTimeStyles.AllowWhiteSpaces, out d)) return d;
            return null;
        }

        /// <summary>Any value as a date: DateTime, text, or a number of days since 1900-01-01.</summary>
        public static DateTime? AsDate(object v)
        {
            switch (v)
            {
                case null: return null;
                case DateTime d: return d;
                case string s: return ParseDate(s) ?? throw DateError();
                case long l: return Base1900.AddDays(l);
                case int i: return Base1900.AddDays(i);
                case double f: return Base1900.AddDays(f);
                case decimal m: return Base1900.AddDays((double)m);
                default: return ParseDate(Convert.ToString(v, Inv)) ?? throw DateError();
            }
        }

        public static SqlError DateError() => new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        public static SqlError GuidError() => new SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.");

        public static string NormGuid(string s)
        {
            if (s == null) return null;
            return System.Guid.TryParse(s.Trim(), out var g) ? g.ToString("D").ToUpperInvariant() : null;
        }

        static bool IsNum(object v) => v is long || v is int || v is short || v is byte || v is double || v is float || v is decimal;

        /// <summary>Convert a value (client object or SQLite value) to the storage form of type t.</summary>
        public static object ToStorage(object v, TType t)
        {
            if (v == null || v is DBNull) return null;
            if (t == null || t.IsNull) return Plain(v);
            if (t.IsInteger)
            {
                switch (v)
                {
                    case bool b: return b ? 1L : 0L;
                    case long l: return t.Name == "bit" ? (l != 0 ? 1L : 0L) : l;
                    case int i: return t.Name == "bit" ? (i != 0 ? 1L : 0L) : (long)i;
                    case short h: return (long)h;
                    case byte y: return (long)y;
                    case double f: return t.Name == "bit" ? (f != 0 ? 1L : 0L) : (long)Math.Truncate(f);
                    case float f2: return (long)Math.Truncate(f2);
                    case decimal m: return t.Name == "bit" ? (m != 0 ? 1L : 0L) : (long)decimal.Truncate(m);
                    case DateTime d: return (long)Math.Round((d - Base1900).TotalDays);
                    case string s:
                        s = s.Trim();
                        if (t.Name == "bit") { if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1L; if (s.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0L; }
                        if (long.TryParse(s, NumberStyles.AllowLeadingSign | NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite, Inv, out var r))
                            return t.Name == "bit" ? (r != 0 ? 1L : 0L) : r;
                        if (s.Length == 0) return 0L;
                        throw new SqlError(245, $"Conversion failed when converting the varchar value '{s}' to data type {t.Name}.");
                    default: return Convert.ToInt64(v, Inv);
                }
            }
            if (t.IsApprox || t.IsExact)
            {
                // Every exact and approximate value goes through a double, so decimal and money
                // values beyond about 15 significant digits lose digits here, unlike SQL Server,
                // which keeps decimal and money exact.
                double r;
                switch (v)
                {
                    case bool b: r = b ? 1 : 0; break;
                    case string s:
                        s = s.Trim().TrimStart('$');
                        if (!double.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, Inv, out r))
                        {
                            if (s.Length == 0 && t.IsApprox) r = 0;
                            else throw new SqlError(8114, $"Error converting data type varchar to {t.Name}.");
                        }
                        break;
                    case DateTime d: r = (d - Base1900).TotalDays; break;
                    default: r = Convert.ToDouble(v, Inv); break;
                }
                if (t.Name is "decimal" or "numeric") r = Math.Round(r, t.Scale, MidpointRounding.AwayFromZero);
                else if (t.IsExact) r = Math.Round(r, 4, MidpointRounding.AwayFromZero);
                return r;
            }
            if (t.IsDate)
            {
                var d = AsDate((v is byte[]) ? null : v);
                if (d == null) return null;
                var dv = d.Value;
                if (t.Name == "date") dv = dv.Date;
                if (t.Name == "smalldatetime") dv = new DateTime(dv.Year, dv.Month, dv.Day, dv.Hour, dv.Minute, 0).AddMinutes(dv.Second >= 30 ? 1 : 0);
                // Milliseconds are kept as given, whereas SQL Server datetime rounds its
                // fractional seconds to steps of .000, .003 or .007.
                return Iso(dv);
            }
            if (t.IsGuid)
            {
                switch (v)
                {
                    case System.Guid g: return g.ToString("D").ToUpperInvariant();
                    case byte[] b when b.Length == 16: return new System.Guid(b).ToString("D").ToUpperInvariant();
                    default: return NormGuid(Convert.ToString(v, Inv)) ?? throw GuidError();
                }
            }
            if (t.IsBinary)
            {
                switch (v)
                {
                    case byte[] b: return b;
                    // Text becomes one Latin-1 byte per character whatever the source type,
                    // whereas SQL Server converts nvarchar text to two UTF-16 bytes per character.
                    case string s: return System.Text.Encoding.Latin1.GetBytes(s);
                    case System.Guid g: return g.ToByteArray();
                    case long l: var a = BitConverter.GetBytes((int)l); Array.Reverse(a); return a;
                    default: return System.Text.Encoding.Latin1.GetBytes(Convert.ToString(v, Inv));
                }
            }
            // strings
            string str = AsString(v);
            if (t.Name is "char" or "nchar" && t.Len > 0 && str.Length < t.Len) str = str.PadRight(t.Len);
            // A string longer than the type's length is returned whole, whereas SQL Server
            // truncates it on CAST and raises an error when it is put into a shorter column.
            return str;
        }

        /// <summary>A value as SQL Server turns it into text when it is put into a character column.</summary>
        public static string AsString(object v)
        {
            switch (v)
            {
                case null: return null;
                case string s: return s;
                case bool b: return b ? "1" : "0";
                case System.Guid g: return g.ToString("D").ToUpperInvariant();
                case DateTime d: return FormatDate(d, 0);
                case double f: return FormatFloat(f);
                case float f2: return FormatFloat(f2);
                case decimal m: return m.ToString(Inv);
                case byte[] b: return System.Text.Encoding.Latin1.GetString(b);
                default: return Convert.ToString(v, Inv);
            }
        }

        /// <summary>float to varchar, style 0 (at most 6 significant digits).</summary>
        public static string FormatFloat(double f)
        {
            if (f == Math.Floor(f) && Math.Abs(f) < 1e6) return ((long)f).ToString(Inv);
            var s = f.ToString("G6", Inv);
            if (s.Contains("E")) { var m = s.Split('E'); int e = int.Parse(m[1], Inv); s = m[0] + "e" + (e < 0 ? "-" : "+") + Math.Abs(e).ToString("000", Inv); }
            return s;
        }

        /// <summary>datetime to text by CONVERT style.</summary>
        public static string FormatDate(DateTime d, int style)
        {
            switch (style)
            {
                case 1: return d.ToString("MM/dd/yy", Inv);
                case 101: return d.ToString("MM/dd/yyyy", Inv);
                case 2: return d.ToString("yy.MM.dd", Inv);
                case 102: return d.ToString("yyyy.MM.dd", Inv);
                case 3: return d.ToString("dd/MM/yy", Inv);
                case 103: return d.ToString("dd/MM/yyyy", Inv);
                case 4: return d.ToString("dd.MM.yy", Inv);
                case 104: return d.ToString("dd.MM.yyyy", Inv);
                case 5: return d.ToString("dd-MM-yy", Inv);
                case 105: return d.ToString("dd-MM-yyyy", Inv);
                case 6: return d.ToString("dd MMM yy", Inv);
                case 106: return d.ToString("dd MMM yyyy", Inv);
                case 7: return d.ToString("MMM dd, yy", Inv);
                case 107: return d.ToString("MMM dd, yyyy", Inv);
                case 8: case 108: return d.ToString("HH:mm:ss", Inv);
                case 10: return d.ToString("MM-dd-yy", Inv);
                case 110: return d.ToString("MM-dd-yyyy", Inv);
                case 11: return d.ToString("yy/MM/dd", Inv);
                case 111: return d.ToString("yyyy/MM/dd", Inv);
                case 12: return d.ToString("yyMMdd", Inv);
                case 112: return d.ToString("yyyyMMdd", Inv);
                case 20: case 120: return d.ToString("yyyy-MM-dd HH:mm:ss", Inv);
                case 21: case 121: return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);
                case 23: return d.ToString("yyyy-MM-dd", Inv);
                case 126: return d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv);
                case 9: case 109: return d.ToString("MMM ", Inv) + d.Day.ToString(Inv).PadLeft(2) + d.ToString(" yyyy h:mm:ss:ffftt", Inv);
                case 13: case 113: return d.ToString("dd MMM yyyy HH:mm:ss:fff", Inv);
                case 14: case 114: return d.ToString("HH:mm:ss:fff", Inv);
                // Any style number not listed above falls back to this style 0 form, whereas SQL
                // Server formats its other styles its own way and rejects style numbers it does
                // not know.
                default: return d.ToString("MMM ", Inv) + d.Day.ToString(Inv).PadLeft(2) + d.ToString(" yyyy ", Inv) + d.ToString("h:mmtt", Inv).PadLeft(7);
            }
        }

        /// <summary>A SQLite-bindable form of a client value whose type is not known.</summary>
        public static object Plain(object v)
        {
            switch (v)
            {
                case null: case DBNull _: return null;
                case System.Guid g: return g.ToString("D").ToUpperInvariant();
                case DateTime d: return Iso(d);
                case bool b: return b ? 1L : 0L;
                case decimal m: return (double)m;
                case float f: return (double)f;
                case int i: return (long)i;
                case short h: return (long)h;
                case byte y: return (long)y;
                default: return v;
            }
        }

        static readonly decimal[] Zeros = BuildZeros();
        static decimal[] BuildZeros() { var z = new decimal[29]; for (int i = 0; i < 29; i++) z[i] = new decimal(0, 0, 0, false, (byte)i); return z; }

        /// <summary>A SQLite value as the result value of column type t.</summary>
        public static object FromStorage(object v, TType t)
        {
            if (v == null || v is DBNull) return null;
            // Conversion failures other than SqlError give NULL here, whereas SQL Server raises a
            // conversion error for a stored value it cannot convert.
            try
            {
                switch (t.Name)
                {
                    case "int": return v is string si ? (int)(long)ToStorage(si, t) : (int)ToLong(v);
                    case "bigint": return v is string sb ? (long)ToStorage(sb, t) : ToLong(v);
                    case "smallint": return (short)ToLong(v is string s1 ? ToStorage(s1, t) : v);
                    case "tinyint": return (byte)ToLong(v is string s2 ? ToStorage(s2, t) : v);
                    case "bit": return ToLong(v is string s3 ? ToStorage(s3, t) : v) != 0;
                    case "float": return v is string sf ? (double)ToStorage(sf, t) : Convert.ToDouble(v, Inv);
                    case "real": return (float)(v is string sr ? (double)ToStorage(sr, t) : Convert.ToDouble(v, Inv));
                    case "decimal": case "numeric": case "money": case "smallmoney":
                        {
                            double f = v is string sd ? (double)ToStorage(sd, TType.Float) : Convert.ToDouble(v, Inv);
                            int scale = t.IsExact && t.Name.EndsWith("money") ? 4 : Math.Min((int)t.Scale, 28);
                            decimal m = (decimal)f;
                            return decimal.Round(m, scale, MidpointRounding.AwayFromZero) + Zeros[scale];
                        }
                    case "datetime": case "smalldatetime": case "date": case "datetime2": case "datetimeoffset":
                        return v is string sdt ? (ParseDate(sdt) ?? (object)null) : AsDate(v);
                    case "time": return v is string st ? (ParseDate(st)?.ToString("HH:mm:ss.fffffff", Inv) ?? st) : AsString(v);
                    case "uniqueidentifier":
                        if (v is byte[] gb && gb.Length == 16) return new System.Guid(gb);
                        return System.Guid.TryParse(Convert.ToString(v, Inv), out var g) ? g : (object)null;
                    case "varbinary": case "binary": case "image": case "timestamp": case "rowversion":
                        return v is byte[] ? v : ToStorage(v, t);
                    case "null": return null;
                    default:
                        if (v is double dd) return FormatFloat(dd);
                        return AsString(v);
                }
            }
            catch (SqlError) { throw; }
            catch (Exception) { return null; }
        }

        static long ToLong(object v) => v switch
        {
            long l => l, int i => i, double d => (long)Math.Truncate(d), bool b => b ? 1 : 0,
            _ => Convert.ToInt64(v, Inv)
        };

        /// <summary>A SQL literal for a storage value (used when values are inlined).</summary>
        public static string Literal(object v)
        {
            switch (v)
            {
                case null: return "NULL";
                case string s: return "'" + s.Replace("'", "''") + "'";
                case long l: return l.ToString(Inv);
                case double d:
                    if (!double.IsFinite(d)) return "NULL";
                    var ds = d.ToString("R", Inv);
                    return ds.Contains('.') || ds.Contains('E') ? ds : ds + ".0";
                case byte[] b: return "X'" + Convert.ToHexString(b) + "'";
                default: return Literal(Plain(v));
            }
        }
    }
}
