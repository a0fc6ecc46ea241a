// Part of a stand-in for Microsoft SQL Server (not the real product): the T-SQL built-in functions
// that SQLite lacks, registered on each SQLite connection as t_* user functions.
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn.Engine
{
    static class Functions
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        static object N(object v) => v is DBNull ? null : v;
        static string S(object v) => Values.AsString(N(v));
        static long L(object v) => N(v) switch { long l => l, double d => (long)Math.Truncate(d), string s => (long)Values.ToStorage(s, TType.BigInt), object o => Convert.ToInt64(o, Inv), _ => 0 };
        static double D(object v) => N(v) switch { long l => l, double d => d, string s => (double)Values.ToStorage(s, TType.Float), object o => Convert.ToDouble(o, Inv), _ => 0 };
        static DateTime Dt(object v) => Values.AsDate(N(v)).Value;

        public static string Part(string p)
        {
            switch (p.ToLowerInvariant())
            {
                case "year": case "yy": case "yyyy": return "year";
                case "quarter": case "qq": case "q": return "quarter";
                case "month": case "mm": case "m": return "month";
                case "dayofyear": case "dy": case "y": return "dayofyear";
                case "day": case "dd": case "d": return "day";
                case "week": case "wk": case "ww": return "week";
                case "weekday": case "dw": case "w": return "weekday";
                case "hour": case "hh": return "hour";
                case "minute": case "mi": case "n": return "minute";
                case "second": case "ss": case "s": return "second";
                case "millisecond": case "ms": return "millisecond";
                default: throw new SqlError(155, $"'{p}' is not a recognized datepart option.");
            }
        }

        public static DateTime DateAdd(string part, long n, DateTime d)
        {
            switch (part)
            {
                case "year": return d.AddYears((int)n);
                case "quarter": return d.AddMonths((int)n * 3);
                case "month": return d.AddMonths((int)n);
                case "week": return d.AddDays(7 * n);
                case "hour": return d.AddHours(n);
                case "minute": return d.AddMinutes(n);
                case "second": return d.AddSeconds(n);
                case "millisecond": return d.AddMilliseconds(n);
                default: return d.AddDays(n);
            }
        }

        static DateTime Trunc(DateTime d, long ticks) => new DateTime(d.Ticks - d.Ticks % ticks);

        public static long DateDiff(string part, DateTime a, DateTime b)
        {
            switch (part)
            {
                case "year": return b.Year - a.Year;
                case "quarter": return (b.Year * 4 + (b.Month - 1) / 3) - (a.Year * 4 + (a.Month - 1) / 3);
                case "month": return (b.Year * 12 + b.Month) - (a.Year * 12 + a.Month);
                case "week": return (long)((b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).TotalDays / 7);
                case "hour": return (long)(Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)).TotalHours;
                case "minute": return (long)(Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)).TotalMinutes;
                case "second": return (long)(Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)).TotalSeconds;
                case "millisecond": return (long)(b - a).TotalMilliseconds;
                default: return (long)(b.Date - a.Date).TotalDays;
            }
        }

        public static long DatePart(string part, DateTime d)
        {
            switch (part)
            {
                case "year": return d.Year;
                case "quarter": return (d.Month - 1) / 3 + 1;
                case "month": return d.Month;
                case "dayofyear": return d.DayOfYear;
                case "week": return (d.DayOfYear + (int)new DateTime(d.Year, 1, 1).DayOfWeek - 1) / 7 + 1;
                // Weekday counts Sunday as 1, as under SQL Server's default DATEFIRST 7; SQL
                // Server follows the session's SET DATEFIRST, which this code has no setting for.
                case "weekday": return (int)d.DayOfWeek + 1;
                case "hour": return d.Hour;
                case "minute": return d.Minute;
                case "second": return d.Second;
                case "millisecond": return d.Millisecond;
                default: return d.Day;
            }
        }

        static string Replace(string s, string a, string b)
        {
            if (s == null || a == null || b == null) return null;
            if (a.Length == 0) return s;
            // Matching always ignores case here, while SQL Server's REPLACE follows the collation
            // of its input and leaves differently cased text alone under a case-sensitive
            // collation.
            return s.Replace(a, b, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>CONVERT(varchar, v, style) for a value whose SQL type is src (scale for decimals).</summary>
        public static string ToStr(object v, string src, long scale, long style, long len)
        {
            v = N(v);
            if (v == null) return null;
            string r;
            switch (src)
            {
                case "datetime": case "smalldatetime": case "date": case "datetime2":
                    var d = Values.AsDate(v).Value;
                    r = src == "date" && style == 0 ? d.ToString("yyyy-MM-dd", Inv) : Values.FormatDate(d, (int)style);
                    break;
                case "float": case "real": r = Values.FormatFloat(D(v)); break;
                // Any style other than 1 gives two decimals without separators, while SQL Server's
                // money style 2 (and 126) gives four decimal places.
                case "money": case "smallmoney": r = D(v).ToString(style == 1 ? "#,0.00" : "0.00", Inv); break;
                case "decimal": case "numeric": r = ((decimal)D(v)).ToString("F" + scale, Inv); break;
                case "int": case "bigint": case "smallint": case "tinyint": case "bit": r = L(v).ToString(Inv); break;
                default: r = Values.AsString(v); break;
            }
            if (len > 0 && r.Length > len)
                r = src is "int" or "bigint" or "smallint" or "tinyint" ? "*" : r.Substring(0, (int)len);
            return r;
        }

        static object Round(object v, long n, long trunc)
        {
            v = N(v);
            if (v == null) return null;
            if (v is long l)
            {
                if (n >= 0) return l;
                long p = (long)Math.Pow(10, -n);
                return trunc != 0 ? l / p * p : (long)Math.Round((double)l / p, MidpointRounding.AwayFromZero) * p;
            }
            double d = D(v);
            if (n >= 0)
            {
                if (trunc != 0) { double p = Math.Pow(10, n); return Math.Truncate(d * p) / p; }
                return (double)Math.Round((decimal)d, (int)Math.Min(n, 28), MidpointRounding.AwayFromZero);
            }
            double q = Math.Pow(10, -n);
            return trunc != 0 ? Math.Truncate(d / q) * q : Math.Round(d / q, MidpointRounding.AwayFromZero) * q;
        }

        public static string LikeToRegex(string pat)
        {
            var sb = new System.Text.StringBuilder("^");
            for (int i = 0; i < pat.Length; i++)
            {
                char c = pat[i];
                if (c == '%') sb.Append(".*");
                else if (c == '_') sb.Append('.');
                else if (c == '[')
                {
                    int j = pat.IndexOf(']', i + 1);
                    if (j < 0) { sb.Append("\\["); continue; }
                    var cls = pat.Substring(i + 1, j - i - 1);
                    sb.Append('[').Append(cls.StartsWith("^") ? "^" + Regex.Escape(cls.Substring(1)).Replace("\\-", "-") : Regex.Escape(cls).Replace("\\-", "-")).Append(']');
                    i = j;
                }
                else sb.Append(Regex.Escape(c.ToString()));
            }
            return sb.Append('$').ToString();
        }

        public static void Register(SqliteConnection c, Session session)
        {
            // Errors raised inside a function reach the caller as a SqliteException; the session keeps the SqlError.
            Func<Func<object>, object> guard = f =>
            {
                try { return f(); }
                catch (SqlError e) { if (session != null) session.PendingError = e; throw; }
                catch (InvalidOperationException) { if (session != null) session.PendingError = Values.DateError(); throw; }
            };
            c.CreateFunction("t_getdate", () => Values.Iso(DateTime.Now), false);
            c.CreateFunction("t_newid", () => Guid.NewGuid().ToString("D").ToUpperInvariant(), false);
            c.CreateFunction<string, object, object, object>("t_dateadd", (p, n, d) => guard(() => N(n) == null || N(d) == null ? null : Values.Iso(DateAdd(p, L(n), Dt(d)))), true);
            c.CreateFunction<string, object, object, object>("t_datediff", (p, a, b) => guard(() => N(a) == null || N(b) == null ? null : (object)DateDiff(p, Dt(a), Dt(b))), true);
            c.CreateFunction<string, object, object>("t_datepart", (p, d) => guard(() => N(d) == null ? null : (object)DatePart(p, Dt(d))), true);
            c.CreateFunction<object, object>("t_todate", v => guard(() => N(v) is string s ? Values.ToStorage(s, TType.DateTime) : Values.ToStorage(N(v), TType.DateTime)), true);
            c.CreateFunction<object, object>("t_toguid", v => N(v) is string s ? (Values.NormGuid(s) ?? s) : N(v), true);
            c.CreateFunction<object, string, long, long, long, object>("t_conv", (v, name, len, prec, scale) => guard(() => Values.ToStorage(N(v), new TType(name, (int)len, (int)prec, (int)scale))), true);
            c.CreateFunction<object, string, long, long, long, object>("t_tostr", (v, src, scale, style, len) => guard(() => ToStr(v, src, scale, style, len)), true);
            c.CreateFunction<object, object>("t_len", v => N(v) == null ? null : (object)(long)S(v).TrimEnd(' ').Length, true);
            c.CreateFunction<object, object, object>("t_left", (v, n) => N(v) == null || N(n) == null ? null : (object)Left(S(v), L(n)), true);
            c.CreateFunction<object, object, object>("t_right", (v, n) => N(v) == null || N(n) == null ? null : (object)Right(S(v), L(n)), true);
            c.CreateFunction<object, object, object, object>("t_substring", (v, st, n) => guard(() => N(v) == null || N(st) == null || N(n) == null ? null : (object)Substring(S(v), L(st), L(n))), true);
            c.CreateFunction<object, object, object, object>("t_replace", (s, a, b) => Replace(S(s), S(a), S(b)), true);
            c.CreateFunction<object, object, object, object>("t_round", (v, n, f) => guard(() => Round(v, L(n), N(f) == null ? 0 : L(f))), true);
            // LIKE here always ignores case and takes no ESCAPE character, while SQL Server
            // follows the collation and accepts an ESCAPE clause.
            c.CreateFunction<object, object, object>("t_like", (v, p) => N(v) == null || N(p) == null ? null : (object)(Regex.IsMatch(S(v), LikeToRegex(S(p)), RegexOptions.IgnoreCase | RegexOptions.Singleline) ? 1L : 0L), true);
        }

        static string Left(string s, long n) { if (n < 0) throw new SqlError(536, "Invalid length parameter passed to the left function."); return n >= s.Length ? s : s.Substring(0, (int)n); }
        static string Right(string s, long n) { if (n < 0) throw new SqlError(536, "Invalid length parameter passed to the right function."); return n >= s.Length ? s : s.Substring(s.Length - (int)n); }
        static string Substring(string s, long start, long len)
        {
            if (len < 0) throw new SqlError(537, "Invalid length parameter passed to the LEFT or SUBSTRING function.");
            long end = start + len; // exclusive, 1-based
            long a = Math.Max(start, 1), b = Math.Min(end, s.Length + 1);
            if (b <= a) return "";
            return s.Substring((int)a - 1, (int)(b - a));
        }
    }
}
