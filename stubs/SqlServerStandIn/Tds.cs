// Stand-in for SQL Server: a TDS 7.4 listener on 127.0.0.1 that hands each statement on to
// PostgreSQL (see TSql.cs). It speaks what SqlClient sends: PRELOGIN (no encryption), LOGIN7,
// SQLBatch, RPC and attention; it answers with result sets, row counts, return values and errors.
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;

public class Settings
{
    public int Port { get; set; }
    public Dictionary<string, string> Logins { get; set; }
    public string Postgres { get; set; }
}

public static class Program
{
    public static void Main(string[] args)
    {
        string file = args.Length > 0 ? args[0] : Path.Combine(AppContext.BaseDirectory, "settings.json");
        var settings = JsonSerializer.Deserialize<Settings>(File.ReadAllText(file));
        TSql.Setup(settings.Postgres, "master");
        var listener = new TcpListener(IPAddress.Loopback, settings.Port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{settings.Port}");
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new TdsSession(client, settings).Run()) { IsBackground = true }.Start();
        }
    }
}

/// <summary>One result set of a statement: its columns and rows.</summary>
public class Result
{
    public string[] Names;
    public Type[] Types;
    public List<object[]> Rows;
}

/// <summary>Builds the token stream of one answer and sends it in packets of the agreed size.</summary>
public class TdsWriter
{
    public const byte Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
    private readonly MemoryStream buffer = new();
    private readonly BinaryWriter w;

    public TdsWriter() { w = new BinaryWriter(buffer, Encoding.Unicode); }

    public void Byte(byte b) => w.Write(b);
    public void UShort(int v) => w.Write((ushort)v);
    public void Int(int v) => w.Write(v);
    public void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    public void USVarChar(string s) { w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue)
    {
        Byte(0xE3); UShort(3 + newValue.Length + oldValue.Length); Byte(type);
        Byte((byte)(type == 7 ? newValue.Length : newValue.Length / 2)); w.Write(newValue);
        Byte((byte)(type == 7 ? oldValue.Length : oldValue.Length / 2)); w.Write(oldValue);
    }

    public void Database(string name, string old) =>
        EnvChange(1, Encoding.Unicode.GetBytes(name), Encoding.Unicode.GetBytes(old));

    public void LoginAck()
    {
        EnvChange(7, Collation, Array.Empty<byte>());
        EnvChange(4, Encoding.Unicode.GetBytes("4096"), Encoding.Unicode.GetBytes("4096"));
        string prog = "Microsoft SQL Server";
        Byte(0xAD); UShort(1 + 4 + 1 + prog.Length * 2 + 4); Byte(1);
        w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 }); BVarChar(prog); w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
    }

    public void Error(int number, byte cls, string message)
    {
        message = message.Length > 2000 ? message.Substring(0, 2000) : message;
        Byte(0xAA); UShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + 4);
        Int(number); Byte(1); Byte(cls); USVarChar(message); Byte(0); Byte(0); Int(1);
    }

    public void DoneToken(byte token, int status, long count)
    {
        Byte(token); UShort(status | (count >= 0 ? 0x10 : 0)); UShort(0xC1); w.Write(Math.Max(count, 0));
    }

    public void ReturnStatus(int value) { Byte(0x79); Int(value); }

    public void ReturnValue(int ordinal, string name, object value)
    {
        Byte(0xAC); UShort(ordinal); BVarChar(name); Byte(1); Int(0); UShort(0);
        Type type = value is DBNull || value == null ? typeof(string) : value.GetType();
        TypeInfo(type); Value(type, value);
    }

    public void ResultSet(Result result)
    {
        Byte(0x81); UShort(result.Names.Length);
        for (int i = 0; i < result.Names.Length; i++)
        {
            Int(0); UShort(0x0009); TypeInfo(result.Types[i]); BVarChar(result.Names[i]);
        }
        foreach (object[] row in result.Rows)
        {
            Byte(0xD1);
            for (int i = 0; i < row.Length; i++) Value(result.Types[i], row[i]);
        }
    }

    private static bool IsInt(Type t) => t == typeof(int) || t == typeof(long) || t == typeof(short);
    /// <summary>
    /// A decimal goes out as an 8-byte float, so the client reads a double where SQL Server would
    /// send a decimal column.
    /// </summary>
    private static bool IsFloat(Type t) => t == typeof(double) || t == typeof(float) || t == typeof(decimal);

    private void TypeInfo(Type t)
    {
        if (IsInt(t)) { Byte(0x26); Byte((byte)(t == typeof(int) ? 4 : t == typeof(long) ? 8 : 2)); }
        else if (t == typeof(bool)) { Byte(0x68); Byte(1); }
        else if (IsFloat(t)) { Byte(0x6D); Byte(8); }
        else if (t == typeof(DateTime)) { Byte(0x6F); Byte(8); }
        else { Byte(0xE7); UShort(0xFFFF); w.Write(Collation); }
    }

    private void Value(Type t, object v)
    {
        bool isNull = v == null || v is DBNull;
        if (IsInt(t))
        {
            if (isNull) { Byte(0); return; }
            if (t == typeof(int)) { Byte(4); w.Write(Convert.ToInt32(v)); }
            else if (t == typeof(long)) { Byte(8); w.Write(Convert.ToInt64(v)); }
            else { Byte(2); w.Write(Convert.ToInt16(v)); }
        }
        else if (t == typeof(bool)) { if (isNull) Byte(0); else { Byte(1); Byte((byte)((bool)v ? 1 : 0)); } }
        else if (IsFloat(t)) { if (isNull) Byte(0); else { Byte(8); w.Write(Convert.ToDouble(v)); } }
        else if (t == typeof(DateTime))
        {
            if (isNull) { Byte(0); return; }
            var d = (DateTime)v;
            Byte(8); Int((d.Date - new DateTime(1900, 1, 1)).Days);
            w.Write((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3));
        }
        else
        {
            if (isNull) { w.Write(ulong.MaxValue); return; }
            // Binary values go out as hex text in an nvarchar(max) column, where SQL Server would
            // send varbinary; every type not matched above is likewise sent as nvarchar(max) text.
            byte[] bytes = Encoding.Unicode.GetBytes(v is byte[] b ? Convert.ToHexString(b) : Convert.ToString(v));
            w.Write((ulong)bytes.Length);
            if (bytes.Length > 0) { w.Write(bytes.Length); w.Write(bytes); }
            w.Write(0);
        }
    }

    public void Send(Stream stream)
    {
        byte[] data = buffer.ToArray();
        int offset = 0, id = 1;
        do
        {
            // Each packet carries at most 4096 bytes whatever packet size the client asked for in
            // LOGIN7, and the packet-size change is always reported as 4096; SQL Server honours
            // the size the client requested.
            int len = Math.Min(4096 - 8, data.Length - offset);
            bool last = offset + len >= data.Length;
            stream.Write(new byte[] { 0x04, (byte)(last ? 1 : 0), (byte)((len + 8) >> 8), (byte)(len + 8), 0, 51, (byte)id++, 0 });
            stream.Write(data, offset, len);
            offset += len;
        } while (offset < data.Length);
        buffer.SetLength(0);
    }
}

/// <summary>One client connection: reads its messages and answers each through TSql.</summary>
public class TdsSession
{
    private readonly TcpClient client;
    private readonly Settings settings;
    private readonly NetworkStream stream;
    private TSql sql;
    private string loginDatabase = "master";

    public TdsSession(TcpClient client, Settings settings)
    {
        this.client = client;
        this.settings = settings;
        stream = client.GetStream();
    }

    private (byte type, byte status, byte[] payload) ReadMessage()
    {
        var payload = new MemoryStream();
        byte type, status = 0;
        byte[] header;
        do
        {
            header = ReadExactly(8);
            type = header[0]; status |= header[1];
            payload.Write(ReadExactly(((header[2] << 8) | header[3]) - 8));
        } while ((header[1] & 1) == 0);
        return (type, status, payload.ToArray());
    }

    private byte[] ReadExactly(int count)
    {
        var data = new byte[count];
        stream.ReadExactly(data, 0, count);
        return data;
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, payload) = ReadMessage();
                var w = new TdsWriter();
                // The reset-connection flag only switches back to the login database here; SQL
                // Server's reset also drops temporary tables and restores session settings.
                if ((status & 0x08) != 0 && sql != null && sql.Database != loginDatabase) sql.Use(loginDatabase, w);
                switch (type)
                {
                    case 0x12: PreLogin(); continue;
                    case 0x10: if (!Login(payload, w)) { w.Send(stream); return; } break;
                    case 0x01: Batch(payload, w); break;
                    case 0x03: Rpc(payload, w); break;
                    case 0x06: w.DoneToken(TdsWriter.Done, 0x20, -1); break;
                    default: w.Error(50000, 16, "Request type not supported."); w.DoneToken(TdsWriter.Done, 2, -1); break;
                }
                w.Send(stream);
            }
        }
        catch (Exception e) when (e is IOException || e is EndOfStreamException || e is SocketException) { }
        catch (Exception e)
        {
            // A request the stand-in cannot read ends this connection, not the listener.
            Console.WriteLine(e);
        }
        finally
        {
            sql?.Dispose();
            client.Close();
        }
    }

    private void PreLogin()
    {
        byte[] answer =
        {
            0x00, 0, 16, 0, 6, 0x01, 0, 22, 0, 1, 0x02, 0, 23, 0, 1, 0xFF,
            15, 0, 0x07, 0xD0, 0, 0, 0x02, 0x00, 0
        };
        // MARS is left out of the answer: the client then runs without it.
        stream.Write(new byte[] { 0x04, 0x01, 0, (byte)(answer.Length + 8), 0, 0, 1, 0 });
        stream.Write(answer);
    }

    private static string LoginString(byte[] p, int at, bool password = false)
    {
        int offset = BitConverter.ToUInt16(p, at), length = BitConverter.ToUInt16(p, at + 2) * 2;
        var bytes = new byte[length];
        Array.Copy(p, offset, bytes, 0, length);
        if (password)
            for (int i = 0; i < bytes.Length; i++)
            {
                int b = bytes[i] ^ 0xA5;
                bytes[i] = (byte)(((b & 0x0F) << 4) | (b >> 4));
            }
        return Encoding.Unicode.GetString(bytes);
    }

    private bool Login(byte[] p, TdsWriter w)
    {
        bool integrated = (p[25] & 0x80) != 0;
        string user = LoginString(p, 40), password = LoginString(p, 44, true), database = LoginString(p, 68);
        // An integrated (Kerberos) login stands for the Windows sign-in and is taken as it comes.
        if (!integrated)
        {
            string key = settings.Logins.Keys.FirstOrDefault(k => string.Equals(k, user, StringComparison.OrdinalIgnoreCase));
            if (key == null || settings.Logins[key] != password)
            {
                w.Error(18456, 14, $"Login failed for user '{user}'.");
                w.DoneToken(TdsWriter.Done, 2, -1);
                return false;
            }
        }
        loginDatabase = database.Length > 0 ? database : "master";
        try
        {
            sql = new TSql(settings.Postgres, loginDatabase);
        }
        catch (Exception)
        {
            w.Error(4060, 11, $"Cannot open database \"{loginDatabase}\" requested by the login. The login failed.");
            w.DoneToken(TdsWriter.Done, 2, -1);
            return false;
        }
        w.Database(loginDatabase, "master");
        w.LoginAck();
        w.DoneToken(TdsWriter.Done, 0, -1);
        return true;
    }

    private static int SkipHeaders(byte[] p) => BitConverter.ToInt32(p, 0);

    private void Batch(byte[] p, TdsWriter w)
    {
        int start = SkipHeaders(p);
        string text = Encoding.Unicode.GetString(p, start, p.Length - start);
        sql.RunBatch(text, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), w, TdsWriter.Done);
    }

    private void Rpc(byte[] p, TdsWriter w)
    {
        var r = new BinaryReader(new MemoryStream(p), Encoding.Unicode);
        r.BaseStream.Position = SkipHeaders(p);
        int nameLength = r.ReadUInt16();
        // Only the procedure id of sp_executesql is recognised; any other numbered system
        // procedure reaches TSql as "?", while SQL Server runs each of them.
        string name = nameLength == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2));
        r.ReadUInt16();
        var parameters = new List<(string name, bool output, object value)>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            string pname = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
            bool output = (r.ReadByte() & 1) != 0;
            parameters.Add((pname, output, ReadValue(r)));
        }
        sql.RunRpc(name, parameters, w);
    }

    private static object ReadValue(BinaryReader r)
    {
        byte type = r.ReadByte();
        switch (type)
        {
            case 0x30: return r.ReadByte();
            case 0x34: return r.ReadInt16();
            case 0x38: return r.ReadInt32();
            case 0x7F: return r.ReadInt64();
            case 0x26:
            case 0x68:
            case 0x6D:
            case 0x6F:
            case 0x24:
                {
                    r.ReadByte();
                    int len = r.ReadByte();
                    if (len == 0) return DBNull.Value;
                    byte[] b = r.ReadBytes(len);
                    if (type == 0x68) return b[0] != 0;
                    if (type == 0x24) return new Guid(b).ToString();
                    if (type == 0x6D) return len == 4 ? (double)BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
                    if (type == 0x6F)
                        return len == 4
                            ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                            : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3));
                    return len switch { 1 => (int)b[0], 2 => (int)BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
                }
            case 0x28:
            case 0x2A:
                {
                    int scale = type == 0x2A ? r.ReadByte() : 0;
                    int len = r.ReadByte();
                    if (len == 0) return DBNull.Value;
                    byte[] b = r.ReadBytes(len);
                    long time = 0;
                    for (int i = len - 4; i >= 0 && type == 0x2A; i--) time = time * 256 + b[i];
                    int days = b[len - 3] | (b[len - 2] << 8) | (b[len - 1] << 16);
                    return new DateTime(1, 1, 1).AddDays(days).AddTicks(time * (long)Math.Pow(10, 7 - scale));
                }
            case 0x6A:
            case 0x6C:
                {
                    r.ReadByte(); r.ReadByte();
                    int scale = r.ReadByte(), len = r.ReadByte();
                    if (len == 0) return DBNull.Value;
                    bool positive = r.ReadByte() == 1;
                    byte[] b = r.ReadBytes(len - 1);
                    decimal value = 0;
                    for (int i = b.Length - 1; i >= 0; i--) value = value * 256 + b[i];
                    value /= (decimal)Math.Pow(10, scale);
                    return positive ? value : -value;
                }
            case 0xE7:
            case 0xEF:
            case 0xA7:
            case 0xAF:
            case 0xA5:
            case 0xAD:
                {
                    int max = r.ReadUInt16();
                    if (type != 0xA5 && type != 0xAD) r.ReadBytes(5);
                    byte[] data = max == 0xFFFF ? ReadPlp(r) : ReadShortLength(r);
                    if (data == null) return DBNull.Value;
                    if (type == 0xA5 || type == 0xAD) return data;
                    return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                }
            case 0x63:
            case 0x23:
                {
                    r.ReadInt32(); r.ReadBytes(5);
                    int len = r.ReadInt32();
                    if (len == -1) return DBNull.Value;
                    byte[] data = r.ReadBytes(len);
                    return type == 0x63 ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                }
            default:
                // A parameter type outside this list ends the whole connection, since Run only
                // catches the exception after the loop; SQL Server accepts these types.
                throw new NotSupportedException($"Parameter type 0x{type:X2} is not supported by the stand-in.");
        }
    }

    private static byte[] ReadShortLength(BinaryReader r)
    {
        int len = r.ReadUInt16();
        return len == 0xFFFF ? null : r.ReadBytes(len);
    }

    private static byte[] ReadPlp(BinaryReader r)
    {
        if (r.ReadUInt64() == ulong.MaxValue) return null;
        var data = new MemoryStream();
        for (int chunk = r.ReadInt32(); chunk > 0; chunk = r.ReadInt32()) data.Write(r.ReadBytes(chunk));
        return data.ToArray();
    }
}
