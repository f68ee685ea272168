// Stands in for SQL Server: the TDS 7.4 side of the stand-in. It reads the requests that
// System.Data.SqlClient sends (PRELOGIN, LOGIN7, SQL batch, RPC sp_executesql, transaction
// manager requests, attention) and writes the tokens it expects back (LOGINACK, ENVCHANGE,
// COLMETADATA, ROW, DONE, ERROR, RETURNSTATUS). Encryption is not supported.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

/// <summary>Reads and writes TDS packets on one client connection.</summary>
sealed class TdsStream
{
    public const byte SqlBatch = 0x01, Rpc = 0x03, TabularResult = 0x04, Attention = 0x06, TransactionManager = 0x0E, Login7 = 0x10, PreLogin = 0x12;
    readonly NetworkStream _net;
    public int PacketSize = 4096;
    byte _packetId = 1;

    public TdsStream(NetworkStream net) { _net = net; }

    /// <summary>Reads one whole message (all its packets). Returns null when the client has gone.</summary>
    public (byte type, byte status, byte[] body)? ReadMessage()
    {
        var body = new MemoryStream();
        byte type = 0, status = 0;
        var header = new byte[8];
        while (true)
        {
            if (!ReadExactly(header, 8)) return null;
            type = header[0];
            status |= header[1];
            int length = BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2));
            var data = new byte[length - 8];
            if (!ReadExactly(data, data.Length)) return null;
            body.Write(data);
            if ((header[1] & 0x01) != 0) break;
        }
        return (type, status, body.ToArray());
    }

    bool ReadExactly(byte[] buffer, int count)
    {
        int read = 0;
        while (read < count)
        {
            int n;
            try { n = _net.Read(buffer, read, count - read); }
            catch (IOException) { return false; }
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    /// <summary>Sends a message, split into packets of the negotiated size.</summary>
    public void WriteMessage(byte type, byte[] payload)
    {
        int max = PacketSize - 8, offset = 0;
        do
        {
            int len = Math.Min(max, payload.Length - offset);
            bool last = offset + len >= payload.Length;
            var packet = new byte[len + 8];
            packet[0] = type;
            packet[1] = (byte)(last ? 0x01 : 0x00);
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(2), (ushort)(len + 8));
            // Bytes 4 and 5 of the header, the SPID, stay zero here, whereas SQL Server puts the
            // session's process id there.
            packet[6] = _packetId++;
            Buffer.BlockCopy(payload, offset, packet, 8, len);
            _net.Write(packet);
            offset += len;
        } while (offset < payload.Length);
        _net.Flush();
    }
}

/// <summary>Little-endian reader over a request body.</summary>
sealed class TdsReader
{
    readonly byte[] _b;
    public int Pos;
    public TdsReader(byte[] b, int pos = 0) { _b = b; Pos = pos; }
    public bool AtEnd => Pos >= _b.Length;
    public byte Byte() => _b[Pos++];
    public ushort UShort() { var v = BinaryPrimitives.ReadUInt16LittleEndian(_b.AsSpan(Pos)); Pos += 2; return v; }
    public short Short() { var v = BinaryPrimitives.ReadInt16LittleEndian(_b.AsSpan(Pos)); Pos += 2; return v; }
    public int Int() { var v = BinaryPrimitives.ReadInt32LittleEndian(_b.AsSpan(Pos)); Pos += 4; return v; }
    public uint UInt() { var v = BinaryPrimitives.ReadUInt32LittleEndian(_b.AsSpan(Pos)); Pos += 4; return v; }
    public long Long() { var v = BinaryPrimitives.ReadInt64LittleEndian(_b.AsSpan(Pos)); Pos += 8; return v; }
    public ulong ULong() { var v = BinaryPrimitives.ReadUInt64LittleEndian(_b.AsSpan(Pos)); Pos += 8; return v; }
    public byte[] Bytes(int n) { var v = _b.AsSpan(Pos, n).ToArray(); Pos += n; return v; }
    public string Unicode(int chars) { var v = Encoding.Unicode.GetString(_b, Pos, chars * 2); Pos += chars * 2; return v; }
    public string BVarChar() => Unicode(Byte());

    /// <summary>Skips the ALL_HEADERS block that TDS 7.2+ puts before batches, RPCs and transaction requests.</summary>
    public void SkipAllHeaders()
    {
        // The header contents are skipped unread, so a transaction descriptor sent by the client
        // has no effect here; SQL Server reads it to tie the request to its transaction.
        int total = BinaryPrimitives.ReadInt32LittleEndian(_b.AsSpan(Pos));
        Pos += total;
    }
}

/// <summary>Builds a token stream for a response.</summary>
sealed class TdsWriter
{
    readonly MemoryStream _m = new();
    public byte[] ToArray() => _m.ToArray();
    public int Length => (int)_m.Length;
    public void Byte(byte v) => _m.WriteByte(v);
    public void Bytes(byte[] v) => _m.Write(v);
    public void UShort(ushort v) { Span<byte> s = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(s, v); _m.Write(s); }
    public void Short(short v) { Span<byte> s = stackalloc byte[2]; BinaryPrimitives.WriteInt16LittleEndian(s, v); _m.Write(s); }
    public void Int(int v) { Span<byte> s = stackalloc byte[4]; BinaryPrimitives.WriteInt32LittleEndian(s, v); _m.Write(s); }
    public void UInt(uint v) { Span<byte> s = stackalloc byte[4]; BinaryPrimitives.WriteUInt32LittleEndian(s, v); _m.Write(s); }
    public void Long(long v) { Span<byte> s = stackalloc byte[8]; BinaryPrimitives.WriteInt64LittleEndian(s, v); _m.Write(s); }
    public void ULong(ulong v) { Span<byte> s = stackalloc byte[8]; BinaryPrimitives.WriteUInt64LittleEndian(s, v); _m.Write(s); }
    public void Unicode(string s) => _m.Write(Encoding.Unicode.GetBytes(s));
    public void BVarChar(string s) { Byte((byte)s.Length); Unicode(s); }
    public void UsVarChar(string s) { UShort((ushort)s.Length); Unicode(s); }

    /// <summary>A token whose body is preceded by its 2-byte length.</summary>
    public void Token(byte token, Action<TdsWriter> body)
    {
        var inner = new TdsWriter();
        body(inner);
        Byte(token);
        UShort((ushort)inner.Length);
        Bytes(inner.ToArray());
    }

    public const ushort DoneFinal = 0x00, DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttn = 0x20;

    public void Done(byte token, ushort status, ushort curCmd, long rows)
    {
        Byte(token);
        UShort(status);
        UShort(curCmd);
        Long(rows);
    }

    public void Error(int number, byte state, byte cls, string message, string server, int line)
    {
        Token(0xAA, w =>
        {
            w.Int(number);
            w.Byte(state);
            w.Byte(cls);
            w.UsVarChar(message);
            w.BVarChar(server);
            // The procedure name is always empty here, whereas SQL Server names the procedure the
            // error was raised in.
            w.BVarChar("");
            w.Int(line);
        });
    }

    public void EnvChange(byte type, string newValue, string oldValue) =>
        Token(0xE3, w => { w.Byte(type); w.BVarChar(newValue); w.BVarChar(oldValue); });
}
