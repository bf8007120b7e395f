// SQL Server stand-in: TDS packets, token writing and parameter reading (MS-TDS), see Program.cs.
using System.Buffers.Binary;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

// Packets: 8-byte header (type, status, big-endian length, spid, packet id, window); a message ends with status bit 0x01.
class TdsStream(Stream s, int spid)
{
    public int PacketSize = 4096;
    byte packetId;

    public (byte type, byte[] data) ReadMessage()
    {
        var data = new MemoryStream();
        var header = new byte[8];
        byte type;
        while (true)
        {
            if (!ReadExact(header)) return (0, null);
            type = header[0];
            var body = new byte[BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8];
            if (!ReadExact(body)) return (0, null);
            data.Write(body);
            if ((header[1] & 1) != 0) break;
        }
        return (type, data.ToArray());
    }

    bool ReadExact(byte[] buf)
    {
        for (int n = 0; n < buf.Length;)
        {
            int r = s.Read(buf, n, buf.Length - n);
            if (r <= 0) return false;
            n += r;
        }
        return true;
    }

    public void WriteMessage(byte[] data, byte type = 4)
    {
        int max = PacketSize - 8, pos = 0;
        do
        {
            int n = Math.Min(max, data.Length - pos);
            var header = new byte[8];
            header[0] = type;
            header[1] = (byte)(pos + n == data.Length ? 1 : 0);
            BinaryPrimitives.WriteUInt16BigEndian(header.AsSpan(2), (ushort)(n + 8));
            BinaryPrimitives.WriteUInt16BigEndian(header.AsSpan(4), (ushort)spid);
            header[6] = ++packetId;
            s.Write(header);
            s.Write(data, pos, n);
            pos += n;
        } while (pos < data.Length);
        s.Flush();
    }
}

// A result column as sent in COLMETADATA.
class Column
{
    public string Name;
    public byte Type;   // one of the Tds.* type codes below
    public byte Size;   // INTN/FLTN length
    public byte Scale;  // DECIMALN scale
}

// Builds a response message out of tokens (little-endian, strings UCS-2).
class TokenWriter
{
    public const byte INTN = 0x26, BITN = 0x68, FLTN = 0x6D, GUIDN = 0x24, DATETIMN = 0x6F, DECIMALN = 0x6A, NTEXT = 0x63, IMAGE = 0x22;
    public const byte DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
    public const ushort DONE_MORE = 0x01, DONE_ERROR = 0x02, DONE_COUNT = 0x10, DONE_ATTN = 0x20;
    // SQL_Latin1_General_CP1_CI_AS
    public static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34];

    readonly MemoryStream m = new();
    readonly BinaryWriter w;
    public TokenWriter() { w = new BinaryWriter(m, Encoding.Unicode); }
    public byte[] ToArray() => m.ToArray();
    public bool Empty => m.Length == 0;

    void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    void UsVarChar(string s) { w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(3 + newValue.Length + oldValue.Length));
        w.Write(type);
        w.Write((byte)(type == 7 ? newValue.Length : newValue.Length / 2)); w.Write(newValue);
        w.Write((byte)(type == 7 ? oldValue.Length : oldValue.Length / 2)); w.Write(oldValue);
    }

    public void EnvChange(byte type, string newValue, string oldValue) =>
        EnvChange(type, Encoding.Unicode.GetBytes(newValue), Encoding.Unicode.GetBytes(oldValue));

    public void LoginAck(uint tdsVersion)
    {
        const string prog = "Microsoft SQL Server";
        w.Write((byte)0xAD);
        w.Write((ushort)(1 + 4 + 1 + prog.Length * 2 + 4));
        w.Write((byte)1);
        var v = new byte[4];
        BinaryPrimitives.WriteUInt32BigEndian(v, tdsVersion);
        w.Write(v);
        BVarChar(prog);
        // The version is fixed for every login, whereas SQL Server reports the version and build
        // it actually runs.
        w.Write(new byte[] { 16, 0, 0, 0 }); // server version 16.0
    }

    public void Message(bool error, int number, byte severity, string text)
    {
        if (text.Length > 4000) text = text[..4000];
        w.Write(error ? (byte)0xAA : (byte)0xAB);
        // Every message carries state 1, the fixed server name SQLSTANDIN, an empty procedure name
        // and line number 1, whereas SQL Server sends the message's own state, its real server
        // name, the procedure and the line where the message arose.
        const string server = "SQLSTANDIN";
        w.Write((ushort)(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4));
        w.Write(number);
        w.Write((byte)1);
        w.Write(severity);
        UsVarChar(text);
        BVarChar(server);
        BVarChar("");
        w.Write(1);
    }

    public void Done(byte token, ushort status, ushort curCmd, long rows)
    {
        w.Write(token);
        w.Write(status);
        w.Write(curCmd);
        w.Write(rows);
    }

    public void ReturnStatus(int value) { w.Write((byte)0x79); w.Write(value); }

    public void ColMetadata(List<Column> cols)
    {
        w.Write((byte)0x81);
        w.Write((ushort)cols.Count);
        foreach (var c in cols)
        {
            w.Write(0u);            // user type
            // Every column is marked nullable here, whereas SQL Server sets this flag from each
            // column's definition.
            w.Write((ushort)0x0001); // nullable
            w.Write(c.Type);
            switch (c.Type)
            {
                case INTN: case FLTN: w.Write(c.Size); break;
                case BITN: w.Write((byte)1); break;
                case GUIDN: w.Write((byte)16); break;
                case DATETIMN: w.Write((byte)8); break;
                // Precision is always 38 with the 17-byte length, whereas SQL Server sends the
                // column's declared precision and the length that matches it.
                case DECIMALN: w.Write((byte)17); w.Write((byte)38); w.Write(c.Scale); break;
                case NTEXT: case IMAGE:
                    w.Write(0x7FFFFFFF);
                    if (c.Type == NTEXT) w.Write(Collation);
                    // Every text and image column names the same one-part table "t", whereas SQL
                    // Server names the column's base table.
                    w.Write((byte)1); UsVarChar("t"); // table name
                    break;
            }
            BVarChar(c.Name);
        }
    }

    public void Row(List<Column> cols, object[] values)
    {
        w.Write((byte)0xD1);
        for (int i = 0; i < cols.Count; i++)
        {
            var c = cols[i];
            var v = values[i];
            if (v == null || v is DBNull)
            {
                w.Write((byte)0);
                continue;
            }
            switch (c.Type)
            {
                case INTN:
                    w.Write(c.Size);
                    if (c.Size == 8) w.Write(Convert.ToInt64(v)); else if (c.Size == 4) w.Write(Convert.ToInt32(v)); else w.Write(Convert.ToInt16(v));
                    break;
                case BITN: w.Write((byte)1); w.Write((bool)v ? (byte)1 : (byte)0); break;
                case FLTN:
                    w.Write(c.Size);
                    if (c.Size == 8) w.Write(Convert.ToDouble(v)); else w.Write(Convert.ToSingle(v));
                    break;
                case GUIDN: w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); break;
                case DATETIMN:
                {
                    var d = (DateTime)v;
                    int days = (d.Date - new DateTime(1900, 1, 1)).Days;
                    long ticks = (long)Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                    if (ticks >= 300L * 86400) { days++; ticks -= 300L * 86400; }
                    w.Write((byte)8); w.Write(days); w.Write((uint)ticks);
                    break;
                }
                case DECIMALN:
                {
                    var d = (decimal)v;
                    var bits = decimal.GetBits(d);
                    int scale = (bits[3] >> 16) & 0xFF;
                    var mant = new BigInteger((uint)bits[0]) | new BigInteger((uint)bits[1]) << 32 | new BigInteger((uint)bits[2]) << 64;
                    mant *= BigInteger.Pow(10, c.Scale - scale);
                    var bytes = new byte[16];
                    mant.TryWriteBytes(bytes, out _, isUnsigned: true);
                    w.Write((byte)17); w.Write(d < 0 ? (byte)0 : (byte)1); w.Write(bytes);
                    break;
                }
                case NTEXT: case IMAGE:
                {
                    var data = v as byte[] ?? Encoding.Unicode.GetBytes((string)v);
                    w.Write((byte)16); w.Write(new byte[16]); // text pointer
                    w.Write(new byte[8]);                     // timestamp
                    w.Write(data.Length); w.Write(data);
                    break;
                }
            }
        }
    }
}

// Reads the body of a request: ALL_HEADERS, RPC names, parameters with their TYPE_INFO.
class RequestReader(byte[] data)
{
    public int Pos;
    public bool AtEnd => Pos >= data.Length;

    public byte Byte() => data[Pos++];
    public ushort UShort() { var v = BitConverter.ToUInt16(data, Pos); Pos += 2; return v; }
    public int Int() { var v = BitConverter.ToInt32(data, Pos); Pos += 4; return v; }
    public byte[] Bytes(int n) { var v = data[Pos..(Pos + n)]; Pos += n; return v; }
    public string Chars(int n) { var v = Encoding.Unicode.GetString(data, Pos, n * 2); Pos += n * 2; return v; }
    public string Rest() => Encoding.Unicode.GetString(data, Pos, data.Length - Pos);

    public void SkipAllHeaders()
    {
        int total = BitConverter.ToInt32(data, Pos);
        if (total >= 4 && total <= data.Length - Pos) Pos += total;
    }

    // One RPC parameter value as a CLR value (null for NULL).
    public object Value()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x1F: return null;
            case 0x30: return Bytes(1)[0];
            case 0x32: return Bytes(1)[0] != 0;
            case 0x34: return BitConverter.ToInt16(Bytes(2));
            case 0x38: return Int();
            case 0x7F: return BitConverter.ToInt64(Bytes(8));
            case 0x3B: return BitConverter.ToSingle(Bytes(4));
            case 0x3E: return BitConverter.ToDouble(Bytes(8));
            case 0x3D: return DateTimeValue(Bytes(8));
            case 0x3A: return DateTimeValue(Bytes(4));
            case 0x3C: return MoneyValue(Bytes(8));
            case 0x7A: return MoneyValue(Bytes(4));
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
            {
                Byte(); // max length
                int n = Byte();
                if (n == 0) return null;
                var b = Bytes(n);
                return type switch
                {
                    0x26 => n switch { 1 => b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
                    0x68 => b[0] != 0,
                    0x6D => n == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                    0x6E => MoneyValue(b),
                    0x6F => DateTimeValue(b),
                    _ => new Guid(b),
                };
            }
            case 0x6A: case 0x6C: case 0x37: case 0x3F:
            {
                Byte(); Byte(); // max length, precision
                int scale = Byte();
                int n = Byte();
                if (n == 0) return null;
                var b = Bytes(n);
                var mant = new BigInteger(b.AsSpan(1), isUnsigned: true);
                var d = (decimal)mant / (decimal)BigInteger.Pow(10, scale);
                return b[0] == 0 ? -d : d;
            }
            case 0x28: // date
            {
                int n = Byte();
                return n == 0 ? null : DateValue(Bytes(3));
            }
            case 0x29: case 0x2A: case 0x2B: // time, datetime2, datetimeoffset
            {
                int scale = Byte();
                int n = Byte();
                if (n == 0) return null;
                var b = Bytes(n);
                int tlen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                var tb = new byte[8];
                Array.Copy(b, tb, tlen);
                var time = TimeSpan.FromTicks(BitConverter.ToInt64(tb) * (long)Math.Pow(10, 7 - scale));
                if (type == 0x29) return time;
                var dt = DateValue(b[tlen..(tlen + 3)]) + time;
                if (type == 0x2A) return dt;
                var offset = TimeSpan.FromMinutes(BitConverter.ToInt16(b, tlen + 3));
                return new DateTimeOffset(dt + offset, offset);
            }
            case 0xA5: case 0xA7: case 0xAD: case 0xAF: case 0xE7: case 0xEF: // var/fixed char/binary, USHORT max length
            {
                int max = UShort();
                if (type != 0xA5 && type != 0xAD) Bytes(5); // collation
                byte[] b;
                if (max == 0xFFFF) b = Plp();
                else { int n = UShort(); b = n == 0xFFFF ? null : Bytes(n); }
                return Decode(type, b);
            }
            case 0x22: case 0x23: case 0x63: // image, text, ntext
            {
                Int();
                if (type != 0x22) Bytes(5);
                int n = Int();
                return n == -1 ? null : Decode(type, Bytes(n));
            }
            case 0xF1: // xml
            {
                if (Byte() == 1) { Chars(Byte()); Chars(Byte()); Chars(UShort()); }
                return Decode(0xE7, Plp());
            }
            default:
                throw new NotSupportedException($"parameter type 0x{type:X2} is not supported");
        }
    }

    byte[] Plp()
    {
        ulong total = BitConverter.ToUInt64(Bytes(8));
        if (total == ulong.MaxValue) return null;
        var m = new MemoryStream();
        for (int n; (n = Int()) != 0;) m.Write(Bytes(n));
        return m.ToArray();
    }

    static object Decode(byte type, byte[] b) => b == null ? null
        : type is 0xA5 or 0xAD or 0x22 ? b
        : type is 0xE7 or 0xEF or 0x63 ? Encoding.Unicode.GetString(b)
        : Encoding.Latin1.GetString(b);

    static DateTime DateValue(byte[] b) => new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16);

    static DateTime DateTimeValue(byte[] b) => b.Length == 4
        ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
        : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddTicks((long)Math.Round(BitConverter.ToUInt32(b, 4) * (TimeSpan.TicksPerSecond / 300.0)));

    static decimal MoneyValue(byte[] b) => (b.Length == 4 ? BitConverter.ToInt32(b) : (long)BitConverter.ToInt32(b) << 32 | BitConverter.ToUInt32(b, 4)) / 10000m;
}
