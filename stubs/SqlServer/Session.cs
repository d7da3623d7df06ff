// Stand-in for Microsoft SQL Server: one client connection. PRELOGIN (no encryption), LOGIN7 with a SQL
// login checked against the stand-in's own user and password, then SQL batches, sp_executesql RPCs,
// transaction-manager requests and attentions, each answered with TDS tokens.
using System.Numerics;
using System.Text;
using MySqlConnector;

namespace SqlServerStandIn;

sealed class Session : IOutput
{
    readonly TdsStream _t;
    readonly string _user, _password;
    Engine _e;
    TokenWriter _w = new();
    byte _doneToken = 0xFD;

    public Session(Stream s, string user, string password) { _t = new TdsStream(s); _user = user; _password = password; }

    public void Run()
    {
        var pre = _t.Read();
        if (pre == null || pre.Value.Type != 0x12) return;
        _t.Write(0x04, PreloginReply());
        var login = _t.Read();
        if (login == null || login.Value.Type != 0x10 || !Login(login.Value.Data)) return;
        try
        {
            while (_t.Read() is { } m)
            {
                _w = new TokenWriter();
                if ((m.Status & 0x18) != 0) { _e.Reset(); _w.EnvChangeBytes(18, Array.Empty<byte>(), Array.Empty<byte>()); }
                switch (m.Type)
                {
                    case 0x01: Batch(m.Data); break;
                    case 0x03: Rpc(m.Data); break;
                    case 0x0E: Transaction(m.Data); break;
                    case 0x06: _w.Done(0xFD, 0x20, 0, 0); break;
                    default: _w.Error(50000, 16, $"Unsupported TDS message type {m.Type}."); _w.Done(0xFD, 0x02, 0, 0); break;
                }
                _t.Write(0x04, _w.Ms.ToArray());
            }
        }
        finally { _e?.Dispose(); }
    }

    static byte[] PreloginReply()
    {
        // Encryption option value 2 says encryption is not supported, and MARS is off. A client
        // that requires encryption therefore cannot connect, whereas SQL Server offers encrypted
        // sessions.
        var opts = new (byte Id, byte[] Data)[] { (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (4, new byte[] { 0 }) };
        var ms = new MemoryStream();
        int off = opts.Length * 5 + 1;
        foreach (var (id, data) in opts)
        {
            ms.WriteByte(id); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off);
            ms.WriteByte((byte)(data.Length >> 8)); ms.WriteByte((byte)data.Length);
            off += data.Length;
        }
        ms.WriteByte(0xFF);
        foreach (var (_, data) in opts) ms.Write(data);
        return ms.ToArray();
    }

    bool Login(byte[] d)
    {
        string Field(int at, bool password = false)
        {
            int off = BitConverter.ToUInt16(d, at), len = BitConverter.ToUInt16(d, at + 2);
            var b = d.AsSpan(off, len * 2).ToArray();
            if (password)
                for (int i = 0; i < b.Length; i++) { int x = b[i] ^ 0xA5; b[i] = (byte)(((x << 4) & 0xF0) | ((x >> 4) & 0x0F)); }
            return Encoding.Unicode.GetString(b);
        }
        int packetSize = BitConverter.ToInt32(d, 8);
        string user = Field(40), password = Field(44, true), db = Field(68);
        var w = new TokenWriter();
        if (user != _user || password != _password)
        {
            w.Error(18456, 14, $"Login failed for user '{user}'.");
            w.Done(0xFD, 0x02, 0, 0);
            _t.Write(0x04, w.Ms.ToArray());
            return false;
        }
        // An empty database name opens master here, whereas SQL Server opens the login's default
        // database.
        if (string.IsNullOrEmpty(db)) db = "master";
        try { _e = new Engine(db, this); }
        catch (Exception ex)
        {
            var te = ex as TsqlException ?? new TsqlException(4060, 11, $"Cannot open database \"{db}\" requested by the login. {ex.Message}");
            w.Error(te.Number, te.Class, te.Message);
            w.Error(18456, 14, $"Login failed for user '{user}'.");
            w.Done(0xFD, 0x02, 0, 0);
            _t.Write(0x04, w.Ms.ToArray());
            return false;
        }
        if (packetSize < 512 || packetSize > 32767) packetSize = 4096;
        w.EnvChange(1, db, "master");
        w.EnvChangeBytes(7, TokenWriter.Collation, Array.Empty<byte>());
        w.EnvChange(2, "us_english", "");
        w.EnvChange(4, packetSize.ToString(), "4096");
        w.LoginAck();
        w.Done(0xFD, 0, 0, 0);
        _t.Write(0x04, w.Ms.ToArray());
        _t.PacketSize = packetSize;
        return true;
    }

    // ---- requests -------------------------------------------------------------------------------

    void Batch(byte[] data)
    {
        var r = new TdsReader(data);
        r.SkipAllHeaders();
        var text = Encoding.Unicode.GetString(data, r.Pos, data.Length - r.Pos);
        _doneToken = 0xFD;
        _e.Params = new();
        bool ok = Execute(text);
        _w.Done(0xFD, ok ? 0 : 0x02, 0, 0);
    }

    void Rpc(byte[] data)
    {
        var r = new TdsReader(data);
        r.SkipAllHeaders();
        string proc;
        int nameLen = r.U16();
        // Only procedure ID 10 is known. Other well-known IDs, such as those of sp_prepare and
        // sp_execute, become "?" and are refused, unlike SQL Server.
        if (nameLen == 0xFFFF) proc = r.U16() == 10 ? "sp_executesql" : "?";
        else proc = r.Uni(nameLen);
        r.U16();
        var values = new List<(string Name, object Value)>();
        while (!r.Eof && r.B[r.Pos] != 0xFF && r.B[r.Pos] != 0x80)
        {
            var name = r.BVarChar();
            r.U8();
            values.Add((name, ReadValue(r)));
        }
        _doneToken = 0xFF;
        bool ok;
        // Every procedure but sp_executesql is refused with error 2812, whereas SQL Server runs
        // any stored procedure by name.
        if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || values.Count == 0)
        {
            _w.Error(2812, 16, $"Could not find stored procedure '{proc}'.");
            ok = false;
        }
        else
        {
            _e.Params = new();
            // The parameter-declaration string is skipped and each status byte is ignored. Values
            // therefore keep the types they were sent with, and no output parameter is ever
            // returned, unlike SQL Server.
            foreach (var (n, v) in values.Skip(2)) _e.Params[n.ToLowerInvariant()] = v;
            ok = Execute(values[0].Value as string ?? "");
        }
        if (ok) _w.ReturnStatus(0);
        _w.Done(0xFE, ok ? 0 : 0x02, 0, 0);
    }

    bool Execute(string text)
    {
        // SqlClient's KeyInfo/SchemaOnly wrappers set these per request; nothing resets them afterwards.
        _e.FmtOnly = _e.Browse = false;
        try { _e.RunBatch(text); return true; }
        catch (TsqlException ex) { _w.Error(ex.Number, ex.Class, ex.Message); }
        catch (Exception ex) { _w.Error(50000, 16, ex.Message); }
        finally { _e.FmtOnly = _e.Browse = false; }
        return false;
    }

    void Transaction(byte[] data)
    {
        var r = new TdsReader(data);
        r.SkipAllHeaders();
        int type = r.U16();
        try
        {
            switch (type)
            {
                case 5: _e.BeginTran(true, r.U8()); break;
                case 7: _e.CommitTran(true); break;
                case 8: _e.RollbackTran(true); break;
                // A save-transaction request is acknowledged without making a savepoint, whereas
                // SQL Server records one that a later rollback can return to.
                case 9: break;
                default: throw new TsqlException(50000, 16, $"Unsupported transaction request {type}.");
            }
            _w.Done(0xFD, 0, 0, 0);
        }
        catch (Exception ex)
        {
            var te = ex as TsqlException ?? (ex is MySqlException me ? Errors.Map(me) : new TsqlException(50000, 16, ex.Message));
            _w.Error(te.Number, te.Class, te.Message);
            _w.Done(0xFD, 0x02, 0, 0);
        }
    }

    // ---- IOutput --------------------------------------------------------------------------------

    public void Results(ResultSet rs, bool browse)
    {
        // Whole result sets only: a value that fails to encode must not leave half a row in the reply.
        var tw = new TokenWriter();
        rs.WriteMeta(tw, browse);
        rs.WriteRows(tw);
        _w.Raw(tw.Ms.ToArray());
    }
    public void Done(int curCmd, long count, bool hasCount) => _w.Done(_doneToken, 0x01 | (hasCount ? 0x10 : 0), curCmd, count);
    public void Env(byte type, byte[] newValue, byte[] oldValue) => _w.EnvChangeBytes(type, newValue, oldValue);

    // ---- RPC parameter values -------------------------------------------------------------------

    static readonly Encoding Ansi;
    static Session()
    {
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        Ansi = Encoding.GetEncoding(1252);
    }

    static object ReadValue(TdsReader r)
    {
        byte type = r.U8();
        switch (type)
        {
            case 0x1F: return DBNull.Value;
            case 0x30: return r.U8();
            case 0x34: return (short)r.U16();
            case 0x38: return r.I32();
            case 0x7F: return r.I64();
            case 0x32: return r.U8() != 0;
            case 0x3B: return BitConverter.ToSingle(r.Bytes(4));
            case 0x3E: return BitConverter.ToDouble(r.Bytes(8));
            case 0x3C: return Money(r, 8);
            case 0x7A: return Money(r, 4);
            case 0x3D: return DateTimeValue(r, 8);
            case 0x3A: return DateTimeValue(r, 4);
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    r.U8();
                    int len = r.U8();
                    if (len == 0) return DBNull.Value;
                    return type switch
                    {
                        0x26 => len switch { 1 => r.U8(), 2 => (short)r.U16(), 4 => r.I32(), _ => (object)r.I64() },
                        0x68 => r.U8() != 0,
                        0x6D => len == 4 ? BitConverter.ToSingle(r.Bytes(4)) : BitConverter.ToDouble(r.Bytes(8)),
                        0x6E => Money(r, len),
                        0x6F => DateTimeValue(r, len),
                        _ => new Guid(r.Bytes(16)),
                    };
                }
            case 0x6A: case 0x6C:
                {
                    r.U8(); r.U8(); int scale = r.U8();
                    int len = r.U8();
                    if (len == 0) return DBNull.Value;
                    bool positive = r.U8() == 1;
                    var mag = new BigInteger(r.Bytes(len - 1), isUnsigned: true);
                    var d = (decimal)mag;
                    for (int i = 0; i < scale; i++) d /= 10;
                    return positive ? d : -d;
                }
            case 0x28:
                {
                    int len = r.U8();
                    return len == 0 ? DBNull.Value : Date(r);
                }
            case 0x29: case 0x2A: case 0x2B:
                {
                    int scale = r.U8();
                    int len = r.U8();
                    if (len == 0) return DBNull.Value;
                    int timeLen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    long t = 0;
                    var tb = r.Bytes(timeLen);
                    for (int i = timeLen - 1; i >= 0; i--) t = (t << 8) | tb[i];
                    for (int i = scale; i < 7; i++) t *= 10;
                    if (type == 0x29) return new TimeSpan(t);
                    var dt = Date(r).AddTicks(t);
                    if (type == 0x2A) return dt;
                    short offset = (short)r.U16();
                    return new DateTimeOffset(dt.AddMinutes(offset), TimeSpan.FromMinutes(offset));
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                {
                    int max = r.U16();
                    // The collation is skipped, and varchar and char values are always decoded as
                    // code page 1252. SQL Server instead uses the code page of the parameter's
                    // collation.
                    r.Bytes(5);
                    var enc = type is 0xE7 or 0xEF ? Encoding.Unicode : Ansi;
                    var b = max == 0xFFFF ? Plp(r) : Short(r);
                    return b == null ? DBNull.Value : enc.GetString(b);
                }
            case 0xA5: case 0xAD:
                {
                    int max = r.U16();
                    var b = max == 0xFFFF ? Plp(r) : Short(r);
                    return b == null ? DBNull.Value : b;
                }
            case 0x63: case 0x23: case 0x22:
                {
                    r.I32();
                    if (type != 0x22) r.Bytes(5);
                    int len = r.I32();
                    if (len < 0) return DBNull.Value;
                    var b = r.Bytes(len);
                    return type == 0x22 ? b : (type == 0x63 ? Encoding.Unicode : Ansi).GetString(b);
                }
            case 0xF1:
                {
                    if (r.U8() != 0) { r.BVarChar(); r.BVarChar(); r.UsVarChar(); }
                    var b = Plp(r);
                    return b == null ? DBNull.Value : Encoding.Unicode.GetString(b);
                }
        }
        throw new TsqlException(8016, 16, $"The incoming RPC has a parameter of TDS type 0x{type:X2} that the stand-in does not read.");
    }

    static byte[] Short(TdsReader r)
    {
        int len = r.U16();
        return len == 0xFFFF ? null : r.Bytes(len);
    }

    static byte[] Plp(TdsReader r)
    {
        ulong total = r.U64();
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        while (true)
        {
            int n = (int)r.U32();
            if (n == 0) break;
            ms.Write(r.Bytes(n));
        }
        return ms.ToArray();
    }

    static decimal Money(TdsReader r, int len)
    {
        long v = len == 4 ? r.I32() : ((long)r.I32() << 32) | r.U32();
        return v / 10000m;
    }

    static DateTime DateTimeValue(TdsReader r, int len)
    {
        if (len == 4) { int days = r.U16(); int mins = r.U16(); return new DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins); }
        int d = r.I32(); uint ticks = r.U32();
        return new DateTime(1900, 1, 1).AddDays(d).AddMilliseconds(Math.Round(ticks * 10 / 3.0));
    }

    static DateTime Date(TdsReader r)
    {
        var b = r.Bytes(3);
        return DateTime.MinValue.AddDays(b[0] | (b[1] << 8) | (b[2] << 16));
    }
}
