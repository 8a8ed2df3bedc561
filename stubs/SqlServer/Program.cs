// Stand-in for SQL Server (and its Browser service), which cannot be had here: just enough TDS
// for Mono's SqlClient on 127.0.0.1:1433 without TLS, a LOGIN7 password check against the logins
// in the configuration file, the Browser answer on UDP 1434 for the configured named instance,
// and answers to SELECT @@VERSION and SELECT HAS_PERMS_BY_NAME(NULL, NULL, '<permission>') (server
// level; any other securable gives NULL) from that configuration. Any other batch gets an ERROR token.
// Usage: dotnet run --project stubs/SqlServer -- stubs/SqlServer/sqlserver.json
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;

class Login
{
    public string Name { get; set; }
    public string Password { get; set; }
    public string[] Permissions { get; set; } = [];
}

class Config
{
    public string Version { get; set; }
    public string InstanceName { get; set; }
    public Login[] Logins { get; set; } = [];
}

static class Program
{
    const int Port = 1433;
    static Config config;
    static byte[] progVersion;

    static void Main(string[] args)
    {
        config = JsonSerializer.Deserialize<Config>(File.ReadAllText(args[0]),
            new JsonSerializerOptions { ReadCommentHandling = JsonCommentHandling.Skip });
        var v = Regex.Match(config.Version ?? "", @"(\d+)\.(\d+)\.(\d+)");
        progVersion = v.Success
            ? [byte.Parse(v.Groups[1].Value), byte.Parse(v.Groups[2].Value), (byte)(int.Parse(v.Groups[3].Value) >> 8), (byte)int.Parse(v.Groups[3].Value)]
            : new byte[4];

        var listener = new TcpListener(IPAddress.Loopback, Port);
        listener.Start();
        new Thread(Browser) { IsBackground = true }.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{Port}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
    }

    // SQL Server Browser: 0x04 + instance name + 0x00 in, 0x05 + length + instance description out.
    static void Browser()
    {
        // Answers only single-instance requests (0x04) for the configured name and drops every
        // other request type. The real SQL Server Browser also answers requests that list all
        // instances.
        using var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 1434));
        while (true)
        {
            var from = new IPEndPoint(IPAddress.Any, 0);
            var req = udp.Receive(ref from);
            if (req.Length < 2 || req[0] != 0x04) continue;
            var name = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd('\0');
            if (!string.Equals(name, config.InstanceName, StringComparison.OrdinalIgnoreCase)) continue;
            var text = Encoding.ASCII.GetBytes($"ServerName;{Dns.GetHostName()};InstanceName;{config.InstanceName};IsClustered;No;" +
                $"Version;{progVersion[0]}.{progVersion[1]}.{progVersion[2] << 8 | progVersion[3]};tcp;{Port};;");
            var resp = new byte[3 + text.Length];
            resp[0] = 0x05;
            BitConverter.TryWriteBytes(resp.AsSpan(1), (ushort)text.Length);
            text.CopyTo(resp, 3);
            udp.Send(resp, resp.Length, from);
        }
    }

    static void Serve(TcpClient client)
    {
        using var stream = client.GetStream();
        Login login = null;
        try
        {
            while (true)
            {
                var (type, data) = ReadMessage(stream);
                if (type == 0x12) Send(stream, PreloginAnswer());
                else if (type == 0x10)
                {
                    login = CheckLogin(data);
                    if (login == null)
                    {
                        var user = Field(data, 40);
                        var fail = new MemoryStream();
                        Error(fail, 18456, 14, $"Login failed for user '{user}'.");
                        Done(fail, 0x0002, 0, 0);
                        Send(stream, fail.ToArray());
                        return;
                    }
                    var ok = new MemoryStream();
                    var prog = Encoding.Unicode.GetBytes("Microsoft SQL Server");
                    var ack = new MemoryStream();
                    ack.WriteByte(1);
                    ack.Write([0x74, 0x00, 0x00, 0x04]);
                    ack.WriteByte((byte)(prog.Length / 2));
                    ack.Write(prog);
                    ack.Write(progVersion);
                    ok.WriteByte(0xAD);
                    ok.Write(BitConverter.GetBytes((ushort)ack.Length));
                    ok.Write(ack.ToArray());
                    // Only DONE follows LOGINACK here. A real server also sends ENVCHANGE tokens
                    // (database, language, packet size, collation) and INFO messages after a
                    // login.
                    Done(ok, 0, 0, 0);
                    Send(stream, ok.ToArray());
                }
                else if (type == 0x01 && login != null)
                {
                    int headers = BitConverter.ToInt32(data, 0);
                    Send(stream, Batch(login, Encoding.Unicode.GetString(data, headers, data.Length - headers).Trim()));
                }
                else if (type == 0x06)
                {
                    var attn = new MemoryStream();
                    Done(attn, 0x0020, 0, 0);
                    Send(stream, attn.ToArray());
                }
                else return;
            }
        }
        catch (EndOfStreamException) { }
        catch (IOException) { }
    }

    static Login CheckLogin(byte[] data)
    {
        var user = Field(data, 40);
        // LOGIN7 password: each byte XOR 0xA5, then its nibbles swapped; undo both.
        int off = BitConverter.ToUInt16(data, 44), len = BitConverter.ToUInt16(data, 46) * 2;
        var pw = new byte[len];
        for (int i = 0; i < len; i++)
        {
            int b = data[off + i] ^ 0xA5;
            pw[i] = (byte)((b << 4 | b >> 4) & 0xFF);
        }
        var password = Encoding.Unicode.GetString(pw);
        return config.Logins.FirstOrDefault(l => string.Equals(l.Name, user, StringComparison.OrdinalIgnoreCase) && l.Password == password);
    }

    static string Field(byte[] data, int at) =>
        Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, at), BitConverter.ToUInt16(data, at + 2) * 2);

    static byte[] Batch(Login login, string sql)
    {
        var ms = new MemoryStream();
        var perms = Regex.Match(sql, @"^SELECT\s+HAS_PERMS_BY_NAME\s*\((.*),\s*'([^']*)'\s*\)\s*;?$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        if (Regex.IsMatch(sql, @"^SELECT\s+@@VERSION\s*;?$", RegexOptions.IgnoreCase))
        {
            // COLMETADATA: one NVARCHAR(4000) column, no name; then its ROW.
            ms.Write([0x81, 1, 0, 0, 0, 0, 0, 1, 0, 0xE7, 0x40, 0x1F, 0x09, 0x04, 0xD0, 0x00, 0x34, 0]);
            var text = Encoding.Unicode.GetBytes(config.Version ?? "");
            ms.WriteByte(0xD1);
            ms.Write(BitConverter.GetBytes((ushort)text.Length));
            ms.Write(text);
            Done(ms, 0x0010, 0xC1, 1);
        }
        else if (perms.Success)
        {
            // COLMETADATA: one INTN(4) column, no name; then its ROW.
            ms.Write([0x81, 1, 0, 0, 0, 0, 0, 1, 0, 0x26, 4, 0]);
            // Only the server-level form (NULL, NULL, ...) is known here; any other class is NULL (length 0).
            if (!Regex.IsMatch(perms.Groups[1].Value, @"^\s*NULL\s*,\s*NULL\s*$", RegexOptions.IgnoreCase))
                ms.Write([0xD1, 0]);
            else
            {
                // Checks only the permission names listed for the login. A real server also counts
                // permissions that come through roles or are implied by higher permissions such as
                // CONTROL SERVER.
                bool held = login.Permissions.Contains(perms.Groups[2].Value, StringComparer.OrdinalIgnoreCase);
                ms.Write([0xD1, 4, held ? (byte)1 : (byte)0, 0, 0, 0]);
            }
            Done(ms, 0x0010, 0xC1, 1);
        }
        else
        {
            Error(ms, 50000, 16, "The SQL Server stand-in does not answer this statement: " + sql);
            Done(ms, 0x0002, 0xC1, 0);
        }
        return ms.ToArray();
    }

    static byte[] PreloginAnswer()
    {
        // Options VERSION, ENCRYPTION (0x02: not supported), INSTOPT, THREADID (empty), MARS, then 0xFF.
        byte[][] values = [[.. progVersion, 0, 0], [0x02], [0], [], [0]];
        var ms = new MemoryStream();
        int offset = values.Length * 5 + 1;
        for (int i = 0; i < values.Length; i++)
        {
            ms.Write([(byte)i, (byte)(offset >> 8), (byte)offset, 0, (byte)values[i].Length]);
            offset += values[i].Length;
        }
        ms.WriteByte(0xFF);
        foreach (var v in values) ms.Write(v);
        return ms.ToArray();
    }

    static void Error(MemoryStream ms, int number, byte severity, string message)
    {
        var body = new MemoryStream();
        body.Write(BitConverter.GetBytes(number));
        body.WriteByte(1);
        body.WriteByte(severity);
        var msg = Encoding.Unicode.GetBytes(message);
        body.Write(BitConverter.GetBytes((ushort)(msg.Length / 2)));
        body.Write(msg);
        var server = Encoding.Unicode.GetBytes(Dns.GetHostName());
        body.WriteByte((byte)(server.Length / 2));
        body.Write(server);
        body.WriteByte(0);
        body.Write(BitConverter.GetBytes(1));
        ms.WriteByte(0xAA);
        ms.Write(BitConverter.GetBytes((ushort)body.Length));
        ms.Write(body.ToArray());
    }

    static void Done(MemoryStream ms, ushort status, ushort command, long rows)
    {
        ms.WriteByte(0xFD);
        ms.Write(BitConverter.GetBytes(status));
        ms.Write(BitConverter.GetBytes(command));
        ms.Write(BitConverter.GetBytes(rows));
    }

    // A message is one or more packets: 8-byte header (type, status, big-endian length, ...);
    // status bit 0x01 marks the last packet.
    static (byte, byte[]) ReadMessage(NetworkStream stream)
    {
        var data = new MemoryStream();
        var header = new byte[8];
        while (true)
        {
            stream.ReadExactly(header);
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            stream.ReadExactly(body);
            data.Write(body);
            if ((header[1] & 0x01) != 0) return (header[0], data.ToArray());
        }
    }

    static void Send(NetworkStream stream, byte[] body)
    {
        int len = body.Length + 8;
        // Every message goes out as a single packet marked last. A real server splits a message
        // larger than the negotiated packet size over several packets.
        stream.Write([0x04, 0x01, (byte)(len >> 8), (byte)len, 0, 0, 1, 0]);
        stream.Write(body);
    }
}
