// Stand-in for SQL Server: the TDS data types, how column types are told to the client and how
// values are written to and read from the wire.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>A SQL Server column type, as parsed from a declared type such as "nvarchar(50)".</summary>
    public sealed class SqlType
    {
        public string Name;      // lower case SQL Server name: int, nvarchar, datetime...
        public int Length;       // characters or bytes; -1 for max
        public byte Precision;
        public byte Scale;

        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        public static SqlType Parse(string declared)
        {
            if (string.IsNullOrWhiteSpace(declared)) return null;
            string text = declared.Trim().Replace("[", "").Replace("]", "").ToLowerInvariant();
            string name = text;
            string args = null;
            int paren = text.IndexOf('(');
            if (paren >= 0)
            {
                name = text.Substring(0, paren).Trim();
                int close = text.IndexOf(')', paren);
                args = close > paren ? text.Substring(paren + 1, close - paren - 1) : text.Substring(paren + 1);
            }
            name = name.Replace(" identity", "").Trim();
            if (name.EndsWith(" max")) { name = name.Substring(0, name.Length - 4).Trim(); args = "max"; }
            var t = new SqlType { Name = name, Length = 0 };
            string[] parts = args == null ? new string[0] : args.Split(',');
            switch (name)
            {
                case "integer": t.Name = "int"; break;
                case "int": case "bigint": case "smallint": case "tinyint": case "bit":
                case "float": case "real": case "money": case "smallmoney": case "datetime": case "smalldatetime":
                case "date": case "uniqueidentifier": break;
                case "double": case "double precision": t.Name = "float"; break;
                case "decimal": case "numeric":
                    t.Name = "decimal";
                    t.Precision = (byte)(parts.Length > 0 && byte.TryParse(parts[0].Trim(), out byte p) ? p : 18);
                    t.Scale = (byte)(parts.Length > 1 && byte.TryParse(parts[1].Trim(), out byte s) ? s : 0);
                    break;
                case "datetime2": case "time": case "datetimeoffset":
                    t.Scale = (byte)(parts.Length > 0 && byte.TryParse(parts[0].Trim(), out byte sc) ? sc : 7);
                    break;
                case "char": case "varchar": case "nchar": case "nvarchar": case "sysname":
                case "binary": case "varbinary":
                    if (name == "sysname") { t.Name = "nvarchar"; t.Length = 128; break; }
                    if (parts.Length == 0) t.Length = 1;
                    else if (parts[0].Trim() == "max" || parts[0].Trim() == "-1") t.Length = -1;
                    else if (int.TryParse(parts[0].Trim(), out int len)) t.Length = len > 8000 ? -1 : len;
                    else t.Length = -1;
                    break;
                case "text": case "ntext": case "xml": t.Name = "nvarchar"; t.Length = -1; break;
                case "image": t.Name = "varbinary"; t.Length = -1; break;
                case "timestamp": case "rowversion": t.Name = "varbinary"; t.Length = 8; break;
                default:
                    if (name.Contains("int")) t.Name = "int";
                    else if (name.Contains("char") || name.Contains("clob") || name.Contains("text")) { t.Name = "nvarchar"; t.Length = -1; }
                    else if (name.Contains("blob")) { t.Name = "varbinary"; t.Length = -1; }
                    else if (name.Contains("real") || name.Contains("floa") || name.Contains("doub")) t.Name = "float";
                    else return null;
                    break;
            }
            return t;
        }

        public bool IsString => Name == "char" || Name == "varchar" || Name == "nchar" || Name == "nvarchar";
        public bool IsBinary => Name == "binary" || Name == "varbinary";

        /// <summary>True when the value goes as a partially length-prefixed stream (max types).</summary>
        public bool IsPlp => (IsString && (Length < 0 || Length * 2 > 8000)) || (IsBinary && (Length < 0 || Length > 8000));

        public string ToDeclaration()
        {
            if (IsString || IsBinary) return Name + "(" + (Length < 0 ? "max" : Length.ToString()) + ")";
            if (Name == "decimal") return "decimal(" + Precision + "," + Scale + ")";
            return Name;
        }

        /// <summary>Writes the TYPE_INFO of this type as the client reads it in COLMETADATA.</summary>
        public void WriteTypeInfo(TdsBuffer b)
        {
            switch (Name)
            {
                case "int": b.Byte(0x26); b.Byte(4); break;
                case "bigint": b.Byte(0x26); b.Byte(8); break;
                case "smallint": b.Byte(0x26); b.Byte(2); break;
                case "tinyint": b.Byte(0x26); b.Byte(1); break;
                case "bit": b.Byte(0x68); b.Byte(1); break;
                case "float": b.Byte(0x6D); b.Byte(8); break;
                case "real": b.Byte(0x6D); b.Byte(4); break;
                case "money": case "smallmoney": b.Byte(0x6E); b.Byte(8); break;
                case "decimal": b.Byte(0x6A); b.Byte(17); b.Byte(Precision == 0 ? (byte)18 : Precision); b.Byte(Scale); break;
                case "datetime": case "smalldatetime": b.Byte(0x6F); b.Byte(8); break;
                case "date": b.Byte(0x28); break;
                case "time": b.Byte(0x29); b.Byte(Scale); break;
                case "datetime2": b.Byte(0x2A); b.Byte(Scale); break;
                case "datetimeoffset": b.Byte(0x2B); b.Byte(Scale); break;
                case "uniqueidentifier": b.Byte(0x24); b.Byte(16); break;
                case "binary": case "varbinary":
                    b.Byte(0xA5); b.UShort(IsPlp ? (ushort)0xFFFF : (ushort)Math.Max(1, Length)); break;
                default: // every string type goes as nvarchar
                    b.Byte(0xE7); b.UShort(IsPlp ? (ushort)0xFFFF : (ushort)Math.Max(2, Length * 2)); b.Bytes(Collation); break;
            }
        }

        /// <summary>Writes one value of this type (null allowed) as in a ROW token.</summary>
        public void WriteValue(TdsBuffer b, object v)
        {
            if (v == null || v is DBNull)
            {
                if (IsPlp) { b.ULong(0xFFFFFFFFFFFFFFFF); return; }
                if (Name == "date" || Name == "time" || Name == "datetime2" || Name == "datetimeoffset" || (!IsString && !IsBinary)) { b.Byte(0); return; }
                b.UShort(0xFFFF); return;
            }
            switch (Name)
            {
                case "int": b.Byte(4); b.Int((int)Convert.ToInt64(v, CultureInfo.InvariantCulture)); return;
                case "bigint": b.Byte(8); b.Long(Convert.ToInt64(v, CultureInfo.InvariantCulture)); return;
                case "smallint": b.Byte(2); b.UShort((ushort)(short)Convert.ToInt64(v, CultureInfo.InvariantCulture)); return;
                case "tinyint": b.Byte(1); b.Byte((byte)Convert.ToInt64(v, CultureInfo.InvariantCulture)); return;
                case "bit": b.Byte(1); b.Byte(ToBool(v) ? (byte)1 : (byte)0); return;
                case "float": b.Byte(8); b.Long(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v, CultureInfo.InvariantCulture))); return;
                case "real": b.Byte(4); b.Int(BitConverter.SingleToInt32Bits(Convert.ToSingle(v, CultureInfo.InvariantCulture))); return;
                case "money": case "smallmoney":
                    {
                        long m = (long)Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture) * 10000m);
                        b.Byte(8); b.Int((int)(m >> 32)); b.Int((int)(m & 0xFFFFFFFF)); return;
                    }
                case "decimal":
                    {
                        decimal d = Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), Scale);
                        decimal scaled = Math.Abs(d);
                        for (int i = 0; i < Scale; i++) scaled *= 10;
                        scaled = decimal.Truncate(scaled);
                        int[] bits = decimal.GetBits(scaled);
                        b.Byte(17); b.Byte(d < 0 ? (byte)0 : (byte)1);
                        b.Int(bits[0]); b.Int(bits[1]); b.Int(bits[2]); b.Int(0); return;
                    }
                case "datetime": case "smalldatetime":
                    {
                        DateTime dt = ToDateTime(v);
                        int days = (int)(dt.Date - new DateTime(1900, 1, 1)).TotalDays;
                        uint ticks = (uint)Math.Round((dt - dt.Date).Ticks / (TimeSpan.TicksPerSecond / 300.0));
                        b.Byte(8); b.Int(days); b.Int((int)ticks); return;
                    }
                case "date":
                    {
                        DateTime dt = ToDateTime(v);
                        b.Byte(3); WriteDays(b, dt); return;
                    }
                case "time":
                    {
                        TimeSpan ts = v is TimeSpan t0 ? t0 : TimeSpan.Parse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
                        int len = TimeLength(Scale);
                        b.Byte((byte)len); WriteTime(b, ts.Ticks, Scale, len); return;
                    }
                case "datetime2":
                    {
                        DateTime dt = ToDateTime(v);
                        int len = TimeLength(Scale);
                        b.Byte((byte)(len + 3)); WriteTime(b, (dt - dt.Date).Ticks, Scale, len); WriteDays(b, dt); return;
                    }
                case "datetimeoffset":
                    {
                        DateTimeOffset dto = v is DateTimeOffset o ? o : DateTimeOffset.Parse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
                        DateTime utc = dto.UtcDateTime;
                        int len = TimeLength(Scale);
                        b.Byte((byte)(len + 5)); WriteTime(b, (utc - utc.Date).Ticks, Scale, len); WriteDays(b, utc);
                        b.UShort((ushort)(short)dto.Offset.TotalMinutes); return;
                    }
                case "uniqueidentifier":
                    {
                        Guid g = v is Guid gg ? gg : v is byte[] gb && gb.Length == 16 ? new Guid(gb) : Guid.Parse(Convert.ToString(v, CultureInfo.InvariantCulture));
                        b.Byte(16); b.Bytes(g.ToByteArray()); return;
                    }
                case "binary": case "varbinary":
                    {
                        byte[] bytes = v as byte[] ?? Encoding.UTF8.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture));
                        if (IsPlp) WritePlp(b, bytes);
                        else { b.UShort((ushort)bytes.Length); b.Bytes(bytes); }
                        return;
                    }
                default:
                    {
                        string s = ToText(v);
                        byte[] bytes = Encoding.Unicode.GetBytes(s);
                        if (IsPlp) WritePlp(b, bytes);
                        else { b.UShort((ushort)bytes.Length); b.Bytes(bytes); }
                        return;
                    }
            }
        }

        public static string ToText(object v)
        {
            switch (v)
            {
                case string s: return s;
                case double d: return d.ToString("R", CultureInfo.InvariantCulture);
                case byte[] bytes: return Encoding.UTF8.GetString(bytes);
                case DateTime dt: return FormatDate(dt);
                case bool bo: return bo ? "1" : "0";
                default: return Convert.ToString(v, CultureInfo.InvariantCulture);
            }
        }

        public static string FormatDate(DateTime dt)
        {
            return dt.ToString(dt.TimeOfDay == TimeSpan.Zero ? "yyyy-MM-dd 00:00:00" : "yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture).TrimEnd('.');
        }

        static void WritePlp(TdsBuffer b, byte[] bytes)
        {
            b.ULong((ulong)bytes.Length);
            if (bytes.Length > 0) { b.Int(bytes.Length); b.Bytes(bytes); }
            b.Int(0);
        }

        static int TimeLength(byte scale) => scale <= 2 ? 3 : scale <= 4 ? 4 : 5;

        static void WriteTime(TdsBuffer b, long ticks, byte scale, int len)
        {
            long units = ticks;
            for (int i = 7; i > scale; i--) units /= 10;
            for (int i = 0; i < len; i++) { b.Byte((byte)(units & 0xFF)); units >>= 8; }
        }

        static void WriteDays(TdsBuffer b, DateTime dt)
        {
            int days = (int)(dt.Date - DateTime.MinValue).TotalDays;
            b.Byte((byte)(days & 0xFF)); b.Byte((byte)((days >> 8) & 0xFF)); b.Byte((byte)((days >> 16) & 0xFF));
        }

        public static bool ToBool(object v)
        {
            switch (v)
            {
                case bool bo: return bo;
                case long l: return l != 0;
                case double d: return d != 0;
                case string s:
                    if (bool.TryParse(s, out bool r)) return r;
                    return double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out double x) && x != 0;
                default: return Convert.ToBoolean(v, CultureInfo.InvariantCulture);
            }
        }

        static readonly string[] DateFormats = {
            "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
            "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy" };

        public static DateTime ToDateTime(object v)
        {
            if (v is DateTime dt) return dt;
            if (v is DateTimeOffset dto) return dto.DateTime;
            string s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim();
            if (DateTime.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime r)) return r;
            if (DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out r)) return r;
            throw new FormatException("Conversion failed when converting date and/or time from character string.");
        }
    }

    /// <summary>A growing byte buffer with little-endian writers, the form every TDS token takes.</summary>
    public sealed class TdsBuffer
    {
        readonly MemoryStream ms = new MemoryStream();
        public void Byte(byte v) => ms.WriteByte(v);
        public void Bytes(byte[] v) => ms.Write(v, 0, v.Length);
        public void UShort(ushort v) { ms.WriteByte((byte)v); ms.WriteByte((byte)(v >> 8)); }
        public void Int(int v) { for (int i = 0; i < 4; i++) ms.WriteByte((byte)(v >> (8 * i))); }
        public void Long(long v) { for (int i = 0; i < 8; i++) ms.WriteByte((byte)(v >> (8 * i))); }
        public void ULong(ulong v) { for (int i = 0; i < 8; i++) ms.WriteByte((byte)(v >> (8 * i))); }
        /// <summary>B_VARCHAR: one byte of length in characters, then UTF-16.</summary>
        public void BVarChar(string s) { s = s ?? ""; Byte((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        /// <summary>US_VARCHAR: two bytes of length in characters, then UTF-16.</summary>
        public void UsVarChar(string s) { s = s ?? ""; UShort((ushort)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        public long Length => ms.Length;
        public byte[] ToArray() => ms.ToArray();
        public void Clear() => ms.SetLength(0);
    }

    /// <summary>Reads a request payload (little-endian), including typed values of RPC parameters and bulk rows.</summary>
    public sealed class TdsReader
    {
        readonly byte[] data;
        public int Pos;
        public TdsReader(byte[] data, int pos = 0) { this.data = data; Pos = pos; }
        public bool AtEnd => Pos >= data.Length;
        public byte Byte() => data[Pos++];
        public ushort UShort() { ushort v = (ushort)(data[Pos] | data[Pos + 1] << 8); Pos += 2; return v; }
        public int Int() { int v = BitConverter.ToInt32(data, Pos); Pos += 4; return v; }
        public uint UInt() { uint v = BitConverter.ToUInt32(data, Pos); Pos += 4; return v; }
        public long Long() { long v = BitConverter.ToInt64(data, Pos); Pos += 8; return v; }
        public ulong ULong() { ulong v = BitConverter.ToUInt64(data, Pos); Pos += 8; return v; }
        public byte[] Bytes(int n) { var r = new byte[n]; Array.Copy(data, Pos, r, 0, n); Pos += n; return r; }
        public string Unicode(int chars) { string s = Encoding.Unicode.GetString(data, Pos, chars * 2); Pos += chars * 2; return s; }
        public string BVarChar() => Unicode(Byte());
        public string UsVarChar() => Unicode(UShort());

        /// <summary>A TYPE_INFO as the client sends it for a parameter or a bulk column.</summary>
        public sealed class TypeInfo
        {
            public byte Type;
            public int MaxLength;
            public byte Precision, Scale;
            public bool Plp;
        }

        public TypeInfo ReadTypeInfo()
        {
            var t = new TypeInfo { Type = Byte() };
            switch (t.Type)
            {
                case 0x30: t.MaxLength = 1; break;          // INT1
                case 0x32: t.MaxLength = 1; break;          // BIT
                case 0x34: t.MaxLength = 2; break;          // INT2
                case 0x38: t.MaxLength = 4; break;          // INT4
                case 0x7F: t.MaxLength = 8; break;          // INT8
                case 0x3A: t.MaxLength = 4; break;          // DATETIM4
                case 0x3B: t.MaxLength = 4; break;          // FLT4
                case 0x3C: t.MaxLength = 8; break;          // MONEY
                case 0x3D: t.MaxLength = 8; break;          // DATETIME
                case 0x3E: t.MaxLength = 8; break;          // FLT8
                case 0x7A: t.MaxLength = 4; break;          // MONEY4
                case 0x1F: t.MaxLength = 0; break;          // NULL
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F:
                    t.MaxLength = Byte(); break;
                case 0x37: case 0x3F: case 0x6A: case 0x6C:
                    t.MaxLength = Byte(); t.Precision = Byte(); t.Scale = Byte(); break;
                case 0x28: break;                            // DATE
                case 0x29: case 0x2A: case 0x2B: t.Scale = Byte(); break;
                case 0xA5: case 0xAD:                         // BIGVARBINARY, BIGBINARY
                    t.MaxLength = UShort(); t.Plp = t.MaxLength == 0xFFFF; break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF:   // BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
                    t.MaxLength = UShort(); t.Plp = t.MaxLength == 0xFFFF; Pos += 5; break;
                case 0x22: t.MaxLength = Int(); break;        // IMAGE
                case 0x23: case 0x63: t.MaxLength = Int(); Pos += 5; break; // TEXT, NTEXT
                case 0xF1:                                    // XML
                    t.Plp = true;
                    if (Byte() != 0) { BVarChar(); BVarChar(); UsVarChar(); }
                    break;
                default:
                    throw new NotSupportedException("TDS type 0x" + t.Type.ToString("X2") + " is not supported by the stand-in.");
            }
            return t;
        }

        /// <summary>Reads one value of the given type; the result is what SQLite stores (long, double, string, byte[] or null).</summary>
        public object ReadValue(TypeInfo t, bool textHasPointer = false)
        {
            switch (t.Type)
            {
                case 0x30: return (long)Byte();
                case 0x32: return (long)Byte();
                case 0x34: return (long)(short)UShort();
                case 0x38: return (long)Int();
                case 0x7F: return Long();
                case 0x3B: return (double)BitConverter.ToSingle(Bytes(4), 0);
                case 0x3E: return BitConverter.ToDouble(Bytes(8), 0);
                case 0x3D: return ReadDateTime(8);
                case 0x3A: return ReadDateTime(4);
                case 0x3C: return ReadMoney(8);
                case 0x7A: return ReadMoney(4);
                case 0x1F: return null;
            }
            if (t.Plp) return ReadPlp(t.Type);
            switch (t.Type)
            {
                case 0x22: case 0x23: case 0x63:
                    {
                        if (textHasPointer)
                        {
                            int ptr = Byte();
                            if (ptr == 0) return null;
                            Pos += ptr + 8;
                        }
                        int len = Int();
                        if (len == -1) return null;
                        byte[] raw = Bytes(len);
                        if (t.Type == 0x22) return raw;
                        return t.Type == 0x63 ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw);
                    }
                case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                    {
                        int len = UShort();
                        if (len == 0xFFFF) return null;
                        byte[] raw = Bytes(len);
                        if (t.Type == 0xA5 || t.Type == 0xAD) return raw;
                        return (t.Type == 0xE7 || t.Type == 0xEF) ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw);
                    }
            }
            int n = Byte();
            if (n == 0) return null;
            switch (t.Type)
            {
                case 0x26:
                    return n == 1 ? Byte() : n == 2 ? (long)(short)UShort() : n == 4 ? Int() : Long();
                case 0x68: return (long)Byte();
                case 0x6D: return n == 4 ? (double)BitConverter.ToSingle(Bytes(4), 0) : BitConverter.ToDouble(Bytes(8), 0);
                case 0x6E: return ReadMoney(n);
                case 0x6F: return ReadDateTime(n);
                case 0x24: return new Guid(Bytes(16)).ToString().ToUpperInvariant();
                case 0x37: case 0x3F: case 0x6A: case 0x6C:
                    {
                        byte sign = Byte();
                        byte[] mag = Bytes(n - 1);
                        var ints = new int[4];
                        for (int i = 0; i < mag.Length && i < 12; i++) ints[i / 4] |= mag[i] << (8 * (i % 4));
                        decimal d = new decimal(ints[0], ints[1], ints[2], sign == 0, t.Scale);
                        return (double)d;
                    }
                case 0x28: return SqlType.FormatDate(DateTime.MinValue.AddDays(ReadDays()));
                case 0x29: return new TimeSpan(ReadTime(n, t.Scale)).ToString();
                case 0x2A:
                    {
                        long ticks = ReadTime(n - 3, t.Scale);
                        return SqlType.FormatDate(DateTime.MinValue.AddDays(ReadDays()).AddTicks(ticks));
                    }
                case 0x2B:
                    {
                        long ticks = ReadTime(n - 5, t.Scale);
                        DateTime utc = DateTime.MinValue.AddDays(ReadDays()).AddTicks(ticks);
                        short offset = (short)UShort();
                        var dto = new DateTimeOffset(utc.AddMinutes(offset), TimeSpan.FromMinutes(offset));
                        return dto.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF zzz", CultureInfo.InvariantCulture);
                    }
            }
            throw new NotSupportedException("TDS type 0x" + t.Type.ToString("X2") + " value is not supported by the stand-in.");
        }

        object ReadPlp(byte type)
        {
            ulong total = ULong();
            if (total == 0xFFFFFFFFFFFFFFFF) return null;
            var ms = new MemoryStream();
            while (true)
            {
                int chunk = Int();
                if (chunk == 0) break;
                ms.Write(data, Pos, chunk); Pos += chunk;
            }
            byte[] raw = ms.ToArray();
            if (type == 0xA5 || type == 0xAD) return raw;
            if (type == 0xA7 || type == 0xAF) return Encoding.Latin1.GetString(raw);
            return Encoding.Unicode.GetString(raw);
        }

        double ReadMoney(int n)
        {
            if (n == 4) return Int() / 10000.0;
            long hi = Int(); long lo = UInt();
            return (double)(((hi << 32) | lo) / 10000m);
        }

        string ReadDateTime(int n)
        {
            DateTime dt;
            if (n == 4) { int days = UShort(); int mins = UShort(); dt = new DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins); }
            else
            {
                int days = Int(); uint ticks = UInt();
                dt = new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks * (TimeSpan.TicksPerSecond / 300.0)));
                // datetime is precise to 1/300 s: keep milliseconds as SQL Server rounds them
                dt = new DateTime(dt.Ticks - dt.Ticks % TimeSpan.TicksPerMillisecond);
            }
            return SqlType.FormatDate(dt);
        }

        int ReadDays() { int d = data[Pos] | data[Pos + 1] << 8 | data[Pos + 2] << 16; Pos += 3; return d; }

        long ReadTime(int len, byte scale)
        {
            long units = 0;
            for (int i = 0; i < len; i++) units |= (long)data[Pos + i] << (8 * i);
            Pos += len;
            for (int i = scale; i < 7; i++) units *= 10;
            return units;
        }
    }
}
