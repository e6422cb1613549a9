// TDS wire format for the SQL Server stand-in (see Program.cs): packets, the tokens it answers with,
// and the values of the types it sends (result sets) and receives (RPC parameters, bulk load rows).
using System.Buffers.Binary;
using System.Numerics;
using System.Text;

sealed class TdsStream(Stream stream)
{
    public int PacketSize = 4096;

    // Reads one message (packets up to the one marked end-of-message); null when the client has gone.
    public byte[] ReadMessage(out byte type, out bool resetConnection)
    {
        var message = new MemoryStream();
        type = 0; resetConnection = false;
        while (true)
        {
            var header = ReadExact(8);
            if (header == null) return null;
            type = header[0];
            if ((header[1] & 0x08) != 0) resetConnection = true;
            var body = ReadExact(BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8);
            if (body == null) return null;
            message.Write(body);
            if ((header[1] & 0x01) != 0) return message.ToArray();
        }
    }

    byte[] ReadExact(int count)
    {
        var buffer = new byte[count];
        for (int read = 0, n; read < count; read += n)
            if ((n = stream.Read(buffer, read, count - read)) == 0) return null;
        return buffer;
    }

    public void Send(byte type, byte[] payload)
    {
        int chunk = PacketSize - 8, offset = 0;
        byte packetId = 1;
        do
        {
            int length = Math.Min(chunk, payload.Length - offset);
            // Bytes 4-5 (SPID) and 7 (window) stay zero in every packet, while SQL Server fills
            // bytes 4-5 with the session's process id.
            var packet = new byte[length + 8];
            packet[0] = type;
            packet[1] = (byte)(offset + length >= payload.Length ? 1 : 0);
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(2), (ushort)packet.Length);
            packet[6] = packetId++;
            Array.Copy(payload, offset, packet, 8, length);
            stream.Write(packet);
            offset += length;
        } while (offset < payload.Length);
        stream.Flush();
    }
}

// A column of a result set as TDS describes it.
sealed class Column
{
    public string Name;
    public byte Type;            // one of the Tds.* type codes below
    public int Length;           // bytes for fixed/var types; Tds.Max for the (max) forms
    public byte Precision = 38, Scale;
    public bool Identity;
}

static class Tds
{
    public const byte IntN = 0x26, BitN = 0x68, DecimalN = 0x6A, NumericN = 0x6C, FloatN = 0x6D, MoneyN = 0x6E,
        DateTimeN = 0x6F, Date = 0x28, Time = 0x29, DateTime2 = 0x2A, DateTimeOffset = 0x2B, Guid = 0x24,
        NVarChar = 0xE7, NChar = 0xEF, VarChar = 0xA7, Char = 0xAF, VarBinary = 0xA5, Binary = 0xAD,
        Text = 0x23, NText = 0x63, Image = 0x22, Xml = 0xF1;
    public const int Max = 0xFFFF;
    // SQL_Latin1_General_CP1_CI_AS
    public static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34];
    static readonly DateTime SqlEpoch = new(1900, 1, 1);

    public static bool IsChar(byte type) => type is NVarChar or NChar or VarChar or Char or Text or NText;
    public static bool IsUnicode(byte type) => type is NVarChar or NChar or NText or Xml;
    public static bool IsShortLength(byte type) => type is NVarChar or NChar or VarChar or Char or VarBinary or Binary;
    public static bool IsLongLength(byte type) => type is Text or NText or Image;

    static int FixedSize(byte type) => type switch
    {
        0x1F => 0, 0x30 or 0x32 => 1, 0x34 => 2, 0x38 or 0x3A or 0x3B or 0x7A => 4, 0x3C or 0x3D or 0x3E or 0x7F => 8, _ => -1
    };

    // TYPE_INFO as the client sends it (RPC parameters, the bulk load's COLMETADATA).
    public static Column ReadTypeInfo(TdsReader r, bool withTableName)
    {
        var c = new Column { Type = r.U8() };
        int fixedSize = FixedSize(c.Type);
        if (fixedSize >= 0) { c.Length = fixedSize; return c; }
        switch (c.Type)
        {
            case DecimalN or NumericN: c.Length = r.U8(); c.Precision = r.U8(); c.Scale = r.U8(); break;
            case Date: c.Length = 3; break;
            case Time or DateTime2 or DateTimeOffset: c.Scale = r.U8(); break;
            case Xml: if (r.U8() != 0) { r.BVarChar(); r.BVarChar(); r.UsVarChar(); } c.Length = Max; break;
            default:
                if (IsShortLength(c.Type)) c.Length = r.U16();
                else if (IsLongLength(c.Type)) c.Length = r.I32();
                else c.Length = r.U8();
                if (IsChar(c.Type)) r.Bytes(5);
                if (IsLongLength(c.Type) && withTableName)
                    for (int parts = r.U8(); parts > 0; parts--) r.UsVarChar();
                break;
        }
        return c;
    }

    // A value of that type; null for SQL NULL.
    public static object ReadValue(TdsReader r, Column c, bool bulkTextPointer)
    {
        byte[] data;
        int fixedSize = FixedSize(c.Type);
        if (fixedSize >= 0) data = r.Bytes(fixedSize);
        else if (c.Type == Xml || (IsShortLength(c.Type) && c.Length == Max)) data = r.Plp();
        else if (IsShortLength(c.Type)) { int n = r.U16(); data = n == 0xFFFF ? null : r.Bytes(n); }
        else if (IsLongLength(c.Type))
        {
            if (bulkTextPointer) { int pointer = r.U8(); if (pointer == 0) return null; r.Bytes(pointer + 8); }
            int n = r.I32(); data = n == -1 ? null : r.Bytes(n);
        }
        else { int n = r.U8(); data = n == 0 ? null : r.Bytes(n); }
        return data == null || (fixedSize == 0) ? null : Decode(c, data);
    }

    static object Decode(Column c, byte[] d)
    {
        // ReadTypeInfo discards the collation the client sent, so non-Unicode text is always
        // decoded as Latin-1, whereas SQL Server uses the code page of the column's collation.
        if (IsChar(c.Type) || c.Type == Xml) return IsUnicode(c.Type) ? Encoding.Unicode.GetString(d) : Encoding.Latin1.GetString(d);
        switch (c.Type)
        {
            case 0x32 or BitN: return d[0] != 0;
            case 0x3B: return BitConverter.ToSingle(d);
            case 0x3E: return BitConverter.ToDouble(d);
            case FloatN: return d.Length == 4 ? BitConverter.ToSingle(d) : BitConverter.ToDouble(d);
            case 0x3C or 0x7A or MoneyN:
                return d.Length == 4 ? BitConverter.ToInt32(d) / 10000m
                    : (((long)BitConverter.ToInt32(d, 0) << 32) | BitConverter.ToUInt32(d, 4)) / 10000m;
            case 0x3A or 0x3D or DateTimeN:
                return d.Length == 4 ? SqlEpoch.AddDays(BitConverter.ToUInt16(d)).AddMinutes(BitConverter.ToUInt16(d, 2))
                    : SqlEpoch.AddDays(BitConverter.ToInt32(d)).AddTicks((long)Math.Round(BitConverter.ToUInt32(d, 4) * (TimeSpan.TicksPerSecond / 300.0)));
            case DecimalN or NumericN:
                var magnitude = new BigInteger(d.AsSpan(1), isUnsigned: true);
                var value = (decimal)magnitude / (decimal)BigInteger.Pow(10, c.Scale);
                return d[0] == 1 ? value : -value;
            case Date: return DateTime.MinValue.AddDays(Unsigned(d, 0, 3));
            case Time: return new TimeSpan(Unsigned(d, 0, d.Length) * (long)Math.Pow(10, 7 - c.Scale));
            case DateTime2 or DateTimeOffset:
                int timeLength = d.Length - (c.Type == DateTime2 ? 3 : 5);
                var moment = DateTime.MinValue.AddDays(Unsigned(d, timeLength, 3)).AddTicks(Unsigned(d, 0, timeLength) * (long)Math.Pow(10, 7 - c.Scale));
                return c.Type == DateTime2 ? moment : moment.AddMinutes(BitConverter.ToInt16(d, timeLength + 3));
            case Guid: return new Guid(d);
            case VarBinary or Binary or Image: return d;
            default:
                return d.Length switch { 1 => (short)d[0], 2 => BitConverter.ToInt16(d), 4 => BitConverter.ToInt32(d), _ => BitConverter.ToInt64(d) };
        }
    }

    static long Unsigned(byte[] d, int offset, int count)
    {
        long v = 0;
        for (int i = count - 1; i >= 0; i--) v = (v << 8) | d[offset + i];
        return v;
    }

    public static void WriteColumnMetadata(TdsWriter w, IList<Column> columns)
    {
        w.U8(0x81); w.U16(columns.Count);
        foreach (var c in columns)
        {
            // The user type is always 0 and every column is flagged nullable (0x01) whatever its
            // data allows, whereas SQL Server reports each column's actual nullability.
            w.U32(0);
            w.U16(0x01 | 0x08 | (c.Identity ? 0x10 : 0));
            w.U8(c.Type);
            // Decimal columns always get the 17-byte maximum length, and time columns a fixed
            // scale of 7 with Column.Scale ignored, whereas SQL Server sizes both from the
            // column's precision and scale.
            switch (c.Type)
            {
                case DecimalN: w.U8(17); w.U8(c.Precision); w.U8(c.Scale); break;
                case Date: break;
                case Time: w.U8(7); break;
                case NVarChar: w.U16(c.Length); w.Bytes(Collation); break;
                case VarBinary: w.U16(c.Length); break;
                default: w.U8((byte)c.Length); break;
            }
            w.BVarChar(c.Name);
        }
    }

    public static void WriteValue(TdsWriter w, Column c, object v)
    {
        bool max = c.Length == Max && c.Type is NVarChar or VarBinary;
        if (v == null || v is DBNull)
        {
            if (max) w.I64(-1);
            else if (c.Type is NVarChar or VarBinary) w.U16(0xFFFF);
            else w.U8(0);
            return;
        }
        // Only the types in these cases get value bytes, so a non-null value of any other type
        // writes nothing after its column.
        switch (c.Type)
        {
            case NVarChar or VarBinary:
                var bytes = c.Type == NVarChar ? Encoding.Unicode.GetBytes(v as string ?? Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)) : (byte[])v;
                if (!max) { w.U16(bytes.Length); w.Bytes(bytes); break; }
                w.I64(bytes.Length);
                if (bytes.Length > 0) { w.U32((uint)bytes.Length); w.Bytes(bytes); }
                w.U32(0);
                break;
            case IntN:
                w.U8((byte)c.Length);
                long n = Convert.ToInt64(v);
                for (int i = 0; i < c.Length; i++) w.U8((byte)(n >> (8 * i)));
                break;
            case BitN: w.U8(1); w.U8((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
            case FloatN:
                w.U8((byte)c.Length);
                if (c.Length == 4) w.Bytes(BitConverter.GetBytes(Convert.ToSingle(v))); else w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)));
                break;
            case MoneyN:
                long money = (long)decimal.Round(Convert.ToDecimal(v) * 10000m);
                w.U8(8); w.U32((uint)(money >> 32)); w.U32((uint)money);
                break;
            case DecimalN:
                w.U8(17); w.U8((byte)(Convert.ToDecimal(v) < 0 ? 0 : 1));
                var magnitudeBytes = new byte[16];
                Scaled(Math.Abs(Convert.ToDecimal(v)), c.Scale).TryWriteBytes(magnitudeBytes, out _, isUnsigned: true);
                w.Bytes(magnitudeBytes);
                break;
            case DateTimeN:
                var t = (DateTime)v;
                long ticks300 = (long)Math.Round(t.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                w.U8(8); w.I32((int)(t.Date - SqlEpoch).TotalDays); w.U32((uint)ticks300);
                break;
            case Date:
                int days = (int)(((DateTime)v).Date - DateTime.MinValue).TotalDays;
                w.U8(3); w.U8((byte)days); w.U8((byte)(days >> 8)); w.U8((byte)(days >> 16));
                break;
            case Time:
                long units = ((TimeSpan)v).Ticks;
                w.U8(5);
                for (int i = 0; i < 5; i++) w.U8((byte)(units >> (8 * i)));
                break;
            case Guid: w.U8(16); w.Bytes(((Guid)v).ToByteArray()); break;
        }
    }

    // |value| * 10^scale as an integer, rounded.
    static BigInteger Scaled(decimal value, int scale)
    {
        int[] bits = decimal.GetBits(value);
        var mantissa = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
        int valueScale = (bits[3] >> 16) & 0xFF;
        if (scale >= valueScale) return mantissa * BigInteger.Pow(10, scale - valueScale);
        var divisor = BigInteger.Pow(10, valueScale - scale);
        return (mantissa + divisor / 2) / divisor;
    }

    public static void WriteDone(TdsWriter w, byte token, int status, long count)
    {
        // The current-command field is always 0 here, whereas SQL Server puts the command code of
        // the finished statement there.
        w.U8(token); w.U16(status); w.U16(0); w.I64(count);
    }

    public static void WriteError(TdsWriter w, int number, string message)
    {
        var body = new TdsWriter();
        body.I32(number); body.U8(1); body.U8(16); body.UsVarChar(message); body.BVarChar("WELVAVEX-STANDIN"); body.BVarChar(""); body.I32(1);
        w.U8(0xAA); w.U16(body.Length); w.Bytes(body.ToArray());
    }

    public static void WriteEnvChange(TdsWriter w, byte type, byte[] newValue, byte[] oldValue)
    {
        w.U8(0xE3); w.U16(3 + newValue.Length + oldValue.Length); w.U8(type);
        w.U8((byte)(type is 1 or 4 ? newValue.Length / 2 : newValue.Length)); w.Bytes(newValue);
        w.U8((byte)(type is 1 or 4 ? oldValue.Length / 2 : oldValue.Length)); w.Bytes(oldValue);
    }
}

sealed class TdsWriter
{
    readonly MemoryStream buffer = new();
    public int Length => (int)buffer.Length;
    public byte[] ToArray() => buffer.ToArray();
    public void U8(byte v) => buffer.WriteByte(v);
    public void Bytes(byte[] v) => buffer.Write(v);
    public void U16(int v) { Span<byte> s = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(s, (ushort)v); buffer.Write(s); }
    public void U32(uint v) { Span<byte> s = stackalloc byte[4]; BinaryPrimitives.WriteUInt32LittleEndian(s, v); buffer.Write(s); }
    public void I32(int v) => U32((uint)v);
    public void I64(long v) { Span<byte> s = stackalloc byte[8]; BinaryPrimitives.WriteInt64LittleEndian(s, v); buffer.Write(s); }
    public void BVarChar(string v) { U8((byte)v.Length); Bytes(Encoding.Unicode.GetBytes(v)); }
    public void UsVarChar(string v) { U16(v.Length); Bytes(Encoding.Unicode.GetBytes(v)); }
}

sealed class TdsReader(byte[] data, int position = 0)
{
    public int Position = position;
    public bool AtEnd => Position >= data.Length;
    public byte U8() => data[Position++];
    public int U16() { int v = BinaryPrimitives.ReadUInt16LittleEndian(data.AsSpan(Position)); Position += 2; return v; }
    public int I32() { int v = BinaryPrimitives.ReadInt32LittleEndian(data.AsSpan(Position)); Position += 4; return v; }
    public long I64() { long v = BinaryPrimitives.ReadInt64LittleEndian(data.AsSpan(Position)); Position += 8; return v; }
    public byte[] Bytes(int n) { var v = data.AsSpan(Position, n).ToArray(); Position += n; return v; }
    public string BVarChar() => Encoding.Unicode.GetString(Bytes(U8() * 2));
    public string UsVarChar() => Encoding.Unicode.GetString(Bytes(U16() * 2));
    public void SkipAllHeaders() => Position += BinaryPrimitives.ReadInt32LittleEndian(data.AsSpan(Position));
    public string RestAsText() => Encoding.Unicode.GetString(data, Position, data.Length - Position);

    // A partially length-prefixed value: total length, then chunks until a zero-length one.
    public byte[] Plp()
    {
        if (I64() == -1) return null;
        var value = new MemoryStream();
        for (int chunk = I32(); chunk > 0; chunk = I32()) value.Write(Bytes(chunk));
        return value.ToArray();
    }
}
