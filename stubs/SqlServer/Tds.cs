// Stand-in for Microsoft SQL Server: the TDS 7.4 wire format (packets, tokens, data types) as
// System.Data.SqlClient sends and reads it. Written from the protocol description (MS-TDS).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>TDS TYPE_INFO of a column, parameter or return value.</summary>
    class TdsType
    {
        public byte Type;       // TDS data type byte
        public int Len;         // max length (bytes) or fixed size; 0xFFFF = PLP (max)
        public byte Prec, Scale;
        public byte[] Collation;
        public bool Plp => Len == 0xFFFF && (Type == 0xE7 || Type == 0xEF || Type == 0xA7 || Type == 0xAF || Type == 0xA5 || Type == 0xAD) || Type == 0xF1;
        public bool IsString => Type == 0xE7 || Type == 0xEF || Type == 0xA7 || Type == 0xAF || Type == 0x23 || Type == 0x63 || Type == 0xF1;
        public static readonly byte[] DefCollation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        public const string DefCollationName = "SQL_Latin1_General_CP1_CI_AS";

        /// <summary>The fixed-length type SQL Server sends for a NOT NULL column of this type.</summary>
        public TdsType NotNull()
        {
            int f = Type == 0x26 ? (Len == 1 ? 0x30 : Len == 2 ? 0x34 : Len == 4 ? 0x38 : 0x7F) : Type == 0x68 ? 0x32 : Type == 0x6D ? (Len == 4 ? 0x3B : 0x3E)
                : Type == 0x6F ? (Len == 4 ? 0x3A : 0x3D) : Type == 0x6E ? (Len == 4 ? 0x7A : 0x3C) : 0;
            return f == 0 ? this : new TdsType { Type = (byte)f, Len = Len };
        }
        public static TdsType Int(int len) => new TdsType { Type = 0x26, Len = len };
        public static TdsType NVarChar(int chars) => new TdsType { Type = 0xE7, Len = chars > 4000 || chars <= 0 ? 0xFFFF : chars * 2, Collation = DefCollation };
        public static TdsType Of(Type t, string dbType, int size, int prec, int scale)
        {
            if (t == typeof(bool)) return new TdsType { Type = 0x68, Len = 1 };
            if (t == typeof(byte)) return Int(1);
            if (t == typeof(sbyte) || t == typeof(short) || t == typeof(ushort)) return Int(t == typeof(ushort) ? 4 : 2);
            if (t == typeof(int)) return Int(4);
            if (t == typeof(uint) || t == typeof(long)) return Int(8);
            if (t == typeof(ulong)) return new TdsType { Type = 0x6A, Len = 13, Prec = 20 };
            if (t == typeof(decimal))
            {
                byte p = (byte)Math.Max(1, Math.Min(38, prec)), s = (byte)Math.Min(Math.Min(p, prec > 38 ? 10 : 28), Math.Max(0, scale));
                // Length 17 (sign + 16 bytes) whatever the precision, as SQL Server describes decimals: SqlBulkCopy
                // echoes this length in its bulk-load COLMETADATA and always writes its decimals with 17 bytes.
                return new TdsType { Type = 0x6A, Len = 17, Prec = p, Scale = s };
            }
            if (t == typeof(float)) return new TdsType { Type = 0x6D, Len = 4 };
            if (t == typeof(double)) return new TdsType { Type = 0x6D, Len = 8 };
            if (t == typeof(DateTime)) return dbType == "DATE" ? new TdsType { Type = 0x28 } : new TdsType { Type = 0x6F, Len = 8 };
            if (t == typeof(TimeSpan)) return new TdsType { Type = 0x29, Scale = 7 };
            if (t == typeof(Guid)) return new TdsType { Type = 0x24, Len = 16 };
            if (t == typeof(byte[])) return new TdsType { Type = 0xA5, Len = size > 0 && size <= 8000 ? size : 0xFFFF };
            if (t == typeof(string)) return NVarChar(size);
            return Int(4); // untyped NULL, as SQL Server types SELECT NULL
        }
    }

    class TdsReader
    {
        readonly byte[] b; public int Pos;
        public TdsReader(byte[] data, int pos = 0) { b = data; Pos = pos; }
        public bool More => Pos < b.Length;
        public byte Byte() => b[Pos++];
        public ushort UShort() { Pos += 2; return BitConverter.ToUInt16(b, Pos - 2); }
        public int Int() { Pos += 4; return BitConverter.ToInt32(b, Pos - 4); }
        public long Long() { Pos += 8; return BitConverter.ToInt64(b, Pos - 8); }
        public byte[] Bytes(int n) { var r = new byte[n]; Array.Copy(b, Pos, r, 0, n); Pos += n; return r; }
        public string Ucs2(int chars) => Encoding.Unicode.GetString(Bytes(chars * 2));
        public string BVarChar() => Ucs2(Byte());
        public string UsVarChar() => Ucs2(UShort());
        public void SkipAllHeaders() { Pos += BitConverter.ToInt32(b, Pos); }

        public TdsType TypeInfo()
        {
            var t = new TdsType { Type = Byte() };
            switch (t.Type)
            {
                case 0x30: case 0x32: t.Len = 1; break;
                case 0x34: t.Len = 2; break;
                case 0x38: case 0x3A: case 0x3B: case 0x7A: t.Len = 4; break;
                case 0x3C: case 0x3D: case 0x3E: case 0x7F: t.Len = 8; break;
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: t.Len = Byte(); break;
                case 0x6A: case 0x6C: t.Len = Byte(); t.Prec = Byte(); t.Scale = Byte(); break;
                case 0x28: break;
                case 0x29: case 0x2A: case 0x2B: t.Scale = Byte(); break;
                case 0xA5: case 0xAD: t.Len = UShort(); break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: t.Len = UShort(); t.Collation = Bytes(5); break;
                case 0x22: case 0x23: case 0x63: t.Len = Int(); if (t.Type != 0x22) t.Collation = Bytes(5); break;
                case 0xF1: if (Byte() == 1) { BVarChar(); BVarChar(); UsVarChar(); } break;
                // Any type byte not listed here throws NotSupportedException, including
                // sql_variant, user-defined types and table-valued parameters; SQL Server accepts
                // all of these.
                default: throw new NotSupportedException("TDS type 0x" + t.Type.ToString("X2") + " is not supported");
            }
            return t;
        }

        byte[] Plp()
        {
            ulong total = (ulong)Long();
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            for (int n; (n = Int()) != 0;) ms.Write(Bytes(n), 0, n);
            return ms.ToArray();
        }

        /// <summary>Reads one value of the given type (RPC parameter or bulk-load row); DBNull for NULL.</summary>
        public object Value(TdsType t, bool rpc = true)
        {
            byte[] d;
            switch (t.Type)
            {
                case 0x30: case 0x32: case 0x34: case 0x38: case 0x3A: case 0x3B: case 0x7A: case 0x3C: case 0x3D: case 0x3E: case 0x7F:
                    d = Bytes(t.Len); break;
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x6A: case 0x6C: case 0x28: case 0x29: case 0x2A: case 0x2B:
                    int n = Byte(); if (n == 0) return DBNull.Value; d = Bytes(n); break;
                case 0x22: case 0x23: case 0x63:
                    if (!rpc) { int tp = Byte(); if (tp == 0) return DBNull.Value; Pos += tp + 8; }
                    int ln = Int(); if (ln < 0) return DBNull.Value; d = Bytes(ln); break;
                default:
                    if (t.Plp) { d = Plp(); if (d == null) return DBNull.Value; break; }
                    int l = UShort(); if (l == 0xFFFF) return DBNull.Value; d = Bytes(l); break;
            }
            return Decode(t, d);
        }

        static object Decode(TdsType t, byte[] d)
        {
            switch (t.Type)
            {
                case 0x32: case 0x68: return d[0] != 0;
                case 0x30: case 0x34: case 0x38: case 0x7F: case 0x26:
                    return d.Length == 1 ? (object)d[0] : d.Length == 2 ? (object)BitConverter.ToInt16(d, 0) : d.Length == 4 ? (object)BitConverter.ToInt32(d, 0) : BitConverter.ToInt64(d, 0);
                case 0x3B: case 0x3E: case 0x6D: return d.Length == 4 ? BitConverter.ToSingle(d, 0) : BitConverter.ToDouble(d, 0);
                case 0x3C: case 0x7A: case 0x6E:
                    long m = d.Length == 4 ? BitConverter.ToInt32(d, 0) : ((long)BitConverter.ToInt32(d, 0) << 32) | BitConverter.ToUInt32(d, 4);
                    return m / 10000m;
                case 0x3A: case 0x3D: case 0x6F:
                    if (d.Length == 4) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2));
                    return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) * 10 / 3.0));
                case 0x6A: case 0x6C:
                    var mag = new System.Numerics.BigInteger(d.Skip(1).Concat(new byte[] { 0 }).ToArray());
                    decimal v = (decimal)mag / (decimal)Math.Pow(10, t.Scale);
                    return d[0] == 1 ? v : -v;
                case 0x24: return new Guid(d);
                case 0x28: return Date(d, 0);
                case 0x29: return new TimeSpan(Time(d, 0, d.Length, t.Scale));
                case 0x2A: case 0x2B:
                    int tl = d.Length - (t.Type == 0x2B ? 5 : 3);
                    var dt = Date(d, tl).AddTicks(Time(d, 0, tl, t.Scale));
                    return t.Type == 0x2A ? (object)dt : new DateTimeOffset(dt.AddMinutes(BitConverter.ToInt16(d, tl + 3)), TimeSpan.FromMinutes(BitConverter.ToInt16(d, tl + 3)));
                case 0xE7: case 0xEF: case 0x63: return Encoding.Unicode.GetString(d);
                case 0xF1: return Encoding.Unicode.GetString(d).TrimStart('\uFEFF');
                // Single-byte strings are always decoded as code page 1252, or ISO-8859-1 where
                // 1252 is unavailable, whatever collation the type carries. SQL Server uses the
                // code page of the column's or parameter's collation.
                case 0xA7: case 0xAF: case 0x23: return Latin1.GetString(d);
                default: return d;
            }
        }
        static DateTime Date(byte[] d, int o) => new DateTime(1, 1, 1).AddDays(d[o] | d[o + 1] << 8 | d[o + 2] << 16);
        static long Time(byte[] d, int o, int len, int scale)
        {
            long v = 0;
            for (int i = len - 1; i >= 0; i--) v = v << 8 | d[o + i];
            for (int s = scale; s < 7; s++) v *= 10;
            return v;
        }
        public static readonly Encoding Latin1 = GetLatin1();
        static Encoding GetLatin1() { try { return Encoding.GetEncoding(1252); } catch { return Encoding.GetEncoding(28591); } }
    }

    /// <summary>Builds a server response: tokens in a buffer, sent as packets of the negotiated size.</summary>
    class TdsWriter
    {
        public readonly MemoryStream Buf = new MemoryStream();
        public void Byte(int v) => Buf.WriteByte((byte)v);
        public void Bytes(byte[] d) => Buf.Write(d, 0, d.Length);
        public void UShort(int v) => Bytes(BitConverter.GetBytes((ushort)v));
        public void Int(int v) => Bytes(BitConverter.GetBytes(v));
        public void Long(long v) => Bytes(BitConverter.GetBytes(v));
        public void Ucs2(string s) => Bytes(Encoding.Unicode.GetBytes(s));
        public void BVarChar(string s) { s = s ?? ""; Byte(s.Length); Ucs2(s); }
        public void UsVarChar(string s) { UShort(s.Length); Ucs2(s); }

        /// <summary>Writes a token whose body starts with a USHORT length.</summary>
        public void Sized(int token, Action body)
        {
            Byte(token); long at = Buf.Position; UShort(0); body();
            long end = Buf.Position; Buf.Position = at; UShort((int)(end - at - 2)); Buf.Position = end;
        }
        public void EnvChange(int type, string nv, string ov) => Sized(0xE3, () => { Byte(type); BVarChar(nv); BVarChar(ov); });
        public void EnvChangeBin(int type, byte[] nv, byte[] ov) => Sized(0xE3, () => { Byte(type); Byte(nv.Length); Bytes(nv); Byte(ov.Length); Bytes(ov); });
        public void Done(int token, int status, int curCmd, long count) { Byte(token); UShort(status); UShort(curCmd); Long(count); }
        public void Message(bool error, int number, int cls, string msg, string proc = "") => Sized(error ? 0xAA : 0xAB, () =>
        {
            // The state and the line number are fixed at 1, and the server name is a constant. SQL
            // Server reports the error's own state, its own server name and the line of the batch
            // where the error occurred.
            Int(number); Byte(1); Byte(cls); UsVarChar(msg.Length > 4000 ? msg.Substring(0, 4000) : msg); BVarChar("AGE-SQL"); BVarChar(proc); Int(1);
        });

        public void TypeInfo(TdsType t)
        {
            Byte(t.Type);
            switch (t.Type)
            {
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: Byte(t.Len); break;
                case 0x6A: case 0x6C: Byte(t.Len); Byte(t.Prec); Byte(t.Scale); break;
                case 0x29: case 0x2A: case 0x2B: Byte(t.Scale); break;
                case 0xA5: case 0xAD: UShort(t.Len); break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: UShort(t.Len); Bytes(t.Collation ?? TdsType.DefCollation); break;
                case 0x22: case 0x23: case 0x63: Int(t.Len); if (t.Type != 0x22) Bytes(t.Collation ?? TdsType.DefCollation); break;
                case 0xF1: Byte(0); break;
            }
        }

        public void ColMetadata(IList<(string Name, TdsType Type, int Flags)> cols)
        {
            Byte(0x81); UShort(cols.Count);
            // No table name is written after the type of a text, ntext or image column. SQL Server
            // includes one in COLMETADATA for those three types.
            foreach (var c in cols) { Int(0); UShort(c.Flags); TypeInfo(c.Type); BVarChar(c.Name); }
        }

        /// <summary>Writes a value in the wire form of its type (ROW token column, RETURNVALUE).</summary>
        public void Value(TdsType t, object v)
        {
            bool nul = v == null || v is DBNull;
            switch (t.Type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: case 0x6A: case 0x6C: case 0x28: case 0x29:
                    if (nul) { Byte(0); return; }
                    byte[] d = Fixed(t, v); Byte(d.Length); Bytes(d); return;
                case 0xA5: case 0xAD:
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xF1:
                    byte[] s = nul ? null : t.Type == 0xA5 || t.Type == 0xAD ? (v as byte[] ?? Encoding.UTF8.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
                        : (t.Type == 0xA7 || t.Type == 0xAF ? TdsReader.Latin1 : Encoding.Unicode).GetBytes(Str(v));
                    if (t.Plp)
                    {
                        if (s == null) { Long(-1); return; }
                        Long(s.Length); if (s.Length > 0) { Int(s.Length); Bytes(s); } Int(0); return;
                    }
                    if (s == null) { UShort(0xFFFF); return; }
                    if (s.Length > t.Len) Array.Resize(ref s, t.Len);
                    UShort(s.Length); Bytes(s); return;
                // Values of datetime2, datetimeoffset, text, ntext and image types land here.
                // Fixed has no case for them and throws NotSupportedException, whereas SQL Server
                // sends all of them in row data.
                default: Bytes(Fixed(t, v)); return;
            }
        }

        static string Str(object v) => v is DateTime dt ? dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            : v is byte[] b ? Encoding.UTF8.GetString(b) : v is bool bo ? (bo ? "1" : "0") : Convert.ToString(v, CultureInfo.InvariantCulture);

        static byte[] Fixed(TdsType t, object v)
        {
            var ic = CultureInfo.InvariantCulture;
            switch (t.Type)
            {
                case 0x68: case 0x32: return new[] { (byte)(Convert.ToBoolean(v is string s0 && s0.Length == 1 ? (object)(s0 != "0") : v, ic) ? 1 : 0) };
                case 0x26: case 0x30: case 0x34: case 0x38: case 0x7F:
                    long l = Convert.ToInt64(v is bool b1 ? (b1 ? 1 : 0) : v, ic);
                    return t.Len == 1 ? new[] { (byte)l } : t.Len == 2 ? BitConverter.GetBytes((short)l) : t.Len == 4 ? BitConverter.GetBytes((int)l) : BitConverter.GetBytes(l);
                case 0x6D: case 0x3B: case 0x3E: return t.Len == 4 ? BitConverter.GetBytes(Convert.ToSingle(v, ic)) : BitConverter.GetBytes(Convert.ToDouble(v, ic));
                case 0x6E: case 0x3C: case 0x7A:
                    long m = (long)Math.Round(Convert.ToDecimal(v, ic) * 10000m);
                    return t.Len == 4 ? BitConverter.GetBytes((int)m) : BitConverter.GetBytes((int)(m >> 32)).Concat(BitConverter.GetBytes((uint)m)).ToArray();
                case 0x6F: case 0x3D: case 0x3A:
                    var dt = v is DateTime d0 ? d0 : Convert.ToDateTime(v, ic);
                    if (t.Len == 4) return BitConverter.GetBytes((ushort)(dt - new DateTime(1900, 1, 1)).Days).Concat(BitConverter.GetBytes((ushort)dt.TimeOfDay.TotalMinutes)).ToArray();
                    return BitConverter.GetBytes((dt.Date - new DateTime(1900, 1, 1)).Days).Concat(BitConverter.GetBytes((uint)Math.Round(dt.TimeOfDay.Ticks * 3 / 100000.0))).ToArray();
                case 0x28: return BitConverter.GetBytes((Convert.ToDateTime(v, ic).Date - new DateTime(1, 1, 1)).Days).Take(3).ToArray();
                case 0x29:
                    long ticks = (v is TimeSpan ts ? ts : v is DateTime d1 ? d1.TimeOfDay : TimeSpan.Parse(Convert.ToString(v, ic), ic)).Ticks;
                    for (int s = t.Scale; s < 7; s++) ticks /= 10;
                    return BitConverter.GetBytes(ticks).Take(t.Scale <= 2 ? 3 : t.Scale <= 4 ? 4 : 5).ToArray();
                case 0x24: return (v is Guid g ? g : Guid.Parse(Convert.ToString(v, ic))).ToByteArray();
                case 0x6A: case 0x6C:
                    decimal dv = Math.Round(Convert.ToDecimal(v is bool b2 ? (b2 ? 1 : 0) : v, ic), Math.Min((int)t.Scale, 28));
                    var mag = System.Numerics.BigInteger.Parse(Math.Abs(dv).ToString("F" + t.Scale, ic).Replace(".", "")).ToByteArray();
                    var r = new byte[t.Len]; r[0] = (byte)(dv < 0 ? 0 : 1);
                    Array.Copy(mag, 0, r, 1, Math.Min(mag.Length, t.Len - 1));
                    return r;
            }
            throw new NotSupportedException("TDS type 0x" + t.Type.ToString("X2"));
        }

        /// <summary>Sends the buffer as a message of the given type, split into packets.</summary>
        public void Send(Stream s, int packetSize, byte type = 0x04)
        {
            var data = Buf.ToArray(); int max = packetSize - 8, off = 0; byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - off);
                // Bytes 4 and 5 of the header, the SPID, are always 0 here; SQL Server puts the
                // session's process ID there. The packet ID wraps after 255 through the byte cast,
                // as in TDS.
                var h = new byte[] { type, (byte)(off + n >= data.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, id++, 0 };
                s.Write(h, 0, 8); s.Write(data, off, n); off += n;
            } while (off < data.Length);
            s.Flush(); Buf.SetLength(0);
        }

        /// <summary>Reads one whole client message; null at end of stream.</summary>
        public static byte[] Receive(Stream s, out byte type, out byte status)
        {
            var ms = new MemoryStream(); type = 0; status = 0; var h = new byte[8];
            while (true)
            {
                if (!Fill(s, h, 8)) return null;
                if (ms.Length == 0) status = h[1];
                type = h[0];
                int len = (h[2] << 8 | h[3]) - 8; var d = new byte[len];
                if (!Fill(s, d, len)) return null;
                ms.Write(d, 0, len);
                if ((h[1] & 1) != 0) return ms.ToArray();
            }
        }
        static bool Fill(Stream s, byte[] b, int n)
        {
            for (int o = 0, r; o < n; o += r) if ((r = s.Read(b, o, n - o)) <= 0) return false;
            return true;
        }
    }
}
