// Stand-in for Microsoft SQL Server: the TDS 7.4 encoding (tokens, types, values) that
// System.Data.SqlClient reads and writes. Only the types the suite's columns and parameters use.
using System;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.Globalization;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>One column of a result set or of a bulk load, as TDS describes it.</summary>
    internal sealed class TdsColumn
    {
        public string Name = "";
        public byte Type;          // nullable TDS type (INTN, NVARCHAR, ...)
        public int Length;         // INTN/FLTN/DATETIMEN bytes; NVARCHAR/VARBINARY max bytes; 0xFFFF = max (PLP)
        public byte Precision, Scale;
        public bool Nullable = true;
        public int CodePage = 1252;
        public bool Plp => (Type == Tds.NVARCHAR || Type == Tds.BIGVARCHAR || Type == Tds.BIGVARBIN || Type == Tds.NCHAR || Type == Tds.BIGCHAR || Type == Tds.BIGBINARY) && Length == 0xFFFF;
    }

    internal static class Tds
    {
        public const byte INTN = 0x26, BITN = 0x68, FLTN = 0x6D, DECIMALN = 0x6A, NUMERICN = 0x6C, MONEYN = 0x6E,
            DATETIMEN = 0x6F, DATEN = 0x28, TIMEN = 0x29, DATETIME2N = 0x2A, DATETIMEOFFSETN = 0x2B, GUID = 0x24,
            NVARCHAR = 0xE7, NCHAR = 0xEF, BIGVARCHAR = 0xA7, BIGCHAR = 0xAF, BIGVARBIN = 0xA5, BIGBINARY = 0xAD,
            INT1 = 0x30, INT2 = 0x34, INT4 = 0x38, INT8 = 0x7F, BIT = 0x32, FLT4 = 0x3B, FLT8 = 0x3E, DATETIME = 0x3D,
            DATETIM4 = 0x3A, MONEY = 0x3C, MONEY4 = 0x7A, NTEXT = 0x63, TEXT = 0x23, IMAGE = 0x22;

        // SQL_Latin1_General_CP1_CI_AS
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        private static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
        private static readonly Encoding Ansi = Encoding.GetEncoding(1252);

        // ---- writing ----
        public static void BVarchar(BinaryWriter w, string s) { s ??= ""; w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
        public static void UsVarchar(BinaryWriter w, string s) { s ??= ""; w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

        public static void EnvChange(BinaryWriter w, byte type, byte[] body)
        {
            w.Write((byte)0xE3); w.Write((ushort)(body.Length + 1)); w.Write(type); w.Write(body);
        }

        public static byte[] EnvString(string newValue, string oldValue)
        {
            var ms = new MemoryStream(); var w = new BinaryWriter(ms);
            BVarchar(w, newValue); BVarchar(w, oldValue); return ms.ToArray();
        }

        public static void Done(BinaryWriter w, byte token, ushort status, ushort curCmd, long count)
        {
            w.Write(token); w.Write(status); w.Write(curCmd); w.Write(count);
        }

        public static void Error(BinaryWriter w, int number, byte cls, string message)
        {
            var ms = new MemoryStream(); var b = new BinaryWriter(ms);
            // The ERROR token always gives STANDIN as the server name, an empty procedure name and
            // line number 1. SQL Server reports its own server name and the line of the batch that
            // failed.
            b.Write(number); b.Write((byte)1); b.Write(cls); UsVarchar(b, message); BVarchar(b, "STANDIN"); BVarchar(b, ""); b.Write(1);
            w.Write((byte)0xAA); w.Write((ushort)ms.Length); w.Write(ms.ToArray());
        }

        public static void ColMetadata(BinaryWriter w, IList<TdsColumn> cols)
        {
            w.Write((byte)0x81); w.Write((ushort)cols.Count);
            foreach (var c in cols)
            {
                w.Write(0u);
                w.Write((ushort)((c.Nullable ? 0x01 : 0) | 0x04)); // nullable, read/write
                TypeInfo(w, c);
                BVarchar(w, c.Name);
            }
        }

        public static void TypeInfo(BinaryWriter w, TdsColumn c)
        {
            w.Write(c.Type);
            switch (c.Type)
            {
                case INTN: case BITN: case FLTN: case DATETIMEN: case GUID: case MONEYN: w.Write((byte)c.Length); break;
                case DECIMALN: case NUMERICN: w.Write((byte)DecimalBytes(c.Precision)); w.Write(c.Precision); w.Write(c.Scale); break;
                case NVARCHAR: case BIGVARCHAR: w.Write((ushort)c.Length); w.Write(Collation); break;
                case BIGVARBIN: w.Write((ushort)c.Length); break;
                case DATETIME2N: case TIMEN: w.Write(c.Scale); break;
                case DATEN: break;
                default: throw new NotSupportedException("type " + c.Type);
            }
        }

        private static int DecimalBytes(int precision) => precision <= 9 ? 5 : precision <= 19 ? 9 : precision <= 28 ? 13 : 17;

        public static void Value(BinaryWriter w, TdsColumn c, object v)
        {
            bool isNull = v == null || v is DBNull;
            if (c.Plp)
            {
                if (isNull) { w.Write(ulong.MaxValue); return; }
                byte[] b = c.Type == BIGVARBIN ? (byte[])v : Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture));
                w.Write((ulong)b.Length);
                if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                w.Write(0);
                return;
            }
            switch (c.Type)
            {
                case NVARCHAR:
                case BIGVARBIN:
                    if (isNull) { w.Write((ushort)0xFFFF); return; }
                    byte[] b = c.Type == BIGVARBIN ? (byte[])v : Encoding.Unicode.GetBytes(ToText(v));
                    w.Write((ushort)b.Length); w.Write(b);
                    return;
            }
            if (isNull) { w.Write((byte)0); return; }
            switch (c.Type)
            {
                case INTN:
                    w.Write((byte)c.Length);
                    long l = Convert.ToInt64(v, CultureInfo.InvariantCulture);
                    if (c.Length == 1) w.Write((byte)l); else if (c.Length == 2) w.Write((short)l); else if (c.Length == 4) w.Write((int)l); else w.Write(l);
                    return;
                case BITN: w.Write((byte)1); w.Write((byte)(Convert.ToBoolean(v, CultureInfo.InvariantCulture) ? 1 : 0)); return;
                case FLTN:
                    w.Write((byte)c.Length);
                    if (c.Length == 4) w.Write(Convert.ToSingle(v, CultureInfo.InvariantCulture)); else w.Write(Convert.ToDouble(v, CultureInfo.InvariantCulture));
                    return;
                case DECIMALN:
                {
                    var d = SqlDecimal.ConvertToPrecScale(new SqlDecimal(Convert.ToDecimal(v, CultureInfo.InvariantCulture)), c.Precision, c.Scale);
                    int n = DecimalBytes(c.Precision);
                    w.Write((byte)n); w.Write((byte)(d.IsPositive ? 1 : 0));
                    int[] data = d.Data;
                    for (int i = 0; i < (n - 1) / 4; i++) w.Write(data[i]);
                    return;
                }
                case DATETIMEN:
                {
                    DateTime dt = Convert.ToDateTime(v, CultureInfo.InvariantCulture);
                    int days = (int)Math.Floor((dt.Date - Base1900).TotalDays);
                    long ticks = (long)Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                    if (ticks >= 25920000) { days++; ticks = 0; }
                    w.Write((byte)8); w.Write(days); w.Write((uint)ticks);
                    return;
                }
                case DATEN:
                {
                    int days = (int)(Convert.ToDateTime(v, CultureInfo.InvariantCulture).Date - DateTime.MinValue).TotalDays;
                    w.Write((byte)3); w.Write((byte)days); w.Write((byte)(days >> 8)); w.Write((byte)(days >> 16));
                    return;
                }
                case DATETIME2N:
                {
                    DateTime dt = Convert.ToDateTime(v, CultureInfo.InvariantCulture);
                    // The time part always goes out as 5 bytes in 100 ns units, whatever c.Scale
                    // holds. SQL Server sizes it by the scale: 3 bytes for scales 0 to 2, 4 for
                    // scales 3 and 4, and 5 for scales 5 to 7.
                    long t = dt.TimeOfDay.Ticks; // scale 7
                    int days = (int)(dt.Date - DateTime.MinValue).TotalDays;
                    w.Write((byte)8);
                    for (int i = 0; i < 5; i++) w.Write((byte)(t >> (8 * i)));
                    w.Write((byte)days); w.Write((byte)(days >> 8)); w.Write((byte)(days >> 16));
                    return;
                }
                case GUID: w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); return;
            }
            // Values of types not handled above throw here, among them MONEYN, NUMERICN, TIMEN and
            // DATETIMEOFFSETN. SQL Server sends values of all of these types.
            throw new NotSupportedException("type " + c.Type);
        }

        private static string ToText(object v) => v is DateTime dt ? dt.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture) : v is bool bo ? (bo ? "1" : "0") : Convert.ToString(v, CultureInfo.InvariantCulture);

        // ---- reading (RPC parameters, bulk load rows) ----
        public static string ReadBVarchar(BinaryReader r) => Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
        public static string ReadUsVarchar(BinaryReader r) => Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2));

        public static TdsColumn ReadTypeInfo(BinaryReader r)
        {
            var c = new TdsColumn { Type = r.ReadByte() };
            switch (c.Type)
            {
                case INTN: case BITN: case FLTN: case DATETIMEN: case GUID: case MONEYN: c.Length = r.ReadByte(); break;
                case DECIMALN: case NUMERICN: c.Length = r.ReadByte(); c.Precision = r.ReadByte(); c.Scale = r.ReadByte(); break;
                case NVARCHAR: case NCHAR: case BIGVARCHAR: case BIGCHAR:
                    c.Length = r.ReadUInt16();
                    byte[] coll = r.ReadBytes(5);
                    if (c.Type == BIGVARCHAR || c.Type == BIGCHAR) c.CodePage = CodePage(coll);
                    break;
                case BIGVARBIN: case BIGBINARY: c.Length = r.ReadUInt16(); break;
                case DATEN: break;
                case TIMEN: case DATETIME2N: case DATETIMEOFFSETN: c.Scale = r.ReadByte(); break;
                case INT1: c.Length = 1; break;
                case INT2: c.Length = 2; break;
                case INT4: case FLT4: case DATETIM4: case MONEY4: c.Length = 4; break;
                case INT8: case FLT8: case DATETIME: case MONEY: c.Length = 8; break;
                case BIT: c.Length = 1; break;
                case NTEXT: case TEXT: c.Length = r.ReadInt32(); r.ReadBytes(5); break;
                case IMAGE: c.Length = r.ReadInt32(); break;
                default: throw new NotSupportedException("TDS type 0x" + c.Type.ToString("X2"));
            }
            return c;
        }

        /// <summary>
        /// Every collation maps to code page 1252 in this stub. SQL Server derives the code page
        /// from the collation's locale and sort order, so varchar data under another collation can
        /// decode differently there.
        /// </summary>
        private static int CodePage(byte[] coll) => (coll[1] & 0x0F) == 0x04 && coll[0] == 0x09 ? 1252 : 1252;

        public static object ReadValue(BinaryReader r, TdsColumn c)
        {
            if (c.Plp) return ReadPlp(r, c);
            switch (c.Type)
            {
                case NVARCHAR: case NCHAR: case BIGVARCHAR: case BIGCHAR: case BIGVARBIN: case BIGBINARY:
                {
                    ushort len = r.ReadUInt16();
                    if (len == 0xFFFF) return DBNull.Value;
                    byte[] b = r.ReadBytes(len);
                    return Bytes(c, b);
                }
            }
            if (c.Type == NTEXT || c.Type == TEXT || c.Type == IMAGE)
            {
                int len = r.ReadInt32();
                if (len == -1) return DBNull.Value;
                byte[] b = r.ReadBytes(len);
                return c.Type == IMAGE ? b : c.Type == TEXT ? Ansi.GetString(b) : (object)Encoding.Unicode.GetString(b);
            }
            int n;
            switch (c.Type)
            {
                case INT1: case INT2: case INT4: case INT8: case BIT: case FLT4: case FLT8: case DATETIME: case DATETIM4: case MONEY: case MONEY4:
                    n = c.Length; break;
                default:
                    n = r.ReadByte();
                    if (n == 0) return DBNull.Value;
                    break;
            }
            byte[] d = r.ReadBytes(n);
            switch (c.Type)
            {
                case INTN: case INT1: case INT2: case INT4: case INT8:
                    return n == 1 ? d[0] : n == 2 ? BitConverter.ToInt16(d, 0) : n == 4 ? BitConverter.ToInt32(d, 0) : (object)BitConverter.ToInt64(d, 0);
                case BITN: case BIT: return d[0] != 0;
                case FLTN: case FLT4: case FLT8: return n == 4 ? BitConverter.ToSingle(d, 0) : (object)BitConverter.ToDouble(d, 0);
                case DECIMALN: case NUMERICN:
                {
                    var ints = new int[4];
                    for (int i = 0; i < (n - 1) / 4; i++) ints[i] = BitConverter.ToInt32(d, 1 + 4 * i);
                    return new SqlDecimal(c.Precision == 0 ? (byte)38 : c.Precision, c.Scale, d[0] == 1, ints).Value;
                }
                case MONEYN: case MONEY: case MONEY4:
                    if (n == 4) return BitConverter.ToInt32(d, 0) / 10000m;
                    return (((long)BitConverter.ToInt32(d, 0) << 32) | BitConverter.ToUInt32(d, 4)) / 10000m;
                case DATETIMEN: case DATETIME: case DATETIM4:
                    if (n == 4) return Base1900.AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2));
                    return Base1900.AddDays(BitConverter.ToInt32(d, 0)).AddTicks((long)Math.Round(BitConverter.ToUInt32(d, 4) * (TimeSpan.TicksPerSecond / 300.0)));
                case DATEN: return DateTime.MinValue.AddDays(d[0] | d[1] << 8 | d[2] << 16);
                case TIMEN: return new TimeSpan(TimeTicks(d, n, c.Scale));
                case DATETIME2N:
                {
                    int tl = n - 3;
                    return DateTime.MinValue.AddDays(d[tl] | d[tl + 1] << 8 | d[tl + 2] << 16).AddTicks(TimeTicks(d, tl, c.Scale));
                }
                case DATETIMEOFFSETN:
                {
                    int tl = n - 5;
                    var utc = DateTime.MinValue.AddDays(d[tl] | d[tl + 1] << 8 | d[tl + 2] << 16).AddTicks(TimeTicks(d, tl, c.Scale));
                    return new DateTimeOffset(utc.AddMinutes(BitConverter.ToInt16(d, tl + 3)), TimeSpan.FromMinutes(BitConverter.ToInt16(d, tl + 3)));
                }
                case GUID: return new Guid(d);
            }
            throw new NotSupportedException("TDS type 0x" + c.Type.ToString("X2"));
        }

        private static long TimeTicks(byte[] d, int len, int scale)
        {
            long t = 0;
            for (int i = len - 1; i >= 0; i--) t = (t << 8) | d[i];
            for (int s = scale; s < 7; s++) t *= 10;
            return t;
        }

        private static object Bytes(TdsColumn c, byte[] b)
        {
            if (c.Type == BIGVARBIN || c.Type == BIGBINARY) return b;
            if (c.Type == BIGVARCHAR || c.Type == BIGCHAR) return Ansi.GetString(b);
            return Encoding.Unicode.GetString(b);
        }

        private static object ReadPlp(BinaryReader r, TdsColumn c)
        {
            ulong total = r.ReadUInt64();
            if (total == ulong.MaxValue) return DBNull.Value;
            var ms = new MemoryStream();
            while (true)
            {
                uint len = r.ReadUInt32();
                if (len == 0) break;
                ms.Write(r.ReadBytes((int)len), 0, (int)len);
            }
            return Bytes(c, ms.ToArray());
        }
    }
}
