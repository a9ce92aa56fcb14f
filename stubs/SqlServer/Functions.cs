// Stand-in for SQL Server: T-SQL built-in functions that SQLite lacks (CAST/CONVERT with SQL
// Server types and date styles, DATEADD, DATEDIFF, DATEPART), registered on each connection.
using System;
using System.Globalization;

namespace SqlServerStandIn
{
    public static class Functions
    {
        public static object Convert(string typeName, object v, object style)
        {
            if (v == null) return null;
            SqlType t = SqlType.Parse(typeName);
            if (t == null) return v;
            var inv = CultureInfo.InvariantCulture;
            switch (t.Name)
            {
                case "int": case "bigint": case "smallint": case "tinyint":
                    if (v is long) return v;
                    if (v is double dv) return (long)Math.Truncate(dv);
                    {
                        string s = SqlType.ToText(v).Trim();
                        if (long.TryParse(s, NumberStyles.Integer, inv, out long l)) return l;
                        if (double.TryParse(s, NumberStyles.Float, inv, out double dd)) return (long)Math.Truncate(dd);
                        throw new SqlServerError(245, "Conversion failed when converting the varchar value '" + s + "' to data type int.");
                    }
                case "bit":
                    return SqlType.ToBool(v) ? 1L : 0L;
                case "float": case "real": case "decimal": case "money": case "smallmoney":
                    {
                        double d;
                        if (v is long l) d = l;
                        else if (v is double x) d = x;
                        else d = double.Parse(SqlType.ToText(v).Trim(), NumberStyles.Float, inv);
                        if (t.Name == "decimal") d = Math.Round(d, t.Scale);
                        if (t.Name == "decimal" && t.Scale == 0) return (long)d;
                        return d;
                    }
                case "datetime": case "smalldatetime": case "datetime2": case "date":
                    {
                        DateTime dt = SqlType.ToDateTime(v);
                        if (t.Name == "date") dt = dt.Date;
                        return SqlType.FormatDate(dt);
                    }
                case "uniqueidentifier":
                    return Guid.Parse(SqlType.ToText(v)).ToString().ToUpperInvariant();
                case "binary": case "varbinary":
                    return v is byte[] ? v : System.Text.Encoding.Unicode.GetBytes(SqlType.ToText(v));
                default:
                    {
                        string s;
                        if (style != null && !(v is long) && !(v is double) && LooksLikeDate(v, out DateTime dt))
                            s = FormatStyle(dt, System.Convert.ToInt32(style));
                        else s = SqlType.ToText(v);
                        if (t.Length > 0 && s.Length > t.Length) s = s.Substring(0, t.Length);
                        return s;
                    }
            }
        }

        static bool LooksLikeDate(object v, out DateTime dt)
        {
            dt = default;
            try { dt = SqlType.ToDateTime(v); return true; } catch { return false; }
        }

        static string FormatStyle(DateTime dt, int style)
        {
            var inv = CultureInfo.InvariantCulture;
            switch (style)
            {
                case 101: return dt.ToString("MM/dd/yyyy", inv);
                case 1: return dt.ToString("MM/dd/yy", inv);
                case 102: return dt.ToString("yyyy.MM.dd", inv);
                case 103: return dt.ToString("dd/MM/yyyy", inv);
                case 104: return dt.ToString("dd.MM.yyyy", inv);
                case 105: return dt.ToString("dd-MM-yyyy", inv);
                case 106: return dt.ToString("dd MMM yyyy", inv);
                case 107: return dt.ToString("MMM dd, yyyy", inv);
                case 108: return dt.ToString("HH:mm:ss", inv);
                case 110: return dt.ToString("MM-dd-yyyy", inv);
                case 111: return dt.ToString("yyyy/MM/dd", inv);
                case 112: return dt.ToString("yyyyMMdd", inv);
                case 120: return dt.ToString("yyyy-MM-dd HH:mm:ss", inv);
                case 121: return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", inv);
                case 126: return dt.ToString("yyyy-MM-ddTHH:mm:ss.fff", inv);
                default: return dt.ToString("MMM d yyyy h:mmtt", inv);
            }
        }

        static string Part(string part)
        {
            switch (part.ToLowerInvariant())
            {
                case "yy": case "yyyy": case "year": return "year";
                case "qq": case "q": case "quarter": return "quarter";
                case "mm": case "m": case "month": return "month";
                case "dy": case "y": case "dayofyear": return "dayofyear";
                case "dd": case "d": case "day": return "day";
                case "wk": case "ww": case "week": return "week";
                case "dw": case "weekday": return "weekday";
                case "hh": case "hour": return "hour";
                case "mi": case "n": case "minute": return "minute";
                case "ss": case "s": case "second": return "second";
                case "ms": case "millisecond": return "millisecond";
                default: return part.ToLowerInvariant();
            }
        }

        public static object DateAdd(string part, object n, object d)
        {
            if (n == null || d == null) return null;
            DateTime dt = SqlType.ToDateTime(d);
            double k = System.Convert.ToDouble(n, CultureInfo.InvariantCulture);
            switch (Part(part))
            {
                case "year": dt = dt.AddYears((int)k); break;
                case "quarter": dt = dt.AddMonths(3 * (int)k); break;
                case "month": dt = dt.AddMonths((int)k); break;
                case "dayofyear": case "day": case "weekday": dt = dt.AddDays((int)k); break;
                case "week": dt = dt.AddDays(7 * (int)k); break;
                case "hour": dt = dt.AddHours((int)k); break;
                case "minute": dt = dt.AddMinutes((int)k); break;
                case "second": dt = dt.AddSeconds((int)k); break;
                case "millisecond": dt = dt.AddMilliseconds((int)k); break;
            }
            return SqlType.FormatDate(dt);
        }

        public static object DateDiff(string part, object a, object b)
        {
            if (a == null || b == null) return null;
            DateTime x = SqlType.ToDateTime(a), y = SqlType.ToDateTime(b);
            switch (Part(part))
            {
                case "year": return (long)(y.Year - x.Year);
                case "quarter": return (long)((y.Year - x.Year) * 4 + (y.Month - 1) / 3 - (x.Month - 1) / 3);
                case "month": return (long)((y.Year - x.Year) * 12 + y.Month - x.Month);
                case "week": return (long)Math.Floor((y.Date.AddDays(-(int)y.DayOfWeek) - x.Date.AddDays(-(int)x.DayOfWeek)).TotalDays / 7);
                case "hour": return (long)((y.Date - x.Date).TotalHours + y.Hour - x.Hour);
                case "minute": return (long)Math.Floor((Trunc(y, TimeSpan.TicksPerMinute) - Trunc(x, TimeSpan.TicksPerMinute)).TotalMinutes);
                case "second": return (long)Math.Floor((Trunc(y, TimeSpan.TicksPerSecond) - Trunc(x, TimeSpan.TicksPerSecond)).TotalSeconds);
                case "millisecond": return (long)(y - x).TotalMilliseconds;
                default: return (long)(y.Date - x.Date).TotalDays;
            }
        }

        static DateTime Trunc(DateTime d, long unit) => new DateTime(d.Ticks - d.Ticks % unit);

        public static object DatePart(string part, object d)
        {
            if (d == null) return null;
            DateTime dt = SqlType.ToDateTime(d);
            switch (Part(part))
            {
                case "year": return (long)dt.Year;
                case "quarter": return (long)((dt.Month - 1) / 3 + 1);
                case "month": return (long)dt.Month;
                case "dayofyear": return (long)dt.DayOfYear;
                case "day": return (long)dt.Day;
                case "week": return (long)CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dt, CalendarWeekRule.FirstDay, DayOfWeek.Sunday);
                case "weekday": return (long)dt.DayOfWeek + 1;
                case "hour": return (long)dt.Hour;
                case "minute": return (long)dt.Minute;
                case "second": return (long)dt.Second;
                case "millisecond": return (long)dt.Millisecond;
                default: return null;
            }
        }

        public static object DateName(string part, object d)
        {
            if (d == null) return null;
            DateTime dt = SqlType.ToDateTime(d);
            switch (Part(part))
            {
                case "month": return dt.ToString("MMMM", CultureInfo.InvariantCulture);
                case "weekday": return dt.DayOfWeek.ToString();
                default: return System.Convert.ToString(DatePart(part, d), CultureInfo.InvariantCulture);
            }
        }
    }
}
