// Stand-in for Microsoft SQL Server, used for development and tests on Linux: it speaks enough
// TDS for Mono's System.Data.SqlClient and stores the data in SQLite files.
// This file is one client connection: packets, login, SQL batches, RPC (sp_executesql), transactions.
using System.Globalization;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using SQLitePCL;

sealed class Session
{
    readonly TcpClient client;
    readonly NetworkStream net;
    readonly int spid;
    int packetSize = 4096;
    string loginDb, curDb;
    readonly Dictionary<string, sqlite3> handles = new(StringComparer.OrdinalIgnoreCase);
    bool inTran, fmtOnly;
    long tranId;
    const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant;

    public Session(TcpClient c, int id) { client = c; net = c.GetStream(); spid = id; }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, body) = ReadMessage();
                if (body == null) break;
                var o = new Out();
                if ((status & 0x18) != 0 && type != 0x06) Reset(o, (status & 0x08) != 0);
                switch (type)
                {
                    case 0x12: Prelogin(o); break;
                    case 0x10: Login(o, body); break;
                    case 0x01: Batch(o, body); break;
                    case 0x03: Rpc(o, body); break;
                    case 0x0E: Transaction(o, body); break;
                    case 0x06: o.Done(0xFD, Out.Attn, 0, 0); break;
                    default: o.Error(50000, $"Unsupported TDS packet type {type}."); o.Done(0xFD, Out.Err, 0, 0); break;
                }
                Send(o);
            }
        }
        catch (Exception e) when (e is IOException || e is SocketException || e is ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine($"session {spid}: {e}"); }
        finally
        {
            foreach (var h in handles.Values)
            {
                if (inTran) raw.sqlite3_exec(h, "ROLLBACK");
                raw.sqlite3_close_v2(h);
            }
            client.Close();
        }
    }

    void ReadFull(byte[] buf, int n)
    {
        for (int got = 0; got < n;)
        {
            int k = net.Read(buf, got, n - got);
            if (k <= 0) throw new IOException("closed");
            got += k;
        }
    }

    (int type, int status, byte[] body) ReadMessage()
    {
        var hdr = new byte[8];
        var body = new MemoryStream();
        int type = -1, status0 = 0;
        while (true)
        {
            try { ReadFull(hdr, 8); } catch (IOException) { return (0, 0, null); }
            if (type < 0) { type = hdr[0]; status0 = hdr[1]; }
            int len = hdr[2] << 8 | hdr[3];
            var data = new byte[Math.Max(0, len - 8)];
            ReadFull(data, data.Length);
            body.Write(data);
            if ((hdr[1] & 0x01) != 0) return (type, status0, body.ToArray());
        }
    }

    void Send(Out o)
    {
        var data = o.M.ToArray();
        int max = packetSize - 8, id = 1, pos = 0;
        do
        {
            int n = Math.Min(max, data.Length - pos);
            var pkt = new byte[n + 8];
            pkt[0] = 0x04;
            pkt[1] = (byte)(pos + n >= data.Length ? 0x01 : 0x00);
            pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)(n + 8);
            pkt[4] = (byte)(spid >> 8); pkt[5] = (byte)spid;
            pkt[6] = (byte)id++;
            Array.Copy(data, pos, pkt, 8, n);
            net.Write(pkt, 0, pkt.Length);
            pos += n;
        } while (pos < data.Length);
    }

    void Prelogin(Out o)
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off), terminator.
        var opts = new (int token, byte[] data)[] {
            (0x00, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (0x01, new byte[] { 0x02 }), (0x02, new byte[] { 0 }),
            (0x03, BitConverter.GetBytes(spid)), (0x04, new byte[] { 0 }) };
        int off = opts.Length * 5 + 1;
        foreach (var (token, data) in opts)
        {
            o.B(token); o.B(off >> 8); o.B(off); o.B(data.Length >> 8); o.B(data.Length);
            off += data.Length;
        }
        o.B(0xFF);
        foreach (var (_, data) in opts) o.Bytes(data);
    }

    void Login(Out o, byte[] b)
    {
        uint ver = BitConverter.ToUInt32(b, 4);
        int size = BitConverter.ToInt32(b, 8);
        string Field(int at) => Encoding.Unicode.GetString(b, BitConverter.ToUInt16(b, at), BitConverter.ToUInt16(b, at + 2) * 2);
        string db = Field(68);
        if (db == "") db = "master";
        try { Handle(db); }
        catch (SqlError e)
        {
            o.Error(4060, $"Cannot open database \"{db}\" requested by the login. The login failed. {e.Message}", 11);
            o.Done(0xFD, Out.Err, 0, 0);
            return;
        }
        loginDb = curDb = db;
        o.EnvChange(1, db, "master");
        o.EnvChangeBin(7, Out.Collation, Array.Empty<byte>());
        o.EnvChange(2, "us_english", "");
        uint tds = ver >= 0x74000004 ? 0x74000004 : ver;
        o.Tok(0xAD, t =>
        {
            t.B(1); // SQL_TSQL
            t.B((int)(tds >> 24)); t.B((int)(tds >> 16)); t.B((int)(tds >> 8)); t.B((int)tds);
            t.BVar("Microsoft SQL Server");
            t.B(15); t.B(0); t.B(0x07); t.B(0xD0);
        });
        if (size >= 512) packetSize = Math.Min(size, 32767);
        o.EnvChange(4, packetSize.ToString(CultureInfo.InvariantCulture), "4096");
        o.Done(0xFD, 0, 0, 0);
    }

    sqlite3 Handle(string db)
    {
        if (handles.TryGetValue(db, out var h)) return h;
        var d = Db.Get(db);
        h = Db.Open(d.FilePath);
        handles[d.Name] = h;
        return h;
    }

    void Reset(Out o, bool resetTran)
    {
        if (resetTran && inTran) { raw.sqlite3_exec(Handle(curDb), "ROLLBACK"); inTran = false; }
        fmtOnly = false;
        if (loginDb != null && !string.Equals(curDb, loginDb, StringComparison.OrdinalIgnoreCase))
        {
            o.EnvChange(1, loginDb, curDb);
            curDb = loginDb;
        }
    }

    static int SkipAllHeaders(byte[] b)
    {
        if (b.Length < 4) return 0;
        uint total = BitConverter.ToUInt32(b, 0);
        return total >= 4 && total <= b.Length && (total == 4 || BitConverter.ToUInt32(b, 4) <= total) ? (int)total : 0;
    }

    void Batch(Out o, byte[] body)
    {
        int p = SkipAllHeaders(body);
        string sql = Encoding.Unicode.GetString(body, p, body.Length - p);
        Statements(o, sql, null, 0xFD);
        if (o.LastDone < 0) o.Done(0xFD, 0, 0, 0);
        o.EndDone();
    }

    // SQLSERVER_STUB_TRACE=1 prints every batch / sp_executesql call and error to stderr.
    static readonly bool trace = Environment.GetEnvironmentVariable("SQLSERVER_STUB_TRACE") == "1";

    // Runs the statements of a batch; each ends with a DONE (doneToken) carrying DONE_MORE.
    // Returns false after the first failing statement (its ERROR is written).

    bool Statements(Out o, string sql, Dictionary<string, object> prms, int doneToken)
    {
        if (trace) Console.Error.WriteLine($"[{spid}] {sql}" + (prms == null ? "" : "  -- " + string.Join(", ", prms.Select(p => $"{p.Key}={p.Value ?? "NULL"}"))));
        foreach (var st in TSql.Split(sql))
        {
            try
            {
                var r = Statement(o, st, prms);
                if (r == null) continue;
                if (r.Names != null) o.Result(r);
                o.Done(doneToken, Out.More | (r.HasCount ? Out.Count : 0), r.CurCmd, r.Count);
            }
            catch (Exception e) when (e is not IOException)
            {
                int number = e is SqlError se ? se.Number : 50000;
                if (trace || e is not SqlError) Console.Error.WriteLine($"[{spid}] error {number}: {e.Message}");
                o.Error(number, e.Message);
                o.Done(doneToken, Out.More | Out.Err, 0, 0);
                return false;
            }
        }
        return true;
    }

    Result Statement(Out o, string st, Dictionary<string, object> prms)
    {
        Match m;
        if ((m = Regex.Match(st, @"^SET\s+FMTONLY\s+(ON|OFF)\b", I)).Success) { fmtOnly = m.Groups[1].Value.ToUpperInvariant() == "ON"; return null; }
        if (Regex.IsMatch(st, @"^(SET|PRINT|DECLARE)\b", I)) return null;
        if ((m = Regex.Match(st, @"^USE\s+\[?(\w+)\]?\s*$", I)).Success)
        {
            Handle(m.Groups[1].Value);
            o.EnvChange(1, m.Groups[1].Value, curDb);
            curDb = m.Groups[1].Value;
            return new Result();
        }
        if (Regex.IsMatch(st, @"^BEGIN\s+TRAN(SACTION)?\b", I)) return Tran("BEGIN", true);
        if (Regex.IsMatch(st, @"^COMMIT(\s+TRAN(SACTION)?\b.*|\s+WORK)?$", I)) return Tran("COMMIT", false);
        if (Regex.IsMatch(st, @"^ROLLBACK(\s+TRAN(SACTION)?\b.*|\s+WORK)?$", I)) return Tran("ROLLBACK", false);
        string sql = TSql.Rewrite(st);
        bool isSelect = Regex.IsMatch(sql, @"^\s*(SELECT|WITH)\b", I);
        if (fmtOnly && !isSelect) return null;
        var h = Handle(curDb);
        Result r;
        if (inTran) r = Sqlite.Run(h, sql, prms);
        else lock (Db.Get(curDb).Lock) r = Sqlite.Run(h, sql, prms);
        if (r != null && fmtOnly) { r.Rows.Clear(); r.Count = 0; }
        return r;
    }

    Result Tran(string verb, bool begin)
    {
        if (begin == inTran) return new Result(); // nothing to begin / nothing open
        int rc = raw.sqlite3_exec(Handle(curDb), verb);
        if (rc != raw.SQLITE_OK) throw new SqlError(3902, raw.sqlite3_errmsg(Handle(curDb)).utf8_to_string());
        inTran = begin;
        return new Result();
    }

    // Transaction manager request (packet type 14): begin / commit / rollback.
    void Transaction(Out o, byte[] body)
    {
        var r = new In(body, SkipAllHeaders(body));
        int req = r.U16();
        try
        {
            byte[] old = BitConverter.GetBytes(tranId);
            if (req == 5)
            {
                Tran("BEGIN", true);
                tranId++;
                o.EnvChangeBin(8, BitConverter.GetBytes(tranId), Array.Empty<byte>());
            }
            else if (req == 7 || req == 8)
            {
                Tran(req == 7 ? "COMMIT" : "ROLLBACK", false);
                o.EnvChangeBin(req == 7 ? 9 : 10, Array.Empty<byte>(), old);
            }
            o.Done(0xFD, 0, 0, 0);
        }
        catch (SqlError e) { o.Error(e.Number, e.Message); o.Done(0xFD, Out.Err, 0, 0); }
    }

    // RPC: sp_executesql (by name or ProcID 10) with typed parameters; several RPCs may be batched.
    void Rpc(Out o, byte[] body)
    {
        var r = new In(body, SkipAllHeaders(body));
        while (!r.End)
        {
            int nameLen = r.U16();
            string proc = nameLen == 0xFFFF ? "#" + r.U16() : r.Uni(nameLen);
            r.U16(); // option flags
            var values = new List<(string name, object value)>();
            string error = null;
            while (!r.End && r.Peek != 0x80 && r.Peek != 0xFF && r.Peek != 0xFE)
            {
                string name = r.BVar();
                r.B(); // status flags
                try { values.Add((name, ReadParam(r))); }
                catch (NotSupportedException e) { error = e.Message; break; }
            }
            bool ok;
            if (error != null) { o.Error(8016, error); ok = false; }
            else if ((proc == "#10" || proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase)) && values.Count > 0)
            {
                var prms = new Dictionary<string, object>();
                for (int i = 2; i < values.Count; i++) prms[values[i].name.ToLowerInvariant()] = values[i].value;
                ok = Statements(o, values[0].value?.ToString() ?? "", prms, 0xFF);
            }
            else { o.Error(2812, $"Could not find stored procedure '{proc}'."); ok = false; }
            if (ok) { o.B(0x79); o.U32(0); }
            bool last = r.End || error != null;
            o.Done(0xFE, (ok ? 0 : Out.Err) | (last ? 0 : Out.More), 0, 0);
            if (last) break;
            r.B(); // batch separator
        }
    }

    static Encoding Ansi => Encoding.GetEncoding(1252);
    static string Dt(DateTime d) => d.ToString(TSql.DateFormat, CultureInfo.InvariantCulture);

    // Reads TYPE_INFO and the value of one RPC parameter; returns long, double, string, byte[] or null.
    static object ReadParam(In r)
    {
        int type = r.B();
        switch (type)
        {
            case 0x1F: return null;                                   // NULL
            case 0x30: return (long)r.B();                            // INT1
            case 0x32: return (long)(r.B() != 0 ? 1 : 0);             // BIT
            case 0x34: return (long)(short)r.U16();                   // INT2
            case 0x38: return (long)(int)r.U32();                     // INT4
            case 0x7F: return (long)r.U64();                          // INT8
            case 0x3B: return (double)BitConverter.ToSingle(r.Bytes(4)); // FLT4
            case 0x3E: return BitConverter.ToDouble(r.Bytes(8));      // FLT8
            case 0x3D: return Dt(DateTime8(r.Bytes(8)));              // DATETIME
            case 0x3A: return Dt(DateTime4(r.Bytes(4)));              // SMALLDATETIME
            case 0x3C: return Money(r.Bytes(8));                      // MONEY
            case 0x7A: return (int)r.U32() / 10000.0;                 // SMALLMONEY
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: // xxxN: 1-byte max length
            {
                r.B();
                int n = r.B();
                if (n == 0) return null;
                var v = r.Bytes(n);
                return type switch
                {
                    0x26 => n == 1 ? v[0] : n == 2 ? BitConverter.ToInt16(v) : n == 4 ? BitConverter.ToInt32(v) : BitConverter.ToInt64(v),
                    0x68 => (long)(v[0] != 0 ? 1 : 0),
                    0x6D => n == 4 ? BitConverter.ToSingle(v) : BitConverter.ToDouble(v),
                    0x6E => n == 4 ? BitConverter.ToInt32(v) / 10000.0 : Money(v),
                    0x6F => Dt(n == 4 ? DateTime4(v) : DateTime8(v)),
                    _ => new Guid(v).ToString(),
                };
            }
            case 0x6A: case 0x6C: case 0x37: case 0x3F:               // DECIMALN / NUMERICN
            {
                r.B(); r.B(); int scale = r.B();
                int n = r.B();
                if (n == 0) return null;
                var v = r.Bytes(n);
                decimal mag = 0;
                for (int i = n - 1; i >= 1; i--) mag = mag * 256 + v[i];
                for (int i = 0; i < scale; i++) mag /= 10;
                return (double)(v[0] == 1 ? mag : -mag);
            }
            case 0x28: case 0x29: case 0x2A: case 0x2B:               // DATE, TIME, DATETIME2, DATETIMEOFFSET
            {
                int scale = type == 0x28 ? 0 : r.B();
                int n = r.B();
                if (n == 0) return null;
                var v = r.Bytes(n);
                int tlen = type == 0x28 ? 0 : scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                long units = 0;
                for (int i = tlen - 1; i >= 0; i--) units = units * 256 + v[i];
                var time = TimeSpan.FromTicks(units * (long)Math.Pow(10, 7 - scale));
                if (type == 0x29) return time.ToString(@"hh\:mm\:ss\.fff", CultureInfo.InvariantCulture);
                int days = v[tlen] | v[tlen + 1] << 8 | v[tlen + 2] << 16;
                var d = new DateTime(1, 1, 1).AddDays(days).Add(time);
                if (type == 0x2B) d = d.AddMinutes(BitConverter.ToInt16(v, tlen + 3));
                return Dt(d);
            }
            case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD: // BIG(VAR)CHAR, N(VAR)CHAR, BIG(VAR)BINARY
            {
                int max = r.U16();
                bool text = type != 0xA5 && type != 0xAD, wide = type == 0xE7 || type == 0xEF;
                if (text) r.Bytes(5);
                byte[] v;
                if (max == 0xFFFF) v = Plp(r);
                else { int n = r.U16(); v = n == 0xFFFF ? null : r.Bytes(n); }
                if (v == null) return null;
                return !text ? v : wide ? Encoding.Unicode.GetString(v) : Ansi.GetString(v);
            }
            case 0x23: case 0x63: case 0x22:                          // TEXT, NTEXT, IMAGE
            {
                r.U32();
                if (type != 0x22) r.Bytes(5);
                uint n = r.U32();
                if (n == 0xFFFFFFFF) return null;
                var v = r.Bytes((int)n);
                return type == 0x63 ? Encoding.Unicode.GetString(v) : type == 0x23 ? Ansi.GetString(v) : v;
            }
            default: throw new NotSupportedException($"Parameter type 0x{type:X2} is not supported by this stand-in server.");
        }
    }

    static byte[] Plp(In r)
    {
        ulong total = r.U64();
        if (total == ulong.MaxValue) return null;
        var m = new MemoryStream();
        for (uint n; (n = r.U32()) != 0;) m.Write(r.Bytes((int)n));
        return m.ToArray();
    }

    static DateTime DateTime8(byte[] v) =>
        new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) / 0.3));
    static DateTime DateTime4(byte[] v) =>
        new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2));
    static double Money(byte[] v) => ((long)BitConverter.ToInt32(v, 0) << 32 | BitConverter.ToUInt32(v, 4)) / 10000.0;
}
