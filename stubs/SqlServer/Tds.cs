// Stand-in for SQL Server: the TDS 7.4 wire format (packets, tokens, type info) as Mono's SqlClient speaks it.
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// <summary>Reads and writes whole TDS messages over the client's socket.</summary>
class TdsStream
{
    readonly Stream s;
    public int PacketSize = 4096;
    public bool ResetConnection;
    public TdsStream(Stream s) { this.s = s; }

    public (byte type, byte[] data) Read()
    {
        var ms = new MemoryStream(); byte type = 0; var head = new byte[8]; bool first = true;
        while (true)
        {
            if (!Fill(head, 8)) return (0, null);
            type = head[0];
            if (first) { ResetConnection = (head[1] & 0x08) != 0; first = false; }
            int len = (head[2] << 8) | head[3];
            var body = new byte[len - 8];
            if (!Fill(body, body.Length)) return (0, null);
            ms.Write(body);
            if ((head[1] & 0x01) != 0) return (type, ms.ToArray());
        }
    }

    bool Fill(byte[] b, int n)
    {
        int got = 0;
        while (got < n) { int r = s.Read(b, got, n - got); if (r <= 0) return false; got += r; }
        return true;
    }

    public void Write(byte type, byte[] data)
    {
        int max = PacketSize - 8, off = 0; byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - off); bool last = off + n >= data.Length;
            var p = new byte[n + 8];
            // Header bytes 4–5 (the SPID) and byte 7 are left zero, whereas SQL Server fills in
            // the session's SPID.
            p[0] = type; p[1] = (byte)(last ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = id++;
            Buffer.BlockCopy(data, off, p, 8, n);
            s.Write(p); off += n;
        } while (off < data.Length);
        s.Flush();
    }
}

/// <summary>Cursor over a request message.</summary>
class TdsReader
{
    public readonly byte[] B; public int P;
    public TdsReader(byte[] b, int p = 0) { B = b; P = p; }
    public bool More => P < B.Length;
    public byte U8() => B[P++];
    public ushort U16() { var v = BitConverter.ToUInt16(B, P); P += 2; return v; }
    public int I32() { var v = BitConverter.ToInt32(B, P); P += 4; return v; }
    public uint U32() { var v = BitConverter.ToUInt32(B, P); P += 4; return v; }
    public ulong U64() { var v = BitConverter.ToUInt64(B, P); P += 8; return v; }
    public byte[] Bytes(int n) { var r = new byte[n]; Buffer.BlockCopy(B, P, r, 0, n); P += n; return r; }
    public string Chars(int n) { var r = Encoding.Unicode.GetString(B, P, n * 2); P += n * 2; return r; }
    public string BVarChar() => Chars(U8());
    public string UsVarChar() => Chars(U16());
    public void SkipAllHeaders() { int total = BitConverter.ToInt32(B, P); P += total; }
}

/// <summary>The column and parameter types the stand-in sends and receives.</summary>
enum Kind { Int1, Int2, Int4, Int8, Bit, Float4, Float8, Decimal, NVarChar, DateTime2, Date, Guid, VarBinary }

/// <summary>A TDS column: its name, kind and (for decimals) scale.</summary>
class TdsColumn
{
    public string Name; public Kind Kind; public byte Scale;
    public TdsColumn(string name, Kind kind, byte scale = 0) { Name = name; Kind = kind; Scale = scale; }
}

/// <summary>Builds the token stream of a reply.</summary>
class TdsWriter
{
    readonly MemoryStream ms = new();
    int lastDoneStatus = -1;
    public byte[] ToArray()
    {
        if (lastDoneStatus >= 0) { var b = ms.GetBuffer(); b[lastDoneStatus] &= 0xFE; }
        return ms.ToArray();
    }
    public bool HasDone => lastDoneStatus >= 0;
    public void U8(int v) => ms.WriteByte((byte)v);
    public void U16(int v) { U8(v); U8(v >> 8); }
    public void I32(int v) => ms.Write(BitConverter.GetBytes(v));
    public void I64(long v) => ms.Write(BitConverter.GetBytes(v));
    public void Raw(byte[] b) => ms.Write(b);
    public void BVarChar(string s) { s ??= ""; U8(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { s ??= ""; U16(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }

    byte[] Sub(Action<TdsWriter> f) { var w = new TdsWriter(); f(w); return w.ms.ToArray(); }
    void Sized(byte token, Action<TdsWriter> f) { var b = Sub(f); U8(token); U16(b.Length); Raw(b); }

    public void EnvChange(byte type, string nv, string ov) =>
        Sized(0xE3, w => { w.U8(type); w.BVarChar(nv); w.BVarChar(ov); });
    public void EnvChangeBytes(byte type, byte[] nv, byte[] ov) =>
        Sized(0xE3, w => { w.U8(type); w.U8(nv.Length); w.Raw(nv); w.U8(ov.Length); w.Raw(ov); });

    public void Message(bool error, int number, byte cls, string msg, string proc = "", int line = 1) =>
        Sized((byte)(error ? 0xAA : 0xAB), w =>
        {
            // The state is fixed at 1 and the server name at "SQLSTANDIN", whereas SQL Server
            // sends the error's own state and its real server name.
            w.I32(number); w.U8(1); w.U8(cls); w.UsVarChar(msg); w.BVarChar("SQLSTANDIN"); w.BVarChar(proc); w.I32(line);
        });

    public void LoginAck() => Sized(0xAD, w =>
    {
        // The TDS version and the program version are fixed bytes here, whereas SQL Server reports
        // its own version.
        w.U8(1); w.Raw(new byte[] { 0x74, 0, 0, 4 }); w.BVarChar("Microsoft SQL Server"); w.Raw(new byte[] { 0x0a, 0x32, 0x17, 0x70 });
    });

    public void Done(byte token, int status, int curCmd, long count)
    {
        U8(token); lastDoneStatus = (int)ms.Position; U16(status | 0x01); U16(curCmd); I64(count);
    }

    public void ReturnStatus(int v) { U8(0x79); I32(v); }

    public void ReturnValue(int ordinal, string name, TdsColumn c, object v)
    {
        U8(0xAC); U16(ordinal); BVarChar(name); U8(1); I32(0); U16(0); TypeInfo(c); Value(c, v);
    }

    public void ColMetadata(IList<TdsColumn> cols)
    {
        U8(0x81); U16(cols.Count);
        // Every column is flagged nullable, whatever its definition, whereas SQL Server clears
        // that flag for NOT NULL columns.
        foreach (var c in cols) { I32(0); U16(0x01 | 0x08); TypeInfo(c); BVarChar(c.Name); }
    }

    public void Row(IList<TdsColumn> cols, object[] values)
    {
        U8(0xD1);
        for (int i = 0; i < cols.Count; i++) Value(cols[i], values[i]);
    }

    static readonly byte[] Collation = { 0x09, 0x04, 0xd0, 0x00, 0x34 };

    public void TypeInfo(TdsColumn c)
    {
        switch (c.Kind)
        {
            case Kind.Int1: U8(0x26); U8(1); break;
            case Kind.Int2: U8(0x26); U8(2); break;
            case Kind.Int4: U8(0x26); U8(4); break;
            case Kind.Int8: U8(0x26); U8(8); break;
            case Kind.Bit: U8(0x68); U8(1); break;
            case Kind.Float4: U8(0x6D); U8(4); break;
            case Kind.Float8: U8(0x6D); U8(8); break;
            // Decimals always go out with precision 38 and length 17, whereas SQL Server sends the
            // declared precision, e.g. decimal(10,2) as precision 10 with a shorter length.
            case Kind.Decimal: U8(0x6A); U8(17); U8(38); U8(c.Scale); break;
            // Every nvarchar column is described as nvarchar(max) with one fixed collation and PLP
            // values, whereas SQL Server sends the declared length (nvarchar(50) as 100 bytes) and
            // the column's own collation.
            case Kind.NVarChar: U8(0xE7); U16(0xFFFF); Raw(Collation); break;
            // Scale 7 is sent whatever scale the column was declared with, whereas SQL Server
            // sends the declared scale.
            case Kind.DateTime2: U8(0x2A); U8(7); break;
            case Kind.Date: U8(0x28); break;
            case Kind.Guid: U8(0x24); U8(16); break;
            case Kind.VarBinary: U8(0xA5); U16(0xFFFF); break;
        }
    }

    public void Value(TdsColumn c, object v)
    {
        bool nul = v == null || v is DBNull;
        switch (c.Kind)
        {
            case Kind.NVarChar: Plp(nul ? null : Encoding.Unicode.GetBytes(Text(v))); return;
            case Kind.VarBinary: Plp(nul ? null : (byte[])v); return;
        }
        if (nul) { U8(0); return; }
        switch (c.Kind)
        {
            case Kind.Int1: U8(1); U8(Convert.ToByte(v)); break;
            case Kind.Int2: U8(2); U16(Convert.ToInt16(v)); break;
            case Kind.Int4: U8(4); I32(Convert.ToInt32(v)); break;
            case Kind.Int8: U8(8); I64(Convert.ToInt64(v)); break;
            case Kind.Bit: U8(1); U8(v is bool b ? (b ? 1 : 0) : Convert.ToInt32(v) != 0 ? 1 : 0); break;
            case Kind.Float4: U8(4); Raw(BitConverter.GetBytes(Convert.ToSingle(v))); break;
            case Kind.Float8: U8(8); Raw(BitConverter.GetBytes(Convert.ToDouble(v))); break;
            case Kind.Decimal:
                {
                    var d = Math.Round(Convert.ToDecimal(v), c.Scale);
                    var bits = decimal.GetBits(d); int scale = (bits[3] >> 16) & 0xFF;
                    var mag = ((BigInteger)(uint)bits[2] << 64) | ((BigInteger)(uint)bits[1] << 32) | (uint)bits[0];
                    mag *= BigInteger.Pow(10, c.Scale - scale);
                    var mb = mag.ToByteArray(isUnsigned: true, isBigEndian: false);
                    U8(17); U8(d < 0 ? 0 : 1);
                    var m16 = new byte[16]; Buffer.BlockCopy(mb, 0, m16, 0, Math.Min(16, mb.Length)); Raw(m16);
                    break;
                }
            case Kind.DateTime2:
                {
                    var t = v is DateTimeOffset o ? o.UtcDateTime : Convert.ToDateTime(v);
                    U8(8); var ticks = BitConverter.GetBytes(t.TimeOfDay.Ticks);
                    ms.Write(ticks, 0, 5); Days(t);
                    break;
                }
            case Kind.Date:
                U8(3); Days(v is DateOnly dd ? dd.ToDateTime(TimeOnly.MinValue) : Convert.ToDateTime(v)); break;
            case Kind.Guid: U8(16); Raw(((Guid)v).ToByteArray()); break;
        }
    }

    void Days(DateTime t) { int days = (int)(t.Date - DateTime.MinValue).TotalDays; U8(days); U8(days >> 8); U8(days >> 16); }

    void Plp(byte[] b)
    {
        if (b == null) { I64(-1); return; }
        I64(b.Length);
        if (b.Length > 0) { I32(b.Length); Raw(b); }
        I32(0);
    }

    public static string Text(object v) => v switch
    {
        string s => s,
        bool b => b ? "1" : "0",
        DateTime t => t.ToString("yyyy-MM-dd HH:mm:ss.fff"),
        IFormattable f => f.ToString(null, System.Globalization.CultureInfo.InvariantCulture),
        _ => v.ToString()
    };
}

/// <summary>Reads a parameter's TYPE_INFO and value from an RPC request.</summary>
static class TdsParams
{
    /// <summary>Returns the T-SQL type name and the value (DBNull for NULL).</summary>
    public static (string type, object value) Read(TdsReader r)
    {
        byte t = r.U8();
        switch (t)
        {
            case 0x30: return ("tinyint", r.U8());
            case 0x34: return ("smallint", (short)r.U16());
            case 0x38: return ("int", r.I32());
            case 0x7F: return ("bigint", (long)r.U64());
            case 0x32: return ("bit", r.U8() != 0);
            case 0x3E: return ("float", BitConverter.ToDouble(r.Bytes(8)));
            case 0x3B: return ("real", BitConverter.ToSingle(r.Bytes(4)));
            case 0x3D: return ("datetime", DateTime8(r));
            case 0x26:
                {
                    int max = r.U8(), len = r.U8();
                    string name = max switch { 1 => "tinyint", 2 => "smallint", 4 => "int", _ => "bigint" };
                    if (len == 0) return (name, DBNull.Value);
                    return (name, len switch { 1 => r.U8(), 2 => (short)r.U16(), 4 => r.I32(), _ => (object)(long)r.U64() });
                }
            case 0x68: { r.U8(); int len = r.U8(); return ("bit", len == 0 ? DBNull.Value : r.U8() != 0); }
            case 0x6D:
                {
                    r.U8(); int len = r.U8();
                    if (len == 0) return ("float", DBNull.Value);
                    return ("float", len == 4 ? BitConverter.ToSingle(r.Bytes(4)) : BitConverter.ToDouble(r.Bytes(8)));
                }
            case 0x6E:
                {
                    r.U8(); int len = r.U8();
                    if (len == 0) return ("money", DBNull.Value);
                    long m = len == 4 ? r.I32() : ((long)r.I32() << 32) | r.U32();
                    return ("money", m / 10000m);
                }
            case 0x6A: case 0x6C:
                {
                    r.U8(); r.U8(); int scale = r.U8(); int len = r.U8();
                    if (len == 0) return ("decimal", DBNull.Value);
                    bool pos = r.U8() == 1; var mag = new BigInteger(r.Bytes(len - 1), isUnsigned: true);
                    var d = (decimal)mag / (decimal)BigInteger.Pow(10, scale);
                    return ("decimal", pos ? d : -d);
                }
            case 0x6F:
                {
                    r.U8(); int len = r.U8();
                    if (len == 0) return ("datetime", DBNull.Value);
                    if (len == 4) { int days = r.U16(), mins = r.U16(); return ("datetime", new DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins)); }
                    return ("datetime", DateTime8(r));
                }
            case 0x28: { int len = r.U8(); return ("date", len == 0 ? DBNull.Value : DateFrom(r)); }
            case 0x29: case 0x2A: case 0x2B:
                {
                    int scale = r.U8(), len = r.U8();
                    string name = t == 0x29 ? "time" : t == 0x2A ? "datetime2" : "datetimeoffset";
                    if (len == 0) return (name, DBNull.Value);
                    int tlen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    var tb = new byte[8]; Buffer.BlockCopy(r.Bytes(tlen), 0, tb, 0, tlen);
                    long ticks = BitConverter.ToInt64(tb) * (long)Math.Pow(10, 7 - scale);
                    if (t == 0x29) return (name, new TimeSpan(ticks));
                    var dt = DateFrom(r).AddTicks(ticks);
                    if (t == 0x2B) { short off = (short)r.U16(); return (name, new DateTimeOffset(dt, TimeSpan.Zero).ToOffset(TimeSpan.FromMinutes(off))); }
                    return (name, dt);
                }
            case 0x24: { r.U8(); int len = r.U8(); return ("uniqueidentifier", len == 0 ? DBNull.Value : new Guid(r.Bytes(16))); }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = r.U16(); bool text = t != 0xA5 && t != 0xAD;
                    // The collation bytes are skipped, so varchar and char data below is decoded
                    // as Latin-1 whatever code page the collation names, whereas SQL Server uses
                    // that code page.
                    if (text) r.Bytes(5);
                    string name = t switch { 0xE7 => "nvarchar", 0xEF => "nchar", 0xA7 => "varchar", 0xAF => "char", _ => "varbinary" };
                    byte[] data;
                    if (max == 0xFFFF) data = Plp(r);
                    else { int len = r.U16(); data = len == 0xFFFF ? null : r.Bytes(len); }
                    if (data == null) return (name, DBNull.Value);
                    if (!text) return (name, data);
                    return (name, t == 0xE7 || t == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data));
                }
            case 0x63: case 0x23: case 0x22:
                {
                    r.I32(); if (t != 0x22) r.Bytes(5);
                    string name = t == 0x63 ? "ntext" : t == 0x23 ? "text" : "image";
                    int len = r.I32();
                    if (len < 0) return (name, DBNull.Value);
                    var data = r.Bytes(len);
                    if (t == 0x22) return (name, data);
                    return (name, t == 0x63 ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data));
                }
            case 0xF1:
                {
                    if (r.U8() != 0) { r.BVarChar(); r.BVarChar(); r.UsVarChar(); }
                    var data = Plp(r);
                    return ("xml", data == null ? DBNull.Value : Encoding.Unicode.GetString(data));
                }
        }
        // Parameter types not handled above, such as sql_variant or table-valued parameters, are
        // refused with an error here, whereas SQL Server accepts them.
        throw new TSqlError($"The stand-in does not read parameters of TDS type 0x{t:X2}.", 8016);
    }

    static byte[] Plp(TdsReader r)
    {
        ulong total = r.U64();
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        while (true) { int n = r.I32(); if (n == 0) break; ms.Write(r.Bytes(n)); }
        return ms.ToArray();
    }

    static DateTime DateTime8(TdsReader r)
    {
        int days = r.I32(); uint ticks300 = r.U32();
        return new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks300 * (10000000.0 / 300)));
    }

    static DateTime DateFrom(TdsReader r)
    {
        var b = r.Bytes(3); int days = b[0] | (b[1] << 8) | (b[2] << 16);
        return DateTime.MinValue.AddDays(days);
    }
}

/// <summary>An error that goes back to the client as an ERROR token (SqlException).</summary>
class TSqlError : Exception
{
    public int Number;
    public TSqlError(string msg, int number = 50000) : base(msg) { Number = number; }
}
