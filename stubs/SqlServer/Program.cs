// Stand-in for Microsoft SQL Server: a TDS 7.4 endpoint (pre-login without encryption, LOGIN7 with SQL
// user and password, SQL batches, sp_executesql RPC, transaction manager requests, attention) whose
// databases are SQLite files (see Engine.cs, TSql.cs, Catalog.cs).
//
// Settings: command-line "--name value" (or --name=value), else the environment variable, else the default.
//   --port      SQLSTANDIN_PORT      1433
//   --bind      SQLSTANDIN_BIND      127.0.0.1
//   --data      SQLSTANDIN_DATA      <temp>/sqlserver-standin   (catalog.db, master.mdf, new databases' files)
//   --user      SQLSTANDIN_USER      sa                 (the one SQL login accepted)
//   --password  SQLSTANDIN_PASSWORD  StandIn.1
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

sealed record Settings(int Port, string Bind, string Data, string User, string Password)
{
    public static Settings Load(string[] args)
    {
        string Get(string name, string env, string dflt)
        {
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i].Equals("--" + name, StringComparison.OrdinalIgnoreCase) && i + 1 < args.Length) return args[i + 1];
                if (args[i].StartsWith("--" + name + "=", StringComparison.OrdinalIgnoreCase)) return args[i][(name.Length + 3)..];
            }
            return Environment.GetEnvironmentVariable(env) is { Length: > 0 } v ? v : dflt;
        }
        return new Settings(int.Parse(Get("port", "SQLSTANDIN_PORT", "1433")), Get("bind", "SQLSTANDIN_BIND", "127.0.0.1"),
            Get("data", "SQLSTANDIN_DATA", Path.Combine(Path.GetTempPath(), "sqlserver-standin")), Get("user", "SQLSTANDIN_USER", "sa"), Get("password", "SQLSTANDIN_PASSWORD", "StandIn.1"));
    }
}

static class Program
{
    static int Main(string[] args)
    {
        var settings = Settings.Load(args);
        var catalog = new Catalog(settings.Data);
        var listener = new TcpListener(IPAddress.Parse(settings.Bind), settings.Port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on {settings.Bind}:{settings.Port}, data in {catalog.Folder}, login '{settings.User}'");
        int spid = 50;
        while (true)
        {
            var client = listener.AcceptTcpClient();
            int id = Interlocked.Increment(ref spid);
            new Thread(() => new Tds(client, settings, catalog, id).Run()) { IsBackground = true }.Start();
        }
    }
}

/// <summary>Response buffer: little-endian values, TDS strings and tokens.</summary>
sealed class TdsWriter
{
    public readonly MemoryStream M = new();
    public void B(int b) => M.WriteByte((byte)b);
    public void U16(int v) { B(v); B(v >> 8); }
    public void I32(int v) => M.Write(BitConverter.GetBytes(v));
    public void I64(long v) => M.Write(BitConverter.GetBytes(v));
    public void Bytes(byte[] b) => M.Write(b);
    public void Str(string s) => Bytes(Encoding.Unicode.GetBytes(s));
    public void BVar(string s) { s ??= ""; B(s.Length); Str(s); }
    public void USVar(string s) { s ??= ""; U16(s.Length); Str(s); }
    public void Token(int token, Action<TdsWriter> body) { var t = new TdsWriter(); body(t); B(token); U16((int)t.M.Length); t.M.WriteTo(M); }
    public void Done(int token, int status, int cmd, long count) { B(token); U16(status); U16(cmd); I64(count); }
    public void Message(int token, int number, byte cls, string text, string server) =>
        Token(token, t => { t.I32(number); t.B(1); t.B(cls); t.USVar(text); t.BVar(server); t.BVar(""); t.I32(1); });
    public void Env(int type, object newValue, object oldValue) => Token(0xE3, t =>
    {
        t.B(type);
        foreach (var v in new[] { newValue, oldValue })
            if (v is byte[] b) { t.B(b.Length); t.Bytes(b); } else if (v is string s) t.BVar(s); else t.B(0);
    });
}

sealed class Tds
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };   // SQL_Latin1_General_CP1_CI_AS
    const string ServerName = "SQLSTANDIN";
    readonly TcpClient client; readonly NetworkStream net; readonly Settings settings; readonly Catalog catalog; readonly int spid;
    Session session; int packetSize = 4096; byte packetId; string loginDatabase;

    public Tds(TcpClient client, Settings settings, Catalog catalog, int spid)
    { this.client = client; net = client.GetStream(); this.settings = settings; this.catalog = catalog; this.spid = spid; }

    public void Run()
    {
        try
        {
            while (Receive() is (byte type, byte status, byte[] data))
            {
                if ((status & 0x18) != 0 && session != null) { session.Reset(loginDatabase); session.Changes.Clear(); }
                switch (type)
                {
                    case 0x12: PreLogin(data); break;
                    case 0x10: if (!Login(data)) return; break;
                    case 0x01: Respond(Encoding.Unicode.GetString(data, Headers(data), data.Length - Headers(data)), null, false, (status & 0x18) != 0); break;
                    case 0x03: Rpc(data, (status & 0x18) != 0); break;
                    case 0x0E: Transaction(data); break;
                    case 0x06: { var w = new TdsWriter(); w.Done(0xFD, 0x20, 0, 0); Send(w); break; }
                    default: return;
                }
            }
        }
        catch (Exception e) when (e is IOException or EndOfStreamException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine($"spid {spid}: {e}"); }
        finally { session?.Dispose(); client.Close(); }
    }

    (byte, byte, byte[])? Receive()
    {
        var payload = new MemoryStream(); byte type = 0, status = 0, first = 0; bool any = false;
        do
        {
            var head = new byte[8];
            if (!Fill(head)) return null;
            type = head[0]; status = head[1];
            if (!any) { first = status; any = true; }
            var body = new byte[(head[2] << 8 | head[3]) - 8];
            if (!Fill(body)) return null;
            payload.Write(body);
        } while ((status & 0x01) == 0);
        return (type, first, payload.ToArray());
    }

    bool Fill(byte[] buffer)
    {
        for (int n = 0; n < buffer.Length;)
        {
            int r = net.Read(buffer, n, buffer.Length - n);
            if (r <= 0) return false;
            n += r;
        }
        return true;
    }

    void Send(TdsWriter w, byte type = 0x04)
    {
        var data = w.M.ToArray(); int max = packetSize - 8, pos = 0;
        do
        {
            int n = Math.Min(max, data.Length - pos);
            bool last = pos + n >= data.Length;
            var head = new byte[] { type, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), (byte)(spid >> 8), (byte)spid, ++packetId, 0 };
            net.Write(head); net.Write(data, pos, n);
            pos += n;
        } while (pos < data.Length);
        net.Flush();
    }

    static int Headers(byte[] d) => d.Length >= 4 ? BitConverter.ToInt32(d, 0) : 0;

    void PreLogin(byte[] data)
    {
        // VERSION 16.0.2000, ENCRYPTION not supported (the client asks for none), INSTOPT matched, THREADID, MARS off.
        var options = new (byte token, byte[] value)[] { (0, new byte[] { 16, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, Array.Empty<byte>()), (4, new byte[] { 0 }) };
        var w = new TdsWriter(); int offset = options.Length * 5 + 1;
        foreach (var (token, value) in options) { w.B(token); w.B(offset >> 8); w.B(offset); w.B(value.Length >> 8); w.B(value.Length); offset += value.Length; }
        w.B(0xFF);
        foreach (var (_, value) in options) w.Bytes(value);
        Send(w);
    }

    bool Login(byte[] d)
    {
        string S(int at) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2);
        bool integrated = (d[25] & 0x80) != 0;
        string user = S(40), database = S(68);
        int off = BitConverter.ToUInt16(d, 44), len = BitConverter.ToUInt16(d, 46);
        var pw = new byte[len * 2];
        for (int i = 0; i < pw.Length; i++) { byte b = (byte)(d[off + i] ^ 0xA5); pw[i] = (byte)((b << 4) | (b >> 4)); }
        string password = Encoding.Unicode.GetString(pw);
        int size = BitConverter.ToInt32(d, 8);
        var w = new TdsWriter();
        // Integrated authentication is always refused, and only the one configured login and
        // password are accepted. SQL Server also takes Windows logins and any number of SQL
        // logins.
        if (integrated || user != settings.User || password != settings.Password)
        {
            w.Message(0xAA, 18456, 14, $"Login failed for user '{(integrated ? "" : user)}'.", ServerName);
            w.Done(0xFD, 0x02, 0, 0); Send(w);
            return false;
        }
        try { session = new Session(catalog, spid, database); }
        catch (SqlError e)
        {
            w.Message(0xAA, e.Number, e.Class, e.Message, ServerName);
            w.Message(0xAA, 18456, 14, $"Login failed for user '{user}'.", ServerName);
            w.Done(0xFD, 0x02, 0, 0); Send(w);
            return false;
        }
        loginDatabase = session.Database;
        packetSize = size is >= 512 and <= 32767 ? size : 4096;
        w.Env(1, session.Database, "master");
        w.Message(0xAB, 5701, 0, $"Changed database context to '{session.Database}'.", ServerName);
        w.Env(7, Collation, null);
        w.Env(2, "us_english", "");
        w.Message(0xAB, 5703, 0, "Changed language setting to us_english.", ServerName);
        w.Token(0xAD, t => { t.B(1); t.Bytes(new byte[] { 0x74, 0, 0, 4 }); t.BVar("Microsoft SQL Server"); t.Bytes(new byte[] { 16, 0, 0x07, 0xD0 }); });
        w.Env(4, packetSize.ToString(), size.ToString());
        w.Done(0xFD, 0, 0, 0);
        Send(w);
        return true;
    }

    void Changes(TdsWriter w)
    {
        foreach (var (type, n, o) in session.Changes) w.Env(type, n, o);
        session.Changes.Clear();
    }

    void Respond(string sql, Dictionary<string, object> parameters, bool rpc, bool reset)
    {
        var w = new TdsWriter();
        if (reset) w.Env(18, null, null);
        int done = rpc ? 0xFF : 0xFD;
        try
        {
            foreach (var r in session.Execute(sql, parameters))
            {
                Changes(w);
                if (r == null) { w.Done(done, 0x01, 0, 0); continue; }
                if (r.Columns != null) Rows(w, r);
                w.Done(done, 0x01 | (r.Count >= 0 ? 0x10 : 0), r.Command, Math.Max(r.Count, 0));
            }
            Changes(w);
            End(w, rpc, 0);
        }
        catch (Exception e)
        {
            var error = e as SqlError ?? new SqlError(50000, e.Message);
            if (e is not SqlError) Console.Error.WriteLine($"spid {spid}: {e}");
            Changes(w);
            w.Message(0xAA, error.Number, error.Class, error.Message, ServerName);
            End(w, rpc, 0x02);
        }
        Send(w);
    }

    static void End(TdsWriter w, bool rpc, int status)
    {
        if (rpc) { w.B(0x79); w.I32(status == 0 ? 0 : -6); w.Done(0xFE, status, 0, 0); }
        else w.Done(0xFD, status, 0, 0);
    }

    void Rows(TdsWriter w, Result r)
    {
        w.B(0x81); w.U16(r.Columns.Count);
        foreach (var c in r.Columns)
        {
            w.I32(0);
            w.U16((c.Nullable ? 0x01 : 0) | (c.ReadOnly ? 0 : 0x08) | (c.Identity ? 0x10 : 0));
            if (Fixed(c)) w.B(c.Type.Kind switch { TdsKind.Bit => 0x32, TdsKind.Float => 0x3E, TdsKind.DateTime => 0x3D, _ => c.Type.Size switch { 1 => 0x30, 2 => 0x34, 4 => 0x38, _ => 0x7F } });
            else TypeInfo(w, c.Type);
            w.BVar(c.Name);
        }
        if (session.BrowseMode)
        {
            var tables = r.Columns.Where(c => c.BaseTable != null).Select(c => c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
            w.Token(0xA4, t => { foreach (var name in tables) { t.B(1); t.USVar(name); } });
            w.Token(0xA5, t =>
            {
                for (int i = 0; i < r.Columns.Count; i++)
                {
                    var c = r.Columns[i];
                    bool different = c.BaseColumn != null && c.BaseColumn != c.Name;
                    t.B(i + 1); t.B(c.BaseTable == null ? 0 : tables.FindIndex(x => x.Equals(c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1);
                    t.B((c.BaseTable == null ? 0x04 : 0) | (c.Key ? 0x08 : 0) | (different ? 0x20 : 0));
                    if (different) t.BVar(c.BaseColumn);
                }
            });
        }
        foreach (var row in r.Rows)
        {
            w.B(0xD1);
            for (int i = 0; i < row.Length; i++)
            {
                var start = w.M.Length;
                Value(w, r.Columns[i].Type, row[i]);
                if (Fixed(r.Columns[i]) && row[i] is not DBNull) { var b = w.M.ToArray()[(int)(start + 1)..]; w.M.SetLength(start); w.Bytes(b); }
            }
        }
    }

    /// <summary>NOT NULL int, bit, float and datetime columns go as SQL Server sends them: fixed-length types, values without a length byte.</summary>
    static bool Fixed(Column c) => !c.Nullable && c.Type.Kind is TdsKind.Int or TdsKind.Bit or TdsKind.Float or TdsKind.DateTime;

    static void TypeInfo(TdsWriter w, SqlType t)
    {
        switch (t.Kind)
        {
            case TdsKind.Int: w.B(0x26); w.B(t.Size); break;
            case TdsKind.Bit: w.B(0x68); w.B(1); break;
            case TdsKind.Decimal: w.B(0x6A); w.B(17); w.B(t.Precision); w.B(t.Scale); break;
            case TdsKind.Float: w.B(0x6D); w.B(8); break;
            case TdsKind.NVarChar: w.B(0xE7); w.U16(t.Size < 0 ? 0xFFFF : t.Size * 2); w.Bytes(Collation); break;
            case TdsKind.VarBinary: w.B(0xA5); w.U16(t.Size < 0 ? 0xFFFF : t.Size); break;
            case TdsKind.DateTime: w.B(0x6F); w.B(8); break;
            // datetime2, time and datetimeoffset columns are always described with scale 7,
            // whatever scale the column was declared with. SQL Server sends the declared scale,
            // and Value writes these types at full 7-digit precision to match.
            case TdsKind.DateTime2: w.B(0x2A); w.B(7); break;
            case TdsKind.Date: w.B(0x28); break;
            case TdsKind.Time: w.B(0x29); w.B(7); break;
            case TdsKind.DateTimeOffset: w.B(0x2B); w.B(7); break;
            case TdsKind.Guid: w.B(0x24); w.B(16); break;
        }
    }

    static void Ticks(TdsWriter w, long ticks, int bytes) { for (int i = 0; i < bytes; i++) w.B((int)(ticks >> (8 * i))); }

    static void Value(TdsWriter w, SqlType t, object v)
    {
        bool isNull = v is DBNull || v == null;
        if (t.Kind is TdsKind.NVarChar or TdsKind.VarBinary)
        {
            byte[] b = isNull ? null : v as byte[] ?? Encoding.Unicode.GetBytes((string)v);
            if (t.Size >= 0) { if (b == null) w.U16(0xFFFF); else { w.U16(b.Length); w.Bytes(b); } return; }
            if (b == null) { w.I64(-1); return; }
            w.I64(b.Length);
            if (b.Length > 0) { w.I32(b.Length); w.Bytes(b); }
            w.I32(0);
            return;
        }
        if (isNull) { w.B(0); return; }
        switch (t.Kind)
        {
            case TdsKind.Int:
                w.B(t.Size);
                if (t.Size == 1) w.B((byte)v); else if (t.Size == 2) w.U16((short)v); else if (t.Size == 4) w.I32((int)v); else w.I64((long)v);
                break;
            case TdsKind.Bit: w.B(1); w.B((bool)v ? 1 : 0); break;
            case TdsKind.Decimal:
                {
                    decimal m = (decimal)v;
                    for (int i = 0; i < t.Scale; i++) m *= 10;
                    var bits = decimal.GetBits(decimal.Truncate(Math.Abs(m)));
                    w.B(17); w.B(m >= 0 ? 1 : 0); w.I32(bits[0]); w.I32(bits[1]); w.I32(bits[2]); w.I32(0);
                    break;
                }
            case TdsKind.Float: w.B(8); w.Bytes(BitConverter.GetBytes((double)v)); break;
            case TdsKind.DateTime:
                {
                    var d = (DateTime)v;
                    int days = (d.Date - new DateTime(1900, 1, 1)).Days, ticks = (int)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3);
                    if (ticks >= 25920000) { days++; ticks = 0; }
                    w.B(8); w.I32(days); w.I32(ticks);
                    break;
                }
            case TdsKind.DateTime2: { var d = (DateTime)v; w.B(8); Ticks(w, d.TimeOfDay.Ticks, 5); Ticks(w, d.Date.Ticks / TimeSpan.TicksPerDay, 3); break; }
            case TdsKind.Date: { var d = (DateTime)v; w.B(3); Ticks(w, d.Date.Ticks / TimeSpan.TicksPerDay, 3); break; }
            case TdsKind.Time: w.B(5); Ticks(w, ((TimeSpan)v).Ticks, 5); break;
            case TdsKind.DateTimeOffset:
                {
                    var o = (DateTimeOffset)v; var u = o.UtcDateTime;
                    w.B(10); Ticks(w, u.TimeOfDay.Ticks, 5); Ticks(w, u.Date.Ticks / TimeSpan.TicksPerDay, 3); w.U16((short)o.Offset.TotalMinutes);
                    break;
                }
            case TdsKind.Guid: w.B(16); w.Bytes(((Guid)v).ToByteArray()); break;
        }
    }

    // ---------- RPC (sp_executesql) ----------

    void Rpc(byte[] d, bool reset)
    {
        int pos = Headers(d);
        int nameLen = BitConverter.ToUInt16(d, pos); pos += 2;
        string proc;
        if (nameLen == 0xFFFF) { int id = BitConverter.ToUInt16(d, pos); pos += 2; proc = id == 10 ? "sp_executesql" : "#" + id; }
        else { proc = Encoding.Unicode.GetString(d, pos, nameLen * 2); pos += nameLen * 2; }
        pos += 2;
        var values = new List<(string name, object value)>();
        try
        {
            while (pos < d.Length && d[pos] != 0xFF && d[pos] != 0x80)
            {
                int n = d[pos++]; string name = Encoding.Unicode.GetString(d, pos, n * 2); pos += n * 2;
                pos++;   // status flags
                values.Add((name, Param(d, ref pos)));
            }
        }
        catch (NotSupportedException e)
        {
            // A parameter type that Param cannot decode fails the whole call with error 8016
            // before anything runs. SQL Server accepts these types.
            var w = new TdsWriter(); w.Message(0xAA, 8016, 16, e.Message, ServerName); End(w, true, 0x02); Send(w); return;
        }
        // Only sp_executesql runs here. Any other procedure, including the other special procedure
        // ids, gets error 2812, whereas SQL Server executes them.
        if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var w = new TdsWriter(); w.Message(0xAA, 2812, 16, $"Could not find stored procedure '{proc}'.", ServerName); End(w, true, 0x02); Send(w); return;
        }
        var parameters = values.Skip(2).ToDictionary(p => p.name.StartsWith('@') ? p.name : "@" + p.name, p => p.value, StringComparer.OrdinalIgnoreCase);
        Respond(values[0].value as string ?? "", parameters, true, reset);
    }

    static object Param(byte[] d, ref int pos)
    {
        byte type = d[pos++];
        int U16(ref int p) { int v = BitConverter.ToUInt16(d, p); p += 2; return v; }
        long Le(int at, int bytes) { long v = 0; for (int i = bytes - 1; i >= 0; i--) v = (v << 8) | d[at + i]; return v; }
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    pos++; int len = d[pos++]; int at = pos; pos += len;
                    if (len == 0) return DBNull.Value;
                    return type switch
                    {
                        0x26 => len switch { 1 => (object)d[at], 2 => (short)Le(at, 2), 4 => (int)Le(at, 4), _ => Le(at, 8) },
                        0x68 => d[at] != 0,
                        0x6D => len == 4 ? (double)BitConverter.ToSingle(d, at) : BitConverter.ToDouble(d, at),
                        0x6E => len == 4 ? (int)Le(at, 4) / 10000m : ((Le(at, 4) << 32) | (uint)Le(at + 4, 4)) / 10000m,
                        0x6F => len == 4 ? new DateTime(1900, 1, 1).AddDays(Le(at, 2)).AddMinutes(Le(at + 2, 2))
                                         : new DateTime(1900, 1, 1).AddDays((int)Le(at, 4)).AddMilliseconds(Math.Round((uint)Le(at + 4, 4) / 0.3)),
                        _ => new Guid(d.AsSpan(at, 16))
                    };
                }
            case 0x6A: case 0x6C:
                {
                    pos++; pos++; byte scale = d[pos++]; int len = d[pos++]; int at = pos; pos += len;
                    if (len == 0) return DBNull.Value;
                    var b = new byte[16]; Array.Copy(d, at + 1, b, 0, len - 1);
                    return new decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), d[at] == 0, scale);
                }
            case 0x28: case 0x29: case 0x2A: case 0x2B:
                {
                    int scale = type == 0x28 ? 0 : d[pos++]; int len = d[pos++]; int at = pos; pos += len;
                    if (len == 0) return DBNull.Value;
                    long factor = (long)Math.Pow(10, 7 - scale);
                    if (type == 0x28) return new DateTime(Le(at, 3) * TimeSpan.TicksPerDay);
                    int tl = type == 0x29 ? len : type == 0x2A ? len - 3 : len - 5;
                    var time = new TimeSpan(Le(at, tl) * factor);
                    if (type == 0x29) return time;
                    var date = new DateTime(Le(at + tl, 3) * TimeSpan.TicksPerDay) + time;
                    if (type == 0x2A) return date;
                    var offset = TimeSpan.FromMinutes((short)Le(at + tl + 3, 2));
                    return new DateTimeOffset(date + offset, offset);
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = U16(ref pos);
                    bool text = type is 0xE7 or 0xEF or 0xA7 or 0xAF;
                    if (text) pos += 5;
                    byte[] b;
                    if (max == 0xFFFF)
                    {
                        long total = BitConverter.ToInt64(d, pos); pos += 8;
                        if (total == -1) return DBNull.Value;
                        var m = new MemoryStream();
                        for (int chunk; (chunk = BitConverter.ToInt32(d, pos)) != 0; pos += chunk) { pos += 4; m.Write(d, pos, chunk); }
                        pos += 4; b = m.ToArray();
                    }
                    else
                    {
                        int len = U16(ref pos);
                        if (len == 0xFFFF) return DBNull.Value;
                        b = d[pos..(pos + len)]; pos += len;
                    }
                    return !text ? b : type is 0xE7 or 0xEF ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
                }
            case 0x63: case 0x23: case 0x22:
                {
                    pos += 4; if (type != 0x22) pos += 5;
                    int len = BitConverter.ToInt32(d, pos); pos += 4;
                    if (len == -1) return DBNull.Value;
                    var b = d[pos..(pos + len)]; pos += len;
                    return type == 0x63 ? Encoding.Unicode.GetString(b) : type == 0x23 ? Encoding.Latin1.GetString(b) : b;
                }
        }
        throw new NotSupportedException($"Parameter type 0x{type:X2} is not supported by this stand-in.");
    }

    // ---------- transaction manager requests ----------

    void Transaction(byte[] d)
    {
        int pos = Headers(d);
        int request = BitConverter.ToUInt16(d, pos);
        var w = new TdsWriter();
        try
        {
            int flagsAt = pos + 2 + 1 + d[pos + 2] * 2;   // after the transaction name (B_VARCHAR)
            switch (request)
            {
                case 5: session.Begin(); break;
                case 7: session.Commit(); if (flagsAt < d.Length && (d[flagsAt] & 1) != 0) session.Begin(); break;
                case 8: session.Rollback(); if (flagsAt < d.Length && (d[flagsAt] & 1) != 0) session.Begin(); break;
                // Only begin, commit and rollback are handled. Other transaction manager requests,
                // such as save points or distributed transaction requests, get error 8523 here,
                // whereas SQL Server carries them out.
                default: throw new SqlError(8523, $"Transaction manager request {request} is not supported by this stand-in.");
            }
            Changes(w); w.Done(0xFD, 0, 0, 0);
        }
        catch (SqlError e) { Changes(w); w.Message(0xAA, e.Number, e.Class, e.Message, ServerName); w.Done(0xFD, 0x02, 0, 0); }
        Send(w);
    }
}
