// Stand-in for Microsoft SQL Server (the part of it this program's System.Data.SqlClient talks to):
// TDS 7.4 framing, PRELOGIN, LOGIN7, and the tokens of the replies. The data lives in MariaDB.
using System.Text;

namespace SqlServerStandIn;

/// <summary>Reads and writes TDS messages (one or more packets of an 8-byte header plus data).</summary>
sealed class TdsStream
{
    readonly Stream _s;
    public int PacketSize = 4096;
    public TdsStream(Stream s) => _s = s;

    /// <summary>Next whole message, or null when the client has gone. Status is the first packet's.</summary>
    public (byte Type, byte Status, byte[] Data)? Read()
    {
        var data = new MemoryStream();
        var hdr = new byte[8];
        byte type = 0, status = 0;
        bool first = true;
        while (true)
        {
            if (!ReadFull(hdr, 8)) return null;
            int len = (hdr[2] << 8) | hdr[3];
            var body = new byte[len - 8];
            if (!ReadFull(body, body.Length)) return null;
            if (first) { type = hdr[0]; status = hdr[1]; first = false; }
            data.Write(body);
            if ((hdr[1] & 0x01) != 0) return (type, status, data.ToArray());
        }
    }

    bool ReadFull(byte[] b, int n)
    {
        int off = 0;
        while (off < n)
        {
            int r = _s.Read(b, off, n - off);
            if (r <= 0) return false;
            off += r;
        }
        return true;
    }

    public void Write(byte type, byte[] payload)
    {
        int max = PacketSize - 8, off = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(max, payload.Length - off);
            bool last = off + n >= payload.Length;
            var pkt = new byte[n + 8];
            pkt[0] = type; pkt[1] = (byte)(last ? 1 : 0);
            pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)(n + 8);
            // Header bytes 4 and 5 (the SPID) and the window byte stay zero, whereas SQL Server
            // puts the session's SPID into each reply header.
            pkt[6] = id++;
            Buffer.BlockCopy(payload, off, pkt, 8, n);
            _s.Write(pkt);
            off += n;
        } while (off < payload.Length);
        _s.Flush();
    }
}

/// <summary>A little-endian reader over a request's data.</summary>
sealed class TdsReader
{
    public readonly byte[] B;
    public int Pos;
    public TdsReader(byte[] b, int pos = 0) { B = b; Pos = pos; }
    public bool Eof => Pos >= B.Length;
    public byte U8() => B[Pos++];
    public ushort U16() { var v = BitConverter.ToUInt16(B, Pos); Pos += 2; return v; }
    public int I32() { var v = BitConverter.ToInt32(B, Pos); Pos += 4; return v; }
    public uint U32() { var v = BitConverter.ToUInt32(B, Pos); Pos += 4; return v; }
    public long I64() { var v = BitConverter.ToInt64(B, Pos); Pos += 8; return v; }
    public ulong U64() { var v = BitConverter.ToUInt64(B, Pos); Pos += 8; return v; }
    public byte[] Bytes(int n) { var v = B.AsSpan(Pos, n).ToArray(); Pos += n; return v; }
    public string Uni(int chars) { var v = Encoding.Unicode.GetString(B, Pos, chars * 2); Pos += chars * 2; return v; }
    public string BVarChar() => Uni(U8());
    public string UsVarChar() => Uni(U16());

    /// <summary>Skips ALL_HEADERS (total length first, then the headers).</summary>
    public void SkipAllHeaders() { int total = BitConverter.ToInt32(B, Pos); Pos += total; }
}

/// <summary>Collects reply tokens; Flush sends them as one tabular-result message.</summary>
sealed class TokenWriter
{
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    public MemoryStream Ms = new();
    public void U8(int v) => Ms.WriteByte((byte)v);
    public void U16(int v) { U8(v); U8(v >> 8); }
    public void I32(int v) => Ms.Write(BitConverter.GetBytes(v));
    public void I64(long v) => Ms.Write(BitConverter.GetBytes(v));
    public void Raw(byte[] b) => Ms.Write(b);
    public void BVarChar(string s) { s ??= ""; U8(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { s ??= ""; U16(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }

    /// <summary>A token whose body follows a USHORT length.</summary>
    void Sized(byte token, Action<TokenWriter> body)
    {
        var inner = new TokenWriter();
        body(inner);
        U8(token); U16((int)inner.Ms.Length); Raw(inner.Ms.ToArray());
    }

    public void EnvChange(byte type, string nv, string ov) => Sized(0xE3, w => { w.U8(type); w.BVarChar(nv); w.BVarChar(ov); });
    public void EnvChangeBytes(byte type, byte[] nv, byte[] ov) =>
        Sized(0xE3, w => { w.U8(type); w.U8(nv.Length); w.Raw(nv); w.U8(ov.Length); w.Raw(ov); });

    public void LoginAck() => Sized(0xAD, w =>
    {
        w.U8(1); w.Raw(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        w.BVarChar("Microsoft SQL Server");
        w.Raw(new byte[] { 15, 0, 0x07, 0xD0 });
    });

    public void Error(int number, int cls, string msg, int state = 1) => Sized(0xAA, w =>
    {
        w.I32(number); w.U8(state); w.U8(cls); w.UsVarChar(msg);
        // The server name is always localhost, the procedure name empty and the line number 1. SQL
        // Server reports its own name and the batch line where the error arose.
        w.BVarChar("localhost"); w.BVarChar(""); w.I32(1);
    });

    public void Done(byte token, int status, int curCmd, long count)
    {
        U8(token); U16(status); U16(curCmd); I64(count);
    }

    public void ReturnStatus(int v) { U8(0x79); I32(v); }
}
