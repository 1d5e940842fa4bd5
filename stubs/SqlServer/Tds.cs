// Stand-in for Microsoft SQL Server: the TDS 7.4 data types and tokens (written from MS-TDS),
// used by the server in Program.cs to read requests and write responses.
using System.Globalization;
using System.Numerics;
using System.Text;

// TDS type codes (MS-TDS 2.2.5.4).
static class Tds
{
    public const byte Null = 0x1F, Int1 = 0x30, Bit = 0x32, Int2 = 0x34, Int4 = 0x38, DateTim4 = 0x3A, Flt4 = 0x3B,
        Money = 0x3C, DateTime = 0x3D, Flt8 = 0x3E, Money4 = 0x7A, Int8 = 0x7F,
        Guid = 0x24, IntN = 0x26, Decimal = 0x37, Numeric = 0x3F, BitN = 0x68, DecimalN = 0x6A, NumericN = 0x6C,
        FltN = 0x6D, MoneyN = 0x6E, DateTimN = 0x6F, DateN = 0x28, TimeN = 0x29, DateTime2N = 0x2A, DateTimeOffsetN = 0x2B,
        BigVarBin = 0xA5, BigVarChr = 0xA7, BigBinary = 0xAD, BigChar = 0xAF, NVarChar = 0xE7, NChar = 0xEF,
        Image = 0x22, Text = 0x23, NText = 0x63;

    public static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public static readonly Encoding Ansi = Encoding.GetEncoding(1252);
    // SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, flags, sort id 52.
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    public static readonly System.DateTime Epoch1900 = new(1900, 1, 1);

    public static bool IsString(byte t) => t is NVarChar or NChar or BigVarChr or BigChar or Text or NText;
    static int TimeLen(int scale) => scale <= 2 ? 3 : scale <= 4 ? 4 : 5;

    // A value as PostgreSQL reads it from text (parameters are sent untyped, so PostgreSQL infers their type).
    public static string Str(object v) => v switch
    {
        string s => s,
        bool b => b ? "1" : "0",
        System.DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", Inv),
        DateTimeOffset d => d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFFzzz", Inv),
        DateOnly d => d.ToString("yyyy-MM-dd", Inv),
        TimeOnly t => t.ToString("HH:mm:ss.FFFFFFF", Inv),
        TimeSpan t => t.ToString("c", Inv),
        byte[] b => "\\x" + Convert.ToHexString(b),
        IFormattable f => f.ToString(null, Inv),
        _ => v.ToString() ?? "",
    };

    public static System.DateTime ToDateTime(object v) => v switch
    {
        System.DateTime d => d,
        DateOnly d => d.ToDateTime(TimeOnly.MinValue),
        DateTimeOffset d => d.DateTime,
        _ => System.DateTime.Parse(Str(v), Inv),
    };

    public static TimeSpan ToTime(object v) => v switch
    {
        TimeSpan t => t,
        TimeOnly t => t.ToTimeSpan(),
        System.DateTime d => d.TimeOfDay,
        DateTimeOffset d => d.TimeOfDay,
        _ => TimeSpan.Parse(Str(v), Inv),
    };

    public static int Scale(decimal d) => (decimal.GetBits(d)[3] >> 16) & 0xFF;

    // Decodes a non-null value of a column or parameter from its TDS bytes.
    public static object Decode(Col c, byte[] d)
    {
        switch (c.Type)
        {
            case IntN: return d.Length switch { 1 => d[0], 2 => BitConverter.ToInt16(d), 4 => BitConverter.ToInt32(d), _ => BitConverter.ToInt64(d) };
            case BitN: return d[0] != 0;
            case FltN: return d.Length == 4 ? BitConverter.ToSingle(d) : BitConverter.ToDouble(d);
            case MoneyN:
                return d.Length == 4 ? BitConverter.ToInt32(d) / 10000m
                    : ((long)BitConverter.ToInt32(d) << 32 | BitConverter.ToUInt32(d, 4)) / 10000m;
            case DateTimN:
                return d.Length == 4 ? Epoch1900.AddDays(BitConverter.ToUInt16(d)).AddMinutes(BitConverter.ToUInt16(d, 2))
                    : Epoch1900.AddDays(BitConverter.ToInt32(d)).AddTicks(BitConverter.ToUInt32(d, 4) * 100000L / 3);
            case DecimalN:
                {
                    var s = new BigInteger(d.AsSpan(1), isUnsigned: true).ToString().PadLeft(c.Scale + 1, '0');
                    if (c.Scale > 0) s = s.Insert(s.Length - c.Scale, ".");
                    if (d[0] == 0) s = "-" + s;
                    return decimal.TryParse(s, NumberStyles.Number, Inv, out var m) ? m : s;
                }
            case Guid: return new System.Guid(d);
            case DateN: return System.DateTime.MinValue.AddDays(Int(d, 0, 3));
            case TimeN: return new TimeSpan(Ticks(d, 0, d.Length, c.Scale));
            case DateTime2N: return System.DateTime.MinValue.AddDays(Int(d, d.Length - 3, 3)).AddTicks(Ticks(d, 0, d.Length - 3, c.Scale));
            case DateTimeOffsetN:
                {
                    var utc = System.DateTime.MinValue.AddDays(Int(d, d.Length - 5, 3)).AddTicks(Ticks(d, 0, d.Length - 5, c.Scale));
                    return new DateTimeOffset(utc, TimeSpan.Zero).ToOffset(TimeSpan.FromMinutes(BitConverter.ToInt16(d, d.Length - 2)));
                }
            case NVarChar or NChar or NText: return Encoding.Unicode.GetString(d);
            // Bytes of every varchar, char and text value are read as code page 1252, whatever
            // collation the client sent for the column, where SQL Server decodes them with that
            // collation's code page.
            case BigVarChr or BigChar or Text: return Ansi.GetString(d);
            default: return d;
        }
    }

    static long Int(byte[] d, int o, int n) { long v = 0; for (int i = n - 1; i >= 0; i--) v = v << 8 | d[o + i]; return v; }
    static long Ticks(byte[] d, int o, int n, int scale) => Int(d, o, n) * (long)Math.Pow(10, 7 - scale);

    // Encodes a value (null for NULL) of a column, parameter or return value.
    public static void Value(Wr w, Col c, object? v)
    {
        if (v is DBNull) v = null;
        if (c.Type is NVarChar or NChar or BigVarChr or BigChar or BigVarBin or BigBinary)
        {
            byte[]? d = v == null ? null : v is byte[] b ? b
                : (c.Type is BigVarChr or BigChar ? Ansi : Encoding.Unicode).GetBytes(Str(v));
            if (c.Len != 0xFFFF) { w.U16(d == null ? 0xFFFF : d.Length); if (d != null) w.Bytes(d); return; }
            if (d == null) { w.I64(-1); return; }
            w.I64(d.Length);
            if (d.Length > 0) { w.I32(d.Length); w.Bytes(d); }
            w.I32(0);
            return;
        }
        if (v == null) { w.U8(0); return; }
        switch (c.Type)
        {
            case IntN:
                long l = Convert.ToInt64(v, Inv);
                w.U8(c.Len);
                for (int i = 0; i < c.Len; i++) w.U8((int)(l >> 8 * i));
                break;
            case BitN: w.U8(1); w.U8(v is string s ? (s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase) ? 1 : 0) : Convert.ToBoolean(v, Inv) ? 1 : 0); break;
            case FltN:
                w.U8(c.Len);
                w.Bytes(c.Len == 4 ? BitConverter.GetBytes(Convert.ToSingle(v, Inv)) : BitConverter.GetBytes(Convert.ToDouble(v, Inv)));
                break;
            case MoneyN:
                long m = (long)Math.Round(Convert.ToDecimal(v, Inv) * 10000);
                w.U8(c.Len);
                if (c.Len == 4) w.I32((int)m); else { w.I32((int)(m >> 32)); w.I32((int)m); }
                break;
            case DateTimN:
                {
                    var t = ToDateTime(v);
                    int days = (t.Date - Epoch1900).Days;
                    w.U8(c.Len);
                    if (c.Len == 4) { w.U16(days); w.U16((int)t.TimeOfDay.TotalMinutes); break; }
                    long ticks = (long)Math.Round(t.TimeOfDay.Ticks * 3 / 100000.0);
                    if (ticks >= 25920000) { days++; ticks = 0; }
                    w.I32(days); w.I32((int)ticks);
                    break;
                }
            case DateN: w.U8(3); Int(w, (ToDateTime(v).Date - System.DateTime.MinValue).Days, 3); break;
            case TimeN: w.U8(TimeLen(c.Scale)); Time(w, ToTime(v), c.Scale); break;
            case DateTime2N:
                {
                    var t = ToDateTime(v);
                    w.U8(TimeLen(c.Scale) + 3); Time(w, t.TimeOfDay, c.Scale); Int(w, (t.Date - System.DateTime.MinValue).Days, 3);
                    break;
                }
            case Guid: w.U8(16); w.Bytes((v is System.Guid g ? g : System.Guid.Parse(Str(v))).ToByteArray()); break;
            case DecimalN:
                {
                    decimal dv = Math.Round(Convert.ToDecimal(v, Inv), Math.Min((int)c.Scale, 28));
                    var bits = decimal.GetBits(dv);
                    var mag = (new BigInteger((uint)bits[2]) << 64 | new BigInteger((uint)bits[1]) << 32 | (uint)bits[0])
                        * BigInteger.Pow(10, c.Scale - Scale(dv));
                    var buf = new byte[16];
                    mag.ToByteArray(isUnsigned: true).CopyTo(buf, 0);
                    // Every decimal value goes out as 17 bytes, a sign byte and a 16-byte
                    // magnitude, where SQL Server sizes it by precision to 5, 9, 13 or 17 bytes.
                    w.U8(buf.Length + 1); w.U8(dv < 0 ? 0 : 1); w.Bytes(buf);
                    break;
                }
            // Other types, datetimeoffset, text, ntext and image among them, throw
            // NotSupportedException here, where SQL Server returns values of those types.
            default: throw new NotSupportedException($"TDS type 0x{c.Type:X2} is not supported");
        }
    }

    static void Int(Wr w, long v, int n) { for (int i = 0; i < n; i++) w.U8((int)(v >> 8 * i)); }
    static void Time(Wr w, TimeSpan t, int scale) => Int(w, t.Ticks / (long)Math.Pow(10, 7 - scale), TimeLen(scale));
}

// The type (and name) of a result column, parameter or bulk-load column.
sealed class Col
{
    public string Name = "";
    public byte Type;
    public int Len;          // byte length; 0xFFFF for the (max) types
    public byte Prec, Scale;
    public bool Fixed;       // a fixed-length type: its values carry no length
    public Col(byte type, int len = 0, int prec = 0, int scale = 0) { Type = type; Len = len; Prec = (byte)prec; Scale = (byte)scale; }

    public void WriteTypeInfo(Wr w)
    {
        w.U8(Type);
        switch (Type)
        {
            case Tds.DecimalN: w.U8(17); w.U8(Prec); w.U8(Scale); break;   // SqlBulkCopy writes 17-byte values whatever this says
            case Tds.DateN: break;
            case Tds.TimeN or Tds.DateTime2N or Tds.DateTimeOffsetN: w.U8(Scale); break;
            // Every string column is described with the one fixed collation, where SQL Server
            // reports each column's own collation.
            case Tds.NVarChar or Tds.NChar or Tds.BigVarChr or Tds.BigChar: w.U16(Len); w.Bytes(Tds.Collation); break;
            case Tds.BigVarBin or Tds.BigBinary: w.U16(Len); break;
            default: w.U8(Len); break;
        }
    }
}

// Reads a request: little-endian numbers, UCS-2 strings, TYPE_INFO and values.
sealed class Rd
{
    readonly byte[] b;
    public int P;
    public Rd(byte[] b, int p = 0) { this.b = b; P = p; }
    public bool End => P >= b.Length;
    public byte Peek() => b[P];
    public byte U8() => b[P++];
    public int U16() { int v = b[P] | b[P + 1] << 8; P += 2; return v; }
    public int I32() { int v = BitConverter.ToInt32(b, P); P += 4; return v; }
    public byte[] Bytes(int n) { var v = b[P..(P + n)]; P += n; return v; }
    public string Str(int chars) => Encoding.Unicode.GetString(Bytes(chars * 2));
    public string BVarChar() => Str(U8());
    public string BVarByteStr() => Str(U8() / 2);   // a name in a transaction-manager request: byte count, then UCS-2

    static readonly Dictionary<byte, (byte, int)> FixedTypes = new()
    {
        [Tds.Null] = (Tds.Null, 0), [Tds.Int1] = (Tds.IntN, 1), [Tds.Int2] = (Tds.IntN, 2), [Tds.Int4] = (Tds.IntN, 4), [Tds.Int8] = (Tds.IntN, 8),
        [Tds.Bit] = (Tds.BitN, 1), [Tds.Flt4] = (Tds.FltN, 4), [Tds.Flt8] = (Tds.FltN, 8), [Tds.Money] = (Tds.MoneyN, 8),
        [Tds.Money4] = (Tds.MoneyN, 4), [Tds.DateTime] = (Tds.DateTimN, 8), [Tds.DateTim4] = (Tds.DateTimN, 4),
    };

    public Col TypeInfo()
    {
        byte t = U8();
        if (FixedTypes.TryGetValue(t, out var f)) return new Col(f.Item1, f.Item2) { Fixed = true };
        switch (t)
        {
            case Tds.IntN or Tds.BitN or Tds.FltN or Tds.MoneyN or Tds.DateTimN or Tds.Guid: return new Col(t, U8());
            case Tds.DecimalN or Tds.NumericN or Tds.Decimal or Tds.Numeric: { U8(); int p = U8(); return new Col(Tds.DecimalN, 0, p, U8()); }
            case Tds.DateN: return new Col(t);
            case Tds.TimeN or Tds.DateTime2N or Tds.DateTimeOffsetN: return new Col(t, 0, 0, U8());
            case Tds.BigVarBin or Tds.BigBinary: return new Col(t, U16());
            case Tds.NVarChar or Tds.NChar or Tds.BigVarChr or Tds.BigChar: { var c = new Col(t, U16()); P += 5; return c; }
            case Tds.NText or Tds.Text: { var c = new Col(t, I32()); P += 5; return c; }
            case Tds.Image: return new Col(t, I32());
            // Other type codes, such as xml, sql_variant or user-defined types, throw
            // NotSupportedException here, where SQL Server accepts them.
            default: throw new NotSupportedException($"TDS type 0x{t:X2} is not supported");
        }
    }

    public object? Value(Col c)
    {
        byte[]? d;
        if (c.Fixed) d = Bytes(c.Len);
        else if (c.Type is Tds.Text or Tds.NText or Tds.Image) { int n = I32(); d = n < 0 ? null : Bytes(n); }
        else if (c.Type >= 0x80 && c.Len == 0xFFFF) d = Plp();
        else if (c.Type >= 0x80) { int n = U16(); d = n == 0xFFFF ? null : Bytes(n); }
        else { int n = U8(); d = n == 0 ? null : Bytes(n); }
        return d == null || c.Type == Tds.Null ? null : Tds.Decode(c, d);
    }

    byte[]? Plp()
    {
        long total = BitConverter.ToInt64(b, P); P += 8;
        if (total == -1) return null;
        var ms = new MemoryStream();
        for (int n; (n = I32()) != 0;) ms.Write(Bytes(n));
        return ms.ToArray();
    }
}

// Builds a response: numbers, strings and tokens (MS-TDS 2.2.7).
sealed class Wr
{
    public readonly MemoryStream S = new();
    public long LastDone = -1;
    int lastStatus;
    public void U8(int v) => S.WriteByte((byte)v);
    public void U16(int v) { U8(v); U8(v >> 8); }
    public void I32(int v) => S.Write(BitConverter.GetBytes(v));
    public void I64(long v) => S.Write(BitConverter.GetBytes(v));
    public void Bytes(byte[] b) => S.Write(b);
    public void BVarChar(string s) { if (s.Length > 255) s = s[..255]; U8(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    // A token whose body is preceded by its 2-byte length.
    public void Token(int tok, Action body)
    {
        U8(tok);
        long at = S.Position;
        U16(0);
        body();
        long end = S.Position;
        S.Position = at; U16((int)(end - at - 2)); S.Position = end;
    }

    public void EnvChange(int type, string nv, string ov) => Token(0xE3, () => { U8(type); BVarChar(nv); BVarChar(ov); });
    public void EnvChange(int type, byte[] nv, byte[] ov) => Token(0xE3, () => { U8(type); U8(nv.Length); Bytes(nv); U8(ov.Length); Bytes(ov); });

    // ERROR (0xAA) or INFO (0xAB).
    public void Message(int tok, int number, int cls, string msg, string proc) => Token(tok, () =>
    {
        I32(number); U8(1); U8(cls); UsVarChar(msg); BVarChar("127.0.0.1"); BVarChar(proc); I32(1);
    });

    // DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF). Status: 1 more, 2 error, 0x10 count, 0x20 attention.
    public void Done(int tok, int status, int curCmd, long count)
    {
        U8(tok); LastDone = S.Position; lastStatus = status; U16(status); U16(curCmd); I64(count);
    }

    // Makes the last DONE, which ends the response so far, the final one (clears its "more" bit).
    public void EndDone() { S.Position = LastDone; U16(lastStatus & ~1); S.Position = S.Length; }

    public void ColMetadata(List<Col> cols)
    {
        U8(0x81); U16(cols.Count);
        // Every column goes out with user type 0 and the same flags, where SQL Server reports each
        // column's own user type and flags.
        foreach (var c in cols) { I32(0); U16(0x09); c.WriteTypeInfo(this); BVarChar(c.Name); }
    }

    public void Row(List<Col> cols, object?[] row)
    {
        U8(0xD1);
        for (int i = 0; i < cols.Count; i++) Tds.Value(this, cols[i], row[i]);
    }

    public void ReturnStatus(int v) { U8(0x79); I32(v); }

    public void ReturnValue(int ordinal, string name, Col c, object? v)
    {
        U8(0xAC); U16(ordinal); BVarChar(name); U8(1); I32(0); U16(0x09); c.WriteTypeInfo(this); Tds.Value(this, c, v);
    }
}
