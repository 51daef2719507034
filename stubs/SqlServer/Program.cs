// STAND-IN for Microsoft SQL Server, which can't be had on these machines.
// A small TDS 7.4 server for the web client's own SqlClient: PRELOGIN (no encryption), LOGIN7,
// SQL batches and RPC calls of sp_executesql. Storage and queries are handed on to SQLite in
// memory (Microsoft.Data.Sqlite), loaded at start from the schema and the sample data; the T-SQL
// that this project's statements use is turned into SQLite by TSql.Translate.
// Usage: SqlServer PORT SCHEMA.sql SAMPLE.sql
using System.Net;
using System.Net.Sockets;
using System.Text;
using Microsoft.Data.Sqlite;

static class Program
{
    static readonly object Gate = new object();
    static SqliteConnection db;

    static void Main(string[] args)
    {
        db = new SqliteConnection("Data Source=:memory:");
        db.Open();
        TSql.Register(db);
        Run(TSql.WithCollation(File.ReadAllText(args[1])));
        Run(TSql.Translate(File.ReadAllText(args[2])));
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + args[0]);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
    }

    static void Run(string sql)
    {
        using var cmd = db.CreateCommand();
        cmd.CommandText = sql;
        cmd.ExecuteNonQuery();
    }

    static void Serve(TcpClient client)
    {
        using (client)
        {
            NetworkStream net = client.GetStream();
            try
            {
                while (true)
                {
                    (byte type, byte[] body) = ReadMessage(net);
                    if (body == null) return;
                    var tokens = new Tokens();
                    switch (type)
                    {
                        case 0x12: Send(net, Tds.PreloginResponse()); continue;
                        // Any login is accepted without reading its user name or password, unlike
                        // SQL Server, which checks credentials and rejects bad ones.
                        case 0x10: tokens.LoginAck(); break;
                        case 0x01: Execute(tokens, Tds.ReadBatch(body), new List<SqliteParameter>(), false); break;
                        case 0x03:
                            (string sql, List<SqliteParameter> ps) = Tds.ReadRpc(body);
                            Execute(tokens, sql, ps, true);
                            break;
                        case 0x06: tokens.Done(0x20, 0, 0); break;
                        // Other message types, such as transaction manager requests, get an empty
                        // DONE and have no effect, whereas SQL Server acts on them.
                        default: tokens.Done(0, 0, 0); break;
                    }
                    Send(net, tokens.ToArray());
                }
            }
            catch (IOException) { }
        }
    }

    static void Execute(Tokens tokens, string sql, List<SqliteParameter> ps, bool rpc)
    {
        // Statements without a result set leave this at 0, so INSERT, UPDATE and DELETE report 0
        // affected rows, unlike SQL Server, which reports the real count.
        long count = 0;
        try
        {
            // All statements from all connections run one at a time under this lock, while SQL
            // Server runs sessions concurrently.
            lock (Gate)
            {
                using var cmd = db.CreateCommand();
                cmd.CommandText = TSql.Translate(sql);
                foreach (SqliteParameter p in ps) cmd.Parameters.Add(p);
                using SqliteDataReader reader = cmd.ExecuteReader();
                do
                {
                    if (reader.FieldCount == 0) continue;
                    var rows = new List<object[]>();
                    while (reader.Read())
                    {
                        var row = new object[reader.FieldCount];
                        reader.GetValues(row);
                        rows.Add(row);
                    }
                    tokens.Result(reader, rows);
                    count = rows.Count;
                } while (reader.NextResult());
            }
            if (rpc) tokens.EndRpc(0x10, count);
            else tokens.Done(0x10, 0xC1, count);
        }
        catch (Exception e)
        {
            tokens.Error(e.Message);
            if (rpc) tokens.EndRpc(0x02, 0);
            else tokens.Done(0x02, 0xC1, 0);
        }
    }

    static (byte, byte[]) ReadMessage(Stream s)
    {
        var body = new MemoryStream();
        var header = new byte[8];
        while (true)
        {
            if (!ReadExactly(s, header, 8)) return (0, null);
            int length = header[2] << 8 | header[3];
            var part = new byte[length - 8];
            if (!ReadExactly(s, part, part.Length)) return (0, null);
            body.Write(part);
            if ((header[1] & 0x01) != 0) return (header[0], body.ToArray());
        }
    }

    static bool ReadExactly(Stream s, byte[] buffer, int count)
    {
        int read = 0;
        while (read < count)
        {
            int n = s.Read(buffer, read, count - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    // Replies are split into packets of the size the login announced.
    static void Send(Stream s, byte[] data)
    {
        // Packets are capped at a fixed 4096 bytes whatever size the login asked for, whereas SQL
        // Server uses the packet size negotiated at login.
        const int size = 4096;
        int offset = 0;
        byte packetId = 1;
        do
        {
            int chunk = Math.Min(size - 8, data.Length - offset);
            bool last = offset + chunk == data.Length;
            int length = chunk + 8;
            var packet = new byte[length];
            packet[0] = 0x04;
            packet[1] = (byte)(last ? 0x01 : 0x00);
            packet[2] = (byte)(length >> 8);
            packet[3] = (byte)length;
            packet[6] = packetId++;
            Array.Copy(data, offset, packet, 8, chunk);
            s.Write(packet, 0, length);
            offset += chunk;
        } while (offset < data.Length);
        s.Flush();
    }
}

// Reading what the client sends.
static class Tds
{
    public static byte[] PreloginResponse()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then the terminator.
        byte[][] values = { new byte[] { 16, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
        var ms = new MemoryStream();
        int offset = values.Length * 5 + 1;
        for (int i = 0; i < values.Length; i++)
        {
            ms.WriteByte((byte)i);
            ms.WriteByte((byte)(offset >> 8)); ms.WriteByte((byte)offset);
            ms.WriteByte((byte)(values[i].Length >> 8)); ms.WriteByte((byte)values[i].Length);
            offset += values[i].Length;
        }
        ms.WriteByte(0xFF);
        foreach (byte[] v in values) ms.Write(v);
        return ms.ToArray();
    }

    public static string ReadBatch(byte[] body)
    {
        int headers = BitConverter.ToInt32(body, 0);
        return Encoding.Unicode.GetString(body, headers, body.Length - headers);
    }

    // An RPC call of sp_executesql: the statement, the declarations, then the named values.
    public static (string, List<SqliteParameter>) ReadRpc(byte[] body)
    {
        var r = new BinaryReader(new MemoryStream(body), Encoding.Unicode);
        // The procedure name or id is skipped, so every RPC is run as if it were sp_executesql.
        r.BaseStream.Position = r.ReadInt32();
        ushort nameLength = r.ReadUInt16();
        if (nameLength == 0xFFFF) r.ReadUInt16();
        else r.ReadBytes(nameLength * 2);
        r.ReadUInt16();
        var values = new List<(string, object)>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            string name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
            r.ReadByte();
            values.Add((name, ReadValue(r)));
        }
        var ps = new List<SqliteParameter>();
        for (int i = 2; i < values.Count; i++)
            ps.Add(new SqliteParameter(values[i].Item1, values[i].Item2 ?? DBNull.Value));
        return ((string)values[0].Item2, ps);
    }

    static object ReadValue(BinaryReader r)
    {
        byte type = r.ReadByte();
        switch (type)
        {
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                {
                    bool unicode = type == 0xE7 || type == 0xEF;
                    ushort max = r.ReadUInt16();
                    r.ReadBytes(5);
                    byte[] data;
                    if (max == 0xFFFF)
                    {
                        if (r.ReadUInt64() == ulong.MaxValue) return null;
                        var ms = new MemoryStream();
                        for (int n = r.ReadInt32(); n != 0; n = r.ReadInt32()) ms.Write(r.ReadBytes(n));
                        data = ms.ToArray();
                    }
                    else
                    {
                        ushort n = r.ReadUInt16();
                        if (n == 0xFFFF) return null;
                        data = r.ReadBytes(n);
                    }
                    return unicode ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                }
            case 0x63: case 0x23:
                {
                    r.ReadInt32();
                    r.ReadBytes(5);
                    int n = r.ReadInt32();
                    if (n == -1) return null;
                    byte[] data = r.ReadBytes(n);
                    return type == 0x63 ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                }
            case 0x6A: case 0x6C:
                {
                    r.ReadByte(); r.ReadByte();
                    byte scale = r.ReadByte();
                    byte n = r.ReadByte();
                    if (n == 0) return null;
                    bool positive = r.ReadByte() == 1;
                    byte[] digits = r.ReadBytes(n - 1);
                    var value = new System.Numerics.BigInteger(digits, isUnsigned: true);
                    decimal d = (decimal)value / (decimal)Math.Pow(10, scale);
                    d = positive ? d : -d;
                    return scale == 0 ? (object)(long)d : (double)d;
                }
            case 0x26: case 0x68:
                {
                    r.ReadByte();
                    byte n = r.ReadByte();
                    if (n == 0) return null;
                    byte[] b = r.ReadBytes(n);
                    return n switch { 1 => (long)b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
                }
            case 0x30: case 0x32: return (long)r.ReadByte();
            case 0x34: return (long)r.ReadInt16();
            case 0x38: return (long)r.ReadInt32();
            case 0x7F: return r.ReadInt64();
            // Parameters of other types, such as dates, floats or binary, are refused, where SQL
            // Server accepts them.
            default: throw new IOException("parameter type 0x" + type.ToString("X2") + " is not served");
        }
    }
}

// Writing the reply's tokens.
class Tokens
{
    readonly MemoryStream ms = new MemoryStream();
    readonly BinaryWriter w;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    public Tokens() { w = new BinaryWriter(ms); }

    public byte[] ToArray() => ms.ToArray();

    void BVarchar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    void UsVarchar(string s) { w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    void EnvChange(byte type, byte[] newValue, byte[] oldValue)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(3 + newValue.Length + oldValue.Length));
        w.Write(type);
        w.Write((byte)newValue.Length); w.Write(newValue);
        w.Write((byte)oldValue.Length); w.Write(oldValue);
    }

    static byte[] Chars(string s) => Encoding.Unicode.GetBytes(s);

    public void LoginAck()
    {
        // B_VARCHAR values: the byte before each holds the length in characters.
        EnvChangeText(1, "register", "master");
        EnvChange(7, Collation, new byte[0]);
        EnvChangeText(4, "4096", "4096");
        byte[] name = Chars("SQL Server stand-in");
        w.Write((byte)0xAD);
        w.Write((ushort)(1 + 4 + 1 + name.Length + 4));
        w.Write((byte)1);
        w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        w.Write((byte)(name.Length / 2)); w.Write(name);
        w.Write(new byte[] { 16, 0, 0, 0 });
        Done(0, 0, 0);
    }

    void EnvChangeText(byte type, string newValue, string oldValue)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(3 + 2 * (newValue.Length + oldValue.Length)));
        w.Write(type);
        BVarchar(newValue);
        BVarchar(oldValue);
    }

    public void Done(ushort status, ushort command, long count, byte token = 0xFD)
    {
        w.Write(token);
        w.Write(status);
        w.Write(command);
        w.Write(count);
    }

    public void EndRpc(ushort status, long count)
    {
        Done((ushort)(status | 0x01), 0xC1, count, 0xFF);
        w.Write((byte)0x79); w.Write(0);
        Done(0, 0xE0, 0, 0xFE);
    }

    public void Error(string message)
    {
        const string server = "stand-in";
        w.Write((byte)0xAA);
        w.Write((ushort)(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4));
        // Every error carries number 50000, state 1 and class 16, unlike SQL Server, which reports
        // each error's own number and severity.
        w.Write(50000); w.Write((byte)1); w.Write((byte)16);
        UsVarchar(message);
        BVarchar(server);
        w.Write((byte)0);
        w.Write(1);
    }

    // The column's type is the declared one for a table column; for an expression it follows
    // its first value that is not NULL: text is nvarchar, an integer is bigint.
    enum Kind { NVarChar, Bit, Decimal, BigInt }

    public void Result(SqliteDataReader reader, List<object[]> rows)
    {
        int n = reader.FieldCount;
        var kinds = new Kind[n];
        w.Write((byte)0x81);
        w.Write((ushort)n);
        for (int i = 0; i < n; i++)
        {
            string decl = (reader.GetDataTypeName(i) ?? "").ToLowerInvariant();
            object sample = rows.Select(row => row[i]).FirstOrDefault(v => v is not DBNull);
            kinds[i] = decl.StartsWith("bit") ? Kind.Bit
                : decl.StartsWith("decimal") || decl.StartsWith("numeric") ? Kind.Decimal
                : decl.Contains("char") || decl.Contains("text") ? Kind.NVarChar
                : sample is long ? Kind.BigInt
                : sample is double ? Kind.Decimal : Kind.NVarChar;
            w.Write(0); w.Write((ushort)0x0001);
            switch (kinds[i])
            {
                case Kind.NVarChar: w.Write((byte)0xE7); w.Write((ushort)8000); w.Write(Collation); break;
                case Kind.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                case Kind.Decimal: w.Write((byte)0x6A); w.Write((byte)9); w.Write((byte)18); w.Write((byte)0); break;
                case Kind.BigInt: w.Write((byte)0x26); w.Write((byte)8); break;
            }
            BVarchar(reader.GetName(i));
        }
        foreach (object[] row in rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < n; i++)
            {
                object v = row[i];
                switch (kinds[i])
                {
                    case Kind.NVarChar:
                        if (v is DBNull) { w.Write((ushort)0xFFFF); break; }
                        byte[] text = Chars(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                        w.Write((ushort)text.Length); w.Write(text);
                        break;
                    case Kind.Bit:
                        if (v is DBNull) { w.Write((byte)0); break; }
                        w.Write((byte)1); w.Write((byte)(Convert.ToInt64(v) != 0 ? 1 : 0));
                        break;
                    case Kind.Decimal:
                        if (v is DBNull) { w.Write((byte)0); break; }
                        // Decimal values are rounded to whole numbers and sent as decimal(18,0),
                        // so fractions are lost, unlike SQL Server, which keeps the column's
                        // declared precision and scale.
                        long d = (long)Math.Round(Convert.ToDecimal(v));
                        w.Write((byte)9); w.Write((byte)(d < 0 ? 0 : 1)); w.Write((ulong)Math.Abs(d));
                        break;
                    case Kind.BigInt:
                        if (v is DBNull) { w.Write((byte)0); break; }
                        w.Write((byte)8); w.Write(Convert.ToInt64(v));
                        break;
                }
            }
        }
    }
}
