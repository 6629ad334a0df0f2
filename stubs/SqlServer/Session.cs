// Stand-in for Microsoft SQL Server, used for development and tests on Linux: it speaks enough
// TDS for Mono's System.Data.SqlClient and stores the data in SQLite files.
// This file is one client connection: packets, login, SQL batches, RPC (sp_executesql).
using System.Globalization;
using System.Net.Sockets;
using System.Text;
using SQLitePCL;

sealed class Session
{
    readonly TcpClient client;
    readonly NetworkStream net;
    readonly int spid;
    int packetSize = 4096;
    Db database;
    sqlite3 handle;

    public Session(TcpClient c, int id) { client = c; net = c.GetStream(); spid = id; }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, body) = ReadMessage();
                if (body == null) break;
                var o = new Out();
                switch (type)
                {
                    case 0x12: Prelogin(o); break;
                    case 0x10: Login(o, body); break;
                    case 0x01: Batch(o, body); break;
                    case 0x03: Rpc(o, body); break;
                    default: o.Error(50000, $"Unsupported TDS packet type {type}."); o.Done(0xFD, Out.Err, 0, 0); break;
                }
                Send(o);
            }
        }
        catch (Exception e) { Console.Error.WriteLine($"session {spid}: {e}"); }
        finally
        {
            if (handle != null) raw.sqlite3_close_v2(handle);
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

    (int type, byte[] body) ReadMessage()
    {
        var hdr = new byte[8];
        var body = new MemoryStream();
        int type = -1;
        while (true)
        {
            try { ReadFull(hdr, 8); } catch (IOException) { return (0, null); }
            if (type < 0) type = hdr[0];
            int len = hdr[2] << 8 | hdr[3];
            var data = new byte[Math.Max(0, len - 8)];
            ReadFull(data, data.Length);
            body.Write(data);
            if ((hdr[1] & 0x01) != 0) return (type, body.ToArray());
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

    /// <summary>
    /// No user name or password is read or checked, so any login to a valid database name succeeds,
    /// where SQL Server rejects bad credentials with error 18456.
    /// </summary>
    void Login(Out o, byte[] b)
    {
        uint ver = BitConverter.ToUInt32(b, 4);
        int size = BitConverter.ToInt32(b, 8);
        string Field(int at) => Encoding.Unicode.GetString(b, BitConverter.ToUInt16(b, at), BitConverter.ToUInt16(b, at + 2) * 2);
        string db = Field(68);
        try { database = Db.Get(db); handle = Db.Open(database.FilePath); }
        catch (SqlError e)
        {
            o.Error(4060, $"Cannot open database \"{db}\" requested by the login. The login failed. {e.Message}", 11);
            o.Done(0xFD, Out.Err, 0, 0);
            return;
        }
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

    static int SkipAllHeaders(byte[] b)
    {
        uint total = BitConverter.ToUInt32(b, 0);
        return total >= 4 && total <= b.Length && (total == 4 || BitConverter.ToUInt32(b, 4) <= total) ? (int)total : 0;
    }

    void Batch(Out o, byte[] body)
    {
        int p = SkipAllHeaders(body);
        string sql = Encoding.Unicode.GetString(body, p, body.Length - p);
        Statements(o, sql, null, 0xFD);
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
                Result r;
                lock (database.Lock) r = Sqlite.Run(handle, TSql.Rewrite(st), prms);
                if (r.Names != null) o.Result(r);
                o.Done(doneToken, Out.More | Out.Count, r.CurCmd, r.Count);
            }
            catch (SqlError e)
            {
                if (trace) Console.Error.WriteLine($"[{spid}] error {e.Number}: {e.Message}");
                o.Error(e.Number, e.Message);
                o.Done(doneToken, Out.More | Out.Err, 0, 0);
                // The rest of the batch is dropped after any failure; SQL Server goes on after
                // many statement errors, such as 515, and runs no statement of a batch that has a
                // syntax error.
                return false;
            }
        }
        return true;
    }

    // RPC: sp_executesql, called by its ProcID (10), with typed parameters.
    void Rpc(Out o, byte[] body)
    {
        var r = new In(body, SkipAllHeaders(body));
        r.U16(); // 0xFFFF: a ProcID follows instead of a name
        int proc = r.U16();
        r.U16(); // option flags
        var values = new List<(string name, object value)>();
        while (!r.End)
        {
            string name = r.BVar();
            r.B(); // status flags
            values.Add((name, ReadParam(r)));
        }
        bool ok;
        if (proc == 10)
        {
            var prms = new Dictionary<string, object>();
            // The second parameter, the declaration list, is skipped, so declared types are not
            // checked and no output parameter values are sent back, unlike SQL Server.
            for (int i = 2; i < values.Count; i++) prms[values[i].name.ToLowerInvariant()] = values[i].value;
            ok = Statements(o, (string)values[0].value, prms, 0xFF);
        }
        else { o.Error(2812, $"Could not find stored procedure with ProcID {proc}."); ok = false; }
        if (ok) { o.B(0x79); o.U32(0); }
        o.Done(0xFE, ok ? 0 : Out.Err, 0, 0);
    }

    static string Dt(DateTime d) => d.ToString(TSql.DateFormat, CultureInfo.InvariantCulture);

    // Reads TYPE_INFO and the value of one RPC parameter of the types SqlClient binds for the
    // project: INTN, BITN, FLTN, DATETIMN and NVARCHAR. Returns long, double, string or null.
    static object ReadParam(In r)
    {
        int type = r.B();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F:               // xxxN: 1-byte max length
            {
                r.B();
                int n = r.B();
                if (n == 0) return null;
                var v = r.Bytes(n);
                return type switch
                {
                    0x26 => n == 2 ? BitConverter.ToInt16(v) : n == 4 ? BitConverter.ToInt32(v) : BitConverter.ToInt64(v),
                    0x68 => (long)(v[0] != 0 ? 1 : 0),
                    0x6D => BitConverter.ToDouble(v),
                    _ => Dt(new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) / 0.3))),
                };
            }
            case 0xE7:                                                // NVARCHAR
            {
                r.U16();
                r.Bytes(5); // collation
                int n = r.U16();
                return n == 0xFFFF ? null : Encoding.Unicode.GetString(r.Bytes(n));
            }
            // An unsupported type ends the whole connection through Run's catch, where SQL Server
            // would support the type.
            default: throw new NotSupportedException($"Parameter type 0x{type:X2} is not supported by this stand-in server.");
        }
    }
}
