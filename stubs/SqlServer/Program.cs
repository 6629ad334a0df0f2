// Stand-in for Microsoft SQL Server, used for development and tests on Linux: it speaks enough
// TDS (MS-TDS 7.x: PRELOGIN, LOGIN7, SQL batch, RPC sp_executesql)
// for Mono's System.Data.SqlClient and stores each database in a SQLite file <dataFolder>/<db>.db.
// Usage: SqlServer <port> <dataFolder> <schema.sql>   (listens on 127.0.0.1 only)
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using SQLitePCL;

static class Program
{
    public static string DataFolder, SchemaFile;

    static int Main(string[] args)
    {
        if (args.Length < 3 || !int.TryParse(args[0], out int port))
        {
            Console.Error.WriteLine("usage: SqlServer <port> <dataFolder> <schema.sql>");
            return 2;
        }
        DataFolder = Path.GetFullPath(args[1]);
        SchemaFile = Path.GetFullPath(args[2]);
        if (!File.Exists(SchemaFile)) { Console.Error.WriteLine($"schema file not found: {SchemaFile}"); return 2; }
        Directory.CreateDirectory(DataFolder);
        Batteries_V2.Init();
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"listening on 127.0.0.1:{port}");
        Console.Out.Flush();
        int spid = 50;
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            var session = new Session(client, Interlocked.Increment(ref spid));
            new Thread(session.Run) { IsBackground = true }.Start();
        }
    }
}

sealed class SqlError : Exception
{
    public readonly int Number;
    public SqlError(int number, string message) : base(message) { Number = number; }
}

// One database: a SQLite file, created from the schema file when missing.
sealed class Db
{
    static readonly Dictionary<string, Db> all = new(StringComparer.OrdinalIgnoreCase);
    public string FilePath;
    public readonly object Lock = new();

    public static Db Get(string name)
    {
        // Only letters, digits, underscores and hyphens are accepted in a database name here; SQL
        // Server also allows other characters in a delimited name, which this stub reports as
        // error 911, a database that does not exist.
        if (!Regex.IsMatch(name, @"^[A-Za-z0-9_\-]+$"))
            throw new SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");
        lock (all)
        {
            if (all.TryGetValue(name, out var d)) return d;
            d = new Db { FilePath = Path.Combine(Program.DataFolder, name + ".db") };
            if (!File.Exists(d.FilePath)) d.Create();
            all[name] = d;
            return d;
        }
    }

    void Create()
    {
        string tmp = FilePath + ".new";
        File.Delete(tmp);
        var h = Open(tmp);
        foreach (var st in TSql.Split(File.ReadAllText(Program.SchemaFile)))
            Sqlite.Run(h, TSql.Rewrite(st), null);
        raw.sqlite3_close_v2(h);
        File.Move(tmp, FilePath);
        Console.Error.WriteLine($"created {FilePath}");
    }

    public static sqlite3 Open(string path)
    {
        int rc = raw.sqlite3_open_v2(path, out var h, raw.SQLITE_OPEN_READWRITE | raw.SQLITE_OPEN_CREATE | raw.SQLITE_OPEN_FULLMUTEX, null);
        if (rc != raw.SQLITE_OK) throw new SqlError(4060, $"Cannot open database file {path}: {raw.sqlite3_errstr(rc).utf8_to_string()}");
        raw.sqlite3_busy_timeout(h, 20000);
        // SQL Server's default collation: case-insensitive, trailing spaces ignored.
        raw.sqlite3_create_collation(h, "SQLSERVER", null, (_, a, b) =>
            string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase));
        return h;
    }
}

// TDS column types this server sends.
enum CT { I2, I4, Bit, F8, DT, Str }

sealed class Result
{
    public List<string> Names;
    public List<CT> Types;
    public List<object[]> Rows = new();
    public long Count;
    public ushort CurCmd;
}

static class Sqlite
{
    // The column types of the schema; other declared types (nvarchar, ntext) are text.
    static CT? FromDecl(string decl) => decl?.ToLowerInvariant() switch
    {
        null => null,
        "int" or "integer" => CT.I4,
        "smallint" => CT.I2,
        "bit" => CT.Bit,
        "float" => CT.F8,
        "datetime" => CT.DT,
        _ => CT.Str,
    };

    static ushort CurCmd(string sql) => Regex.Match(sql, @"^\s*(\w+)").Groups[1].Value.ToUpperInvariant() switch
    {
        "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0,
    };

    static SqlError Error(sqlite3 h)
    {
        string msg = raw.sqlite3_errmsg(h).utf8_to_string();
        // Only syntax errors (102) and NOT NULL violations (515) get SQL Server's numbers; every
        // other SQLite failure, such as a duplicate key that SQL Server reports as 2627, comes
        // back as 50000.
        int num = msg.Contains("syntax error") ? 102 : msg.Contains("NOT NULL constraint") ? 515 : 50000;
        return new SqlError(num, msg);
    }

    // Runs one SQLite statement, binding @names from prms; buffers the whole result.
    public static Result Run(sqlite3 h, string sql, Dictionary<string, object> prms)
    {
        int rc = raw.sqlite3_prepare_v2(h, sql, out sqlite3_stmt st, out string _);
        if (rc != raw.SQLITE_OK) throw Error(h);
        try
        {
            for (int i = 1, n = raw.sqlite3_bind_parameter_count(st); i <= n; i++)
            {
                string name = raw.sqlite3_bind_parameter_name(st, i).utf8_to_string();
                if (prms == null || !prms.TryGetValue(name.ToLowerInvariant(), out var v))
                    throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");
                switch (v)
                {
                    case null: raw.sqlite3_bind_null(st, i); break;
                    case long l: raw.sqlite3_bind_int64(st, i, l); break;
                    case double d: raw.sqlite3_bind_double(st, i, d); break;
                    default: raw.sqlite3_bind_text(st, i, v.ToString()); break;
                }
            }
            int cols = raw.sqlite3_column_count(st);
            var r = new Result { CurCmd = CurCmd(sql) };
            var decl = new CT?[cols];
            if (cols > 0)
            {
                r.Names = new List<string>();
                for (int c = 0; c < cols; c++)
                {
                    r.Names.Add(raw.sqlite3_column_name(st, c).utf8_to_string());
                    decl[c] = FromDecl(raw.sqlite3_column_decltype(st, c).utf8_to_string());
                }
            }
            while ((rc = raw.sqlite3_step(st)) == raw.SQLITE_ROW)
            {
                var row = new object[cols];
                for (int c = 0; c < cols; c++)
                    row[c] = raw.sqlite3_column_type(st, c) switch
                    {
                        raw.SQLITE_INTEGER => raw.sqlite3_column_int64(st, c),
                        raw.SQLITE_FLOAT => raw.sqlite3_column_double(st, c),
                        raw.SQLITE_TEXT => raw.sqlite3_column_text(st, c).utf8_to_string(),
                        _ => null,
                    };
                r.Rows.Add(row);
            }
            if (rc != raw.SQLITE_DONE) throw Error(h);
            if (cols > 0)
            {
                r.Types = new List<CT>();
                for (int c = 0; c < cols; c++)
                {
                    // Expression columns (COUNT, MAX, @@IDENTITY) are integers here.
                    CT t = decl[c] ?? CT.I4;
                    r.Types.Add(t);
                    foreach (var row in r.Rows) row[c] = Convert(t, row[c]);
                }
                r.Count = r.Rows.Count; r.CurCmd = 0xC1;
            }
            else r.Count = raw.sqlite3_changes(h);
            return r;
        }
        finally { raw.sqlite3_finalize(st); }
    }

    // SQLite gives long for the integer and bit columns and double for float ones (the schema's bit
    // and float columns are NOT NULL), which TDS sends as they are; bits are 0 or 1, dates are
    // parsed from their stored text.
    static object Convert(CT t, object v) => t switch
    {
        CT.Bit => (long)v != 0 ? 1L : 0L,
        CT.DT => v is string ds && TSql.TryDate(ds, out var dt) ? dt : null,
        CT.Str => v == null ? null : v is double sd ? sd.ToString("R", CultureInfo.InvariantCulture) : System.Convert.ToString(v, CultureInfo.InvariantCulture),
        _ => v,
    };
}

// Builds a TDS token stream (little-endian unless said otherwise).
sealed class Out
{
    public readonly MemoryStream M = new();
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    public void B(int v) => M.WriteByte((byte)v);
    public void U16(int v) { B(v); B(v >> 8); }
    public void U32(long v) { for (int i = 0; i < 4; i++) B((int)(v >> (8 * i))); }
    public void U64(ulong v) { for (int i = 0; i < 8; i++) B((int)(v >> (8 * i))); }
    public void Bytes(byte[] b) => M.Write(b, 0, b.Length);
    public void Uni(string s) => Bytes(Encoding.Unicode.GetBytes(s));
    public void BVar(string s) { B(s.Length); Uni(s); }
    public void UsVar(string s) { U16(s.Length); Uni(s); }

    // A token with a 2-byte length before its body.
    public void Tok(int token, Action<Out> body)
    {
        var t = new Out(); body(t);
        B(token); U16((int)t.M.Length); Bytes(t.M.ToArray());
    }
    public void EnvChange(int type, string newV, string oldV) => Tok(0xE3, t => { t.B(type); t.BVar(newV); t.BVar(oldV); });
    public void EnvChangeBin(int type, byte[] newV, byte[] oldV) =>
        Tok(0xE3, t => { t.B(type); t.B(newV.Length); t.Bytes(newV); t.B(oldV.Length); t.Bytes(oldV); });
    public void Error(int number, string msg, int cls = 16) => Tok(0xAA, t =>
    {
        t.U32(number); t.B(1); t.B(cls); t.UsVar(msg); t.BVar("localhost"); t.BVar(""); t.U32(1);
    });

    public const int More = 0x01, Err = 0x02, Count = 0x10;
    public long LastDone = -1;
    public void Done(int token, int status, int curCmd, long count)
    {
        B(token); LastDone = M.Position; U16(status); U16(curCmd); U64((ulong)count);
    }
    // Clears DONE_MORE on the last DONE written (that ends the response).
    public void EndDone() { if (LastDone >= 0) { M.GetBuffer()[LastDone] &= 0xFE; } }

    public void Result(Result r)
    {
        B(0x81); U16(r.Names.Count);
        for (int c = 0; c < r.Names.Count; c++)
        {
            U32(0); U16(0x0009); // user type; flags: nullable, updatable unknown
            switch (r.Types[c])
            {
                case CT.I2: B(0x26); B(2); break;
                case CT.I4: B(0x26); B(4); break;
                case CT.Bit: B(0x68); B(1); break;
                case CT.F8: B(0x6D); B(8); break;
                case CT.DT: B(0x6F); B(8); break;
                // Every text column is described as an nvarchar of 8000 bytes whatever length the
                // schema declares, where SQL Server reports the declared length.
                case CT.Str: B(0xE7); U16(8000); Bytes(Collation); break;
            }
            BVar(r.Names[c]);
        }
        foreach (var row in r.Rows)
        {
            B(0xD1);
            for (int c = 0; c < row.Length; c++) Value(r.Types[c], row[c]);
        }
    }

    void Value(CT t, object v)
    {
        switch (t)
        {
            case CT.I2: case CT.I4:
                if (v == null) { B(0); break; }
                int n = t == CT.I2 ? 2 : 4;
                long l = (long)v;
                B(n); for (int i = 0; i < n; i++) B((int)(l >> (8 * i)));
                break;
            case CT.Bit: B(1); B((int)(long)v); break;
            case CT.F8: B(8); U64((ulong)BitConverter.DoubleToInt64Bits((double)v)); break;
            case CT.DT:
                var d = v as DateTime?;
                // A date before 1753, the earliest a SQL Server datetime can hold, is sent as NULL
                // here instead of being refused.
                if (d == null || d.Value.Year < 1753) { B(0); break; }
                var day = d.Value.Date;
                long ticks = (long)Math.Round((d.Value - day).TotalMilliseconds * 0.3);
                if (ticks >= 300L * 86400) { day = day.AddDays(1); ticks = 0; }
                B(8); U32((int)(day - new DateTime(1900, 1, 1)).TotalDays); U32(ticks);
                break;
            case CT.Str:
                if (v == null) { U16(0xFFFF); break; }
                var sb = Encoding.Unicode.GetBytes((string)v);
                U16(sb.Length); Bytes(sb);
                break;
        }
    }
}

// Reads a request body.
sealed class In
{
    readonly byte[] b; public int P;
    public In(byte[] body, int pos = 0) { b = body; P = pos; }
    public bool End => P >= b.Length;
    public int B() => b[P++];
    public int U16() { int v = b[P] | b[P + 1] << 8; P += 2; return v; }
    public byte[] Bytes(int n) { var r = b.AsSpan(P, n).ToArray(); P += n; return r; }
    public string Uni(int chars) { var s = Encoding.Unicode.GetString(b, P, chars * 2); P += chars * 2; return s; }
    public string BVar() => Uni(B());
}
