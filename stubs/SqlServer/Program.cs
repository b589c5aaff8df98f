// Stands in for Microsoft SQL Server: a TDS server on 127.0.0.1 that runs a T-SQL schema file into
// SQLite (Microsoft.Data.Sqlite) and answers what System.Data.SqlClient sends: prelogin (encryption
// not supported), LOGIN7, SQL batches, RPC for sp_executesql and stored procedures with OUTPUT
// parameters, and failures as ERROR tokens. The T-SQL is turned into SQLite's on the way.
// Usage: SqlServer <port> <schema.sql> <database file>   (the file is made anew from the schema)
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

/// <summary>
/// Builds a SQLite database from a T-SQL schema and serves it over TDS to System.Data.SqlClient.
/// Main splits the schema at GO lines, and Define keeps procedures and parameterless functions and
/// runs everything else. Each connection then gets a background thread, where Serve answers
/// prelogin and LOGIN7 itself. Under a lock on the single shared connection, Serve passes batches
/// and RPC calls through Split, Translate and Run. Any login is accepted, since Login reads neither
/// user nor password, unlike SQL Server.
/// </summary>
class Proc { public List<(string Name, string Type, bool Out)> Params = new(); public List<string> Body; }
class Result { public List<(string Name, char Kind, bool Max)> Cols; public List<object[]> Rows; public long Count; }

static class SqlServer
{
    const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.Singleline;
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly byte[] Collation = { 0x04, 0x08, 0xD0, 0x00, 0x00 }; // Chinese_PRC_CI_AS: LCID 0x0804, code page 936
    static readonly Dictionary<string, Proc> Procs = new(StringComparer.OrdinalIgnoreCase);
    static readonly Dictionary<string, string> Funcs = new(StringComparer.OrdinalIgnoreCase);
    static SqliteConnection Db;
    static Encoding Ansi;

    static int Main(string[] args)
    {
        if (args.Length < 3) { Console.Error.WriteLine("usage: SqlServer <port> <schema.sql> <database file>"); return 2; }
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        Ansi = Encoding.GetEncoding(936);
        File.Delete(args[2]);
        Db = new SqliteConnection("Data Source=" + args[2]);
        Db.Open();
        var text = Regex.Replace(File.ReadAllText(args[1]), @"('(?:[^']|'')*')|--[^\n]*", m => m.Groups[1].Value);
        try
        {
            foreach (var batch in Regex.Split(text, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                Define(batch);
        }
        catch (Exception e) { Console.Error.WriteLine(args[1] + ": " + e.Message); return 1; }
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + args[0]);
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
    }

    // A schema batch: CREATE PROCEDURE and CREATE FUNCTION are kept, anything else runs.
    static void Define(string batch)
    {
        // A procedure body is kept as a flat list of statements run in order: DECLARE, SET, IF and
        // WHILE are not understood as SQL Server understands them, and the one variable assignment
        // handled is SELECT @v = expr in Run.
        var m = Regex.Match(batch, @"^\s*CREATE\s+PROC(?:EDURE)?\s+([\w\[\]\.]+)(.*?)\bAS\b(.*)$", I);
        if (m.Success)
        {
            var p = new Proc();
            foreach (Match d in Regex.Matches(m.Groups[2].Value, @"@(\w+)\s+(\w+(?:\s*\([^)]*\))?)(\s+OUT(?:PUT)?)?", I))
                p.Params.Add((d.Groups[1].Value.ToLowerInvariant(), d.Groups[2].Value, d.Groups[3].Success));
            var body = Regex.Match(m.Groups[3].Value, @"^\s*BEGIN\b(.*)\bEND\s*;?\s*$", I);
            p.Body = Split(body.Success ? body.Groups[1].Value : m.Groups[3].Value);
            Procs[Name(m.Groups[1].Value)] = p;
            return;
        }
        m = Regex.Match(batch, @"^\s*CREATE\s+FUNCTION\s+([\w\[\]\.]+)\s*\(\s*\)\s*RETURNS\s+\w+(?:\s*\([^)]*\))?\s+AS\s+BEGIN\s+RETURN\s+(.*?);?\s*END\s*;?\s*$", I);
        if (m.Success) { Funcs[Name(m.Groups[1].Value)] = "(" + Translate(m.Groups[2].Value) + ")"; return; }
        foreach (var s in Split(batch)) Run(s, new Dictionary<string, object>());
    }

    static string Name(string n) => Regex.Replace(n, @"^(\[?dbo\]?\.)|[\[\]]", "", RegexOptions.IgnoreCase);

    // Statements of a batch, split at semicolons outside string literals.
    static List<string> Split(string sql)
    {
        var list = new List<string>();
        int start = 0; bool quoted = false;
        for (int i = 0; i <= sql.Length; i++)
        {
            if (i < sql.Length && sql[i] == '\'') quoted = !quoted;
            if (i == sql.Length || (sql[i] == ';' && !quoted))
            {
                var s = sql[start..i].Trim();
                if (s != "") list.Add(s);
                start = i + 1;
            }
        }
        return list;
    }

    // T-SQL to SQLite, with string literals set aside while the text is rewritten.
    static string Translate(string sql)
    {
        var lits = new List<string>();
        sql = Regex.Replace(sql, @"(?:(?<![\w@#$])N)?'(?:[^']|'')*'", m => { lits.Add(m.Value.TrimStart('N', 'n')); return "\u0001" + (lits.Count - 1) + "\u0002"; });
        sql = Regex.Replace(sql, @"--[^\n]*", "");
        sql = Regex.Replace(sql, @"(\[dbo\]|\bdbo)\.", "", RegexOptions.IgnoreCase);
        foreach (var f in Funcs) sql = Regex.Replace(sql, @"\[?\b" + f.Key + @"\b\]?\s*\(\s*\)", f.Value.Replace("$", "$$"), RegexOptions.IgnoreCase);
        sql = Regex.Replace(sql, @"\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase);
        // + next to a string literal joins text
        sql = Regex.Replace(sql, @"(\u0001\d+\u0002)\s*\+|\+\s*(?=\u0001)", m => m.Groups[1].Success ? m.Groups[1].Value + " ||" : "|| ");
        sql = Regex.Replace(sql, @"(?<!@)@(\w+)", m => "@" + m.Groups[1].Value.ToLowerInvariant());
        var top = Regex.Match(sql, @"^(\s*SELECT\s+)TOP\s+(\d+)\s*", RegexOptions.IgnoreCase);
        // Only TOP n with a plain number at the very start of the statement becomes LIMIT; TOP
        // (expression) and TOP inside subqueries, which SQL Server accepts, pass through
        // unchanged.
        if (top.Success) sql = top.Groups[1].Value + sql[top.Length..].TrimEnd() + " LIMIT " + top.Groups[2].Value;
        if (Regex.IsMatch(sql, @"^\s*CREATE\s+TABLE", RegexOptions.IgnoreCase))
        {
            sql = Regex.Replace(sql, @"\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY", "integer PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\b(n?varchar|n?char|n?text)\b(\s*\(\s*(\d+|max)\s*\))?", m => m.Groups[1].Value + (m.Groups[3].Value.ToLower() is "" or "max" ? "" : "(" + m.Groups[3].Value + ")") + " COLLATE NOCASE", RegexOptions.IgnoreCase);
        }
        return Regex.Replace(sql, "\u0001(\\d+)\u0002", m => lits[int.Parse(m.Groups[1].Value)]);
    }

    // One statement with the variables bound; null when it returns nothing to the client.
    static Result Run(string stmt, Dictionary<string, object> vars)
    {
        var s = Translate(stmt).Trim();
        if (s == "") return null;
        var m = Regex.Match(s, @"^SELECT\s+@(\w+)\s*=\s*(.*)$", I);
        if (m.Success) { vars[m.Groups[1].Value] = Scalar("SELECT " + m.Groups[2].Value, vars); return null; }
        using var cmd = Command(s, vars);
        using var r = cmd.ExecuteReader();
        if (r.FieldCount == 0) return new Result { Count = Math.Max(r.RecordsAffected, 0) };
        var types = Enumerable.Range(0, r.FieldCount).Select(i => { try { return r.GetDataTypeName(i); } catch { return ""; } }).ToList();
        var res = new Result { Rows = new(), Cols = new() };
        while (r.Read()) { var row = new object[r.FieldCount]; r.GetValues(row); res.Rows.Add(row); }
        for (int i = 0; i < r.FieldCount; i++)
        {
            char k = Kind(types[i], res.Rows.Select(x => x[i]));
            res.Cols.Add((r.GetName(i), k, k == 's' && res.Rows.Any(x => Convert.ToString(x[i], Inv).Length > 4000)));
        }
        res.Count = res.Rows.Count;
        return res;
    }

    static SqliteCommand Command(string sql, Dictionary<string, object> vars)
    {
        var cmd = Db.CreateCommand();
        cmd.CommandText = sql;
        foreach (var v in vars) cmd.Parameters.AddWithValue("@" + v.Key, v.Value ?? DBNull.Value);
        return cmd;
    }

    static object Scalar(string sql, Dictionary<string, object> vars)
    {
        using var cmd = Command(sql, vars);
        var v = cmd.ExecuteScalar();
        return v is DBNull ? null : v;
    }

    // The TDS type of a column: i int, b bit, f float, d datetime, s nvarchar.
    static char Kind(string type, IEnumerable<object> values)
    {
        // Expression columns come here with no declared type, so a date made by GETDATE() arrives
        // as text and goes out as nvarchar, where SQL Server would send datetime.
        if (type is "" or "INTEGER" or "REAL" or "TEXT" or "BLOB") // no declared type: from the values
        {
            var v = values.Where(x => x is not (null or DBNull)).ToList();
            if (v.Count > 0 && v.All(x => x is long)) return 'i';
            return v.Count > 0 && v.All(x => x is long or double) ? 'f' : 's';
        }
        // Declared types other than these, among them bigint, decimal, money, date and
        // smalldatetime, are sent as nvarchar text.
        return Regex.Replace(type.ToLowerInvariant(), @"\s*\(.*", "") switch
        {
            "int" or "integer" => 'i',
            "bit" => 'b',
            "float" => 'f',
            "datetime" => 'd',
            _ => 's'
        };
    }

    static object Conv(char k, object v)
    {
        if (v is null or DBNull) return null;
        try
        {
            return k switch
            {
                'i' => Convert.ToInt64(v, Inv),
                'b' => v is string s ? (bool.TryParse(s, out var b) ? b : Convert.ToDouble(s, Inv) != 0) : Convert.ToDouble(v, Inv) != 0,
                'f' => Convert.ToDouble(v, Inv),
                'd' => v as DateTime? ?? DateTime.Parse(Convert.ToString(v, Inv), Inv),
                _ => v is double d ? d.ToString("R", Inv) : Convert.ToString(v, Inv)
            };
        }
        catch (Exception e) when (e is FormatException or InvalidCastException or OverflowException) { return null; }
    }

    // ---- TDS ----

    static void Serve(TcpClient client)
    {
        int packetSize = 4096;
        try
        {
            using var net = client.GetStream();
            while (true)
            {
                var (type, data) = Receive(net);
                if (data == null) return;
                var w = new BinaryWriter(new MemoryStream());
                if (type == 0x12) // prelogin: version, encryption not supported, no instance, no MARS
                    w.Write(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 15, 0, 7, 0xD0, 0, 0, 2, 0, 0 });
                else if (type == 0x10) packetSize = Login(w, data);
                else if (type == 0x06) Done(w, 0xFD, 0x20, 0, 0);
                else lock (Db)
                    try
                    {
                        if (type == 0x01) Batch(w, Encoding.Unicode.GetString(data, Headers(data), data.Length - Headers(data)));
                        else if (type == 0x03) Rpc(w, data);
                        else throw new NotSupportedException("TDS message type " + type + " is not supported.");
                    }
                    catch (Exception e) when (e is not IOException)
                    {
                        w = new BinaryWriter(new MemoryStream());
                        Error(w, e.Message); Done(w, 0xFD, 2, 0, 0);
                    }
                Send(net, ((MemoryStream)w.BaseStream).ToArray(), packetSize);
            }
        }
        catch (IOException) { }
        finally { client.Close(); }
    }

    static (byte, byte[]) Receive(Stream s)
    {
        var msg = new MemoryStream();
        var h = new byte[8];
        while (true)
        {
            if (!ReadAll(s, h)) return (0, null);
            var body = new byte[(h[2] << 8 | h[3]) - 8];
            if (!ReadAll(s, body)) return (0, null);
            msg.Write(body);
            if ((h[1] & 1) != 0) return (h[0], msg.ToArray());
        }
    }

    static bool ReadAll(Stream s, byte[] b)
    {
        for (int n = 0, r; n < b.Length; n += r)
            if ((r = s.Read(b, n, b.Length - n)) == 0) return false;
        return true;
    }

    static void Send(Stream s, byte[] data, int packetSize)
    {
        byte id = 1;
        for (int pos = 0; pos < data.Length || pos == 0; pos += packetSize - 8)
        {
            int n = Math.Min(packetSize - 8, data.Length - pos);
            bool last = pos + n >= data.Length;
            s.Write(new byte[] { 4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 52, id++, 0 });
            s.Write(data, pos, n);
            if (last) break;
        }
    }

    static int Headers(byte[] d) => d.Length >= 4 && BitConverter.ToInt32(d, 0) is var n && n >= 4 && n <= d.Length ? n : 0;

    static int Login(BinaryWriter w, byte[] d)
    {
        int size = BitConverter.ToInt32(d, 8);
        size = size < 512 || size > 32767 ? 4096 : size;
        var db = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), 2 * BitConverter.ToUInt16(d, 70));
        EnvChange(w, 1, db == "" ? "master" : db, "master");
        w.Write((byte)0xE3); w.Write((ushort)8); w.Write((byte)7); w.Write((byte)5); w.Write(Collation); w.Write((byte)0);
        const string prog = "Microsoft SQL Server";
        w.Write((byte)0xAD); w.Write((ushort)(10 + prog.Length * 2)); w.Write((byte)1);
        w.Write(new[] { d[7], d[6], d[5], d[4] }); // the TDS version the client asked for
        BVarChar(w, prog); w.Write(new byte[] { 15, 0, 7, 0xD0 });
        EnvChange(w, 4, size.ToString(Inv), "4096");
        Done(w, 0xFD, 0, 0, 0);
        return size;
    }

    static void EnvChange(BinaryWriter w, byte type, string now, string old)
    {
        w.Write((byte)0xE3); w.Write((ushort)(3 + 2 * (now.Length + old.Length))); w.Write(type);
        BVarChar(w, now); BVarChar(w, old);
    }

    static void BVarChar(BinaryWriter w, string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    static void Done(BinaryWriter w, byte token, ushort status, ushort cmd, long count)
    {
        w.Write(token); w.Write(status); w.Write(cmd); w.Write(count);
    }

    static void Error(BinaryWriter w, string msg, int number = 50000)
    {
        const string server = "SqlServer";
        w.Write((byte)0xAA); w.Write((ushort)(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + 4));
        w.Write(number); w.Write((byte)1); w.Write((byte)16);
        w.Write((ushort)msg.Length); w.Write(Encoding.Unicode.GetBytes(msg));
        BVarChar(w, server); w.Write((byte)0); w.Write(1);
    }

    // Runs the statements, writing each one's result set and DONE (DONEINPROC inside an RPC).
    static bool Statements(BinaryWriter w, List<string> stmts, Dictionary<string, object> vars, bool rpc)
    {
        var results = new List<Result>();
        try
        {
            foreach (var s in stmts) if (Run(s, vars) is Result r) results.Add(r);
        }
        catch (Exception e)
        {
            Write(w, results, rpc, true);
            Error(w, e.Message);
            return false;
        }
        Write(w, results, rpc, false);
        return true;
    }

    static void Write(BinaryWriter w, List<Result> results, bool rpc, bool more)
    {
        for (int n = 0; n < results.Count; n++)
        {
            var r = results[n];
            if (r.Cols != null)
            {
                w.Write((byte)0x81); w.Write((ushort)r.Cols.Count);
                foreach (var c in r.Cols) { w.Write(0); w.Write((ushort)1); TypeInfo(w, c.Kind, c.Max); BVarChar(w, c.Name); }
                foreach (var row in r.Rows)
                {
                    w.Write((byte)0xD1);
                    for (int i = 0; i < row.Length; i++) Value(w, r.Cols[i].Kind, r.Cols[i].Max, row[i]);
                }
            }
            bool last = !rpc && !more && n == results.Count - 1;
            Done(w, (byte)(rpc ? 0xFF : 0xFD), (ushort)((last ? 0 : 1) | 0x10), (ushort)(r.Cols != null ? 0xC1 : 0xC5), r.Count);
        }
    }

    static void Batch(BinaryWriter w, string sql)
    {
        var ok = Statements(w, Split(sql), new Dictionary<string, object>(), false);
        if (!ok || w.BaseStream.Length == 0) Done(w, 0xFD, (ushort)(ok ? 0 : 2), 0, 0);
    }

    static void TypeInfo(BinaryWriter w, char k, bool max)
    {
        switch (k)
        {
            case 'i': w.Write((byte)0x26); w.Write((byte)4); break;
            case 'b': w.Write((byte)0x68); w.Write((byte)1); break;
            case 'f': w.Write((byte)0x6D); w.Write((byte)8); break;
            case 'd': w.Write((byte)0x6F); w.Write((byte)8); break;
            default: w.Write((byte)0xE7); w.Write((ushort)(max ? 0xFFFF : 8000)); w.Write(Collation); break;
        }
    }

    static void Value(BinaryWriter w, char k, bool max, object value)
    {
        var v = Conv(k, value);
        if (k == 's')
        {
            var b = v == null ? null : Encoding.Unicode.GetBytes((string)v);
            if (!max) { w.Write((ushort)(b?.Length ?? 0xFFFF)); if (b != null) w.Write(b); return; }
            if (b == null) { w.Write(ulong.MaxValue); return; }
            w.Write((ulong)b.Length);
            if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
            w.Write(0);
            return;
        }
        if (v == null) { w.Write((byte)0); return; }
        switch (k)
        {
            case 'i': w.Write((byte)4); w.Write((int)(long)v); break;
            case 'b': w.Write((byte)1); w.Write((bool)v); break;
            case 'f': w.Write((byte)8); w.Write((double)v); break;
            case 'd':
                var t = (DateTime)v;
                w.Write((byte)8); w.Write((t.Date - new DateTime(1900, 1, 1)).Days);
                w.Write((uint)Math.Min(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3), 25919999)); break;
        }
    }

    static void Rpc(BinaryWriter w, byte[] data)
    {
        var r = new BinaryReader(new MemoryStream(data));
        r.BaseStream.Position = Headers(data);
        while (r.BaseStream.Position < data.Length)
        {
            int len = r.ReadUInt16();
            // Of the procedure IDs SQL Server defines for RPC, only 10 (sp_executesql) is
            // recognized; any other becomes "?" and fails in Call as an unknown procedure.
            string name = len == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : Name(Encoding.Unicode.GetString(r.ReadBytes(len * 2)));
            r.ReadUInt16(); // option flags
            var ps = new List<(string Name, byte Status, object Value)>();
            while (r.BaseStream.Position < data.Length && data[r.BaseStream.Position] is not (0x80 or 0xFF))
                ps.Add((Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart('@').ToLowerInvariant(), r.ReadByte(), Param(r)));
            if (r.BaseStream.Position < data.Length) r.ReadByte(); // batch separator
            Call(w, name, ps);
        }
    }

    static void Call(BinaryWriter w, string name, List<(string Name, byte Status, object Value)> ps)
    {
        var vars = new Dictionary<string, object>();
        string fail = null;
        List<string> body;
        Proc proc = null;
        if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            body = Split(ps.Count > 0 ? Convert.ToString(ps[0].Value) : "");
            foreach (var p in ps.Skip(2))
            {
                if ((p.Status & 2) != 0) fail ??= $"The parameterized query expects the parameter '@{p.Name}', which was not supplied.";
                vars[p.Name] = p.Value;
            }
        }
        else if (Procs.TryGetValue(name, out proc))
        {
            body = proc.Body;
            foreach (var p in ps.Where(p => !proc.Params.Any(d => d.Name == p.Name)))
                fail ??= $"@{p.Name} is not a parameter for procedure {name}.";
            foreach (var d in proc.Params)
            {
                var given = ps.FindIndex(p => p.Name == d.Name && (p.Status & 2) == 0);
                if (given < 0 && !d.Out) fail ??= $"Procedure or function '{name}' expects parameter '@{d.Name}', which was not supplied.";
                var v = given >= 0 ? ps[given].Value : null;
                char k = Kind(d.Type, new[] { v });
                vars[d.Name] = v is string s && k is 'i' or 'b' ? (k == 'b' ? Conv(k, s) is true ? 1L : 0L : Conv(k, s)) : v;
            }
        }
        else { fail = $"Could not find stored procedure '{name}'."; body = new(); }
        if (fail != null) { Error(w, fail); Done(w, 0xFE, 2, 0, 0); return; }
        if (!Statements(w, body, vars, true)) { Done(w, 0xFE, 2, 0, 0); return; }
        // The return status sent is always 0, where SQL Server sends the value of the procedure's
        // RETURN.
        w.Write((byte)0x79); w.Write(0);
        for (int i = 0; i < ps.Count; i++)
        {
            // No RETURNVALUE tokens are written for sp_executesql calls, where SQL Server returns
            // their OUTPUT parameters.
            if ((ps[i].Status & 1) == 0 || proc == null) continue;
            char k = Kind(proc.Params.First(d => d.Name == ps[i].Name).Type, new[] { vars[ps[i].Name] });
            w.Write((byte)0xAC); w.Write((ushort)i); BVarChar(w, "@" + ps[i].Name); w.Write((byte)1); w.Write(0); w.Write((ushort)1);
            TypeInfo(w, k, false); Value(w, k, false, vars[ps[i].Name]);
        }
        Done(w, 0xFE, 0, 0, 0);
    }

    // A parameter value (TYPE_INFO and data) as SQLite takes it: int, long or string. The types the pages
    // send: int, bit, smalldatetime, varchar, nvarchar, nchar.
    static object Param(BinaryReader r)
    {
        byte t = r.ReadByte();
        int len;
        switch (t)
        {
            case 0x26: case 0x68: case 0x6F:
                r.ReadByte(); len = r.ReadByte(); return len == 0 ? null : Fixed(t, r.ReadBytes(len));
            case 0xA7: case 0xE7: case 0xEF:
            {
                int max = r.ReadUInt16();
                r.ReadBytes(5);
                byte[] b;
                if (max == 0xFFFF)
                {
                    if (r.ReadUInt64() == ulong.MaxValue) return null;
                    var ms = new MemoryStream();
                    for (int n; (n = r.ReadInt32()) != 0;) ms.Write(r.ReadBytes(n));
                    b = ms.ToArray();
                }
                else { len = r.ReadUInt16(); if (len == 0xFFFF) return null; b = r.ReadBytes(len); }
                return t == 0xA7 ? Ansi.GetString(b) : Encoding.Unicode.GetString(b);
            }
            // Parameter types other than those above, such as float, decimal, datetime2 or binary,
            // are refused, though SQL Server takes all of them.
            default: throw new InvalidOperationException($"Parameter type 0x{t:X2} is not supported.");
        }
    }

    static object Fixed(byte t, byte[] b) => t switch
    {
        0x68 => b[0] != 0 ? 1L : 0L,
        0x6F => new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2)).ToString("yyyy-MM-dd HH:mm:ss", Inv), // smalldatetime
        _ => BitConverter.ToInt32(b)
    };
}
