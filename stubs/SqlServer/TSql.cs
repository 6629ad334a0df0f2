// Stand-in for Microsoft SQL Server, used for development and tests on Linux: it speaks enough
// TDS for Mono's System.Data.SqlClient and stores the data in SQLite files.
// This file turns a T-SQL batch into single statements and rewrites the T-SQL that SQLite lacks.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

static class TSql
{
    const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant;
    public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
    // GETDATE(): local time, in the stored datetime form.
    const string NowExpr = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')";
    public const string Version = "Microsoft SQL Server 2019 (stand-in over SQLite for development and tests)";

    static bool WordChar(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '#' || c == '$';
    static bool WordStart(char c) => char.IsLetter(c) || c == '_';

    // Index just past a quoted section that starts at i ('...', "..." or [...]); doubled closers escape.
    static int SkipQuoted(string s, int i)
    {
        char close = s[i] == '[' ? ']' : s[i];
        for (int j = i + 1; j < s.Length; j++)
            if (s[j] == close)
            {
                if (j + 1 < s.Length && s[j + 1] == close) { j++; continue; }
                return j + 1;
            }
        return s.Length;
    }

    static readonly HashSet<string> Starters = new(StringComparer.OrdinalIgnoreCase)
        { "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "SET", "DECLARE", "USE",
          "EXEC", "EXECUTE", "PRINT", "TRUNCATE", "BEGIN", "COMMIT", "ROLLBACK" };
    static readonly HashSet<string> Joiners = new(StringComparer.OrdinalIgnoreCase)
        { "UNION", "ALL", "EXCEPT", "INTERSECT", "AS", "THEN", "ELSE" };

    // Splits a batch into statements: at ';', at GO lines, and at a line that starts (outside
    // parentheses) with a keyword that cannot continue the statement before it. Comments are dropped.
    public static List<string> Split(string sql)
    {
        var list = new List<string>();
        var cur = new StringBuilder();
        int depth = 0;
        bool lineStart = true;
        void Flush() { var t = cur.ToString().Trim(); if (t.Length > 0) list.Add(t); cur.Clear(); depth = 0; }
        for (int i = 0; i < sql.Length;)
        {
            char c = sql[i];
            if (c == '\n') { cur.Append(c); i++; lineStart = true; continue; }
            if (char.IsWhiteSpace(c)) { cur.Append(c); i++; continue; }
            if (lineStart && depth <= 0 && WordStart(c))
            {
                int j = i;
                while (j < sql.Length && WordChar(sql[j])) j++;
                string w = sql[i..j];
                int eol = sql.IndexOf('\n', j); if (eol < 0) eol = sql.Length;
                if (w.Equals("GO", StringComparison.OrdinalIgnoreCase) && sql[j..eol].Trim().All(char.IsDigit))
                { Flush(); i = eol; continue; }
                if (Starters.Contains(w) && SplitBefore(cur.ToString().Trim(), w.ToUpperInvariant())) Flush();
            }
            lineStart = false;
            char n = i + 1 < sql.Length ? sql[i + 1] : '\0';
            if (c == '-' && n == '-') { while (i < sql.Length && sql[i] != '\n') i++; cur.Append(' '); continue; }
            if (c == '/' && n == '*')
            {
                int e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = e < 0 ? sql.Length : e + 2; cur.Append(' '); continue;
            }
            if (c == '\'' || c == '"' || c == '[') { int e = SkipQuoted(sql, i); cur.Append(sql, i, e - i); i = e; continue; }
            if (c == ';') { Flush(); i++; continue; }
            if (c == '(') depth++; else if (c == ')') depth--;
            cur.Append(c); i++;
        }
        Flush();
        return list;
    }

    static bool HasWord(string s, string w) => Regex.IsMatch(s, $@"\b{w}\b", I);

    static bool SplitBefore(string cur, string w)
    {
        if (cur.Length == 0) return false;
        char last = cur[^1];
        if (!WordChar(last) && last != ')' && last != '\'' && last != ']' && last != '"') return false;
        var lastWord = Regex.Match(cur, @"(\w+)$").Groups[1].Value;
        if (Joiners.Contains(lastWord)) return false;
        string first = Regex.Match(cur, @"^\w+").Value.ToUpperInvariant();
        if (first == "CREATE" && Regex.IsMatch(cur, @"^CREATE\s+(VIEW|TRIGGER|PROC)", I)) return false;
        if (w == "SELECT" && first == "INSERT") return HasWord(cur, "VALUES");
        if (w == "SELECT" && first == "WITH") return false;
        if (w == "SET" && first == "UPDATE") return HasWord(cur, "SET");
        return true;
    }

    static readonly string[] DateFormats = {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm",
        "yyyy/M/d H:mm:ss.FFF", "yyyy/M/d H:mm:ss", "yyyy/M/d H:mm", "yyyy/M/d",
        "yyyyMMdd HH:mm:ss.FFF", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm",
        "M/d/yyyy H:mm:ss.FFF", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm", "M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt", "M/d/yyyy",
    };

    public static bool TryDate(string s, out DateTime d) =>
        DateTime.TryParseExact(s.Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d);

    // Reading a stored datetime: the formats above, then anything .NET understands.
    public static bool ParseDate(string s, out DateTime d) =>
        TryDate(s, out d) || DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d);

    public static string Quote(string s) => "'" + s.Replace("'", "''") + "'";

    // Rewrites one statement for SQLite. Identifiers in [] and "" stay as they are (SQLite accepts both).
    public static string Rewrite(string s)
    {
        var o = new StringBuilder();
        for (int i = 0; i < s.Length;)
        {
            char c = s[i];
            bool wordBoundary = i == 0 || !WordChar(s[i - 1]);
            if ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'' && wordBoundary) { i++; continue; }
            if (c == '\'')
            {
                int e = SkipQuoted(s, i);
                string lit = s.Substring(i + 1, Math.Max(0, e - i - 2)).Replace("''", "'");
                o.Append(Quote(TryDate(lit, out var d) ? d.ToString(DateFormat, CultureInfo.InvariantCulture) : lit));
                i = e; continue;
            }
            if (c == '"' || c == '[')
            {
                int e = SkipQuoted(s, i);
                string id = s[i..e];
                if (id.Equals("[dbo]", StringComparison.OrdinalIgnoreCase) && e < s.Length && s[e] == '.') { i = e + 1; continue; }
                o.Append(id); i = e; continue;
            }
            if (c == '@' && wordBoundary)
            {
                int j = i + 1;
                while (j < s.Length && (WordChar(s[j]) || s[j] == '@')) j++;
                string w = s[i..j];
                o.Append(w.ToUpperInvariant() switch
                {
                    "@@IDENTITY" => "last_insert_rowid()",
                    "@@VERSION" => Quote(Version),
                    "@@ROWCOUNT" => "changes()",
                    "@@TRANCOUNT" => "0",
                    "@@SPID" => "51",
                    "@@ERROR" => "0",
                    _ => w.ToLowerInvariant(),
                });
                i = j; continue;
            }
            if (WordStart(c) && wordBoundary)
            {
                int j = i;
                while (j < s.Length && WordChar(s[j])) j++;
                string w = s[i..j], u = w.ToUpperInvariant();
                int k = j;
                while (k < s.Length && char.IsWhiteSpace(s[k])) k++;
                bool call = k < s.Length && s[k] == '(';
                int afterEmptyCall = -1;
                if (call) { int m = k + 1; while (m < s.Length && char.IsWhiteSpace(s[m])) m++; if (m < s.Length && s[m] == ')') afterEmptyCall = m + 1; }
                if (afterEmptyCall > 0 && (u == "GETDATE" || u == "SYSDATETIME" || u == "NOW")) { o.Append(NowExpr); i = afterEmptyCall; continue; }
                if (afterEmptyCall > 0 && u == "SCOPE_IDENTITY") { o.Append("last_insert_rowid()"); i = afterEmptyCall; continue; }
                if (!call && u == "CURRENT_TIMESTAMP") { o.Append(NowExpr); i = j; continue; }
                if (call && u == "ISNULL") { o.Append("IFNULL"); i = j; continue; }
                if (call && u == "LEN") { o.Append("LENGTH"); i = j; continue; }
                if (u == "DBO" && j < s.Length && s[j] == '.') { i = j + 1; continue; }
                o.Append(w); i = j; continue;
            }
            o.Append(c); i++;
        }
        string r = o.ToString();
        r = Regex.Replace(r, @"\bWITH\s*\(\s*NOLOCK\s*\)", "", I);
        r = Regex.Replace(r, @"^\s*TRUNCATE\s+TABLE\b", "DELETE FROM", I);
        r = RewriteTop(r);
        // SQL Server takes SET [T].[col]=... in an UPDATE of T; SQLite wants the bare column.
        var up = Regex.Match(r, @"^\s*UPDATE\s+(\[[^\]]+\]|\w+)\s+SET\b", I);
        if (up.Success)
        {
            string t = Regex.Escape(up.Groups[1].Value.Trim('[', ']'));
            r = Regex.Replace(r, @"(\bSET\s+|,\s*)(?:\[" + t + @"\]|\b" + t + @")\.(?=(?:\[[^\]]+\]|\w+)\s*=)", "$1", I);
        }
        if (Regex.IsMatch(r, @"^\s*CREATE\s+TABLE\b", I)) r = RewriteCreateTable(r);
        else if (Regex.IsMatch(r, @"^\s*CREATE\s", I)) r = Regex.Replace(r, @"\b(?:NON)?CLUSTERED\b", "", I);
        return r;
    }

    static bool InQuote(string s, int pos)
    {
        bool q = false;
        for (int i = 0; i < pos; i++) if (s[i] == '\'') q = !q;
        return q;
    }

    static readonly Regex TopRx = new(@"\bSELECT(\s+(?:DISTINCT|ALL))?\s+TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))(?:\s+PERCENT)?(?:\s+WITH\s+TIES)?", I);

    // SELECT [DISTINCT] TOP n ... -> SELECT [DISTINCT] ... LIMIT n, the LIMIT going to the end of the
    // (sub)query that holds the TOP.
    static string RewriteTop(string s)
    {
        var ms = TopRx.Matches(s);
        for (int m = ms.Count - 1; m >= 0; m--)
        {
            var x = ms[m];
            if (InQuote(s, x.Index)) continue;
            string n = x.Groups[2].Success ? x.Groups[2].Value : x.Groups[3].Value;
            int e = x.Index + x.Length, depth = 0;
            while (e < s.Length)
            {
                char c = s[e];
                if (c == '\'' || c == '"' || c == '[') { e = SkipQuoted(s, e); continue; }
                if (c == '(') depth++;
                else if (c == ')') { if (depth == 0) break; depth--; }
                e++;
            }
            s = s[..e].TrimEnd() + " LIMIT " + n + (e < s.Length ? s[e..] : "");
            s = s[..x.Index] + "SELECT" + x.Groups[1].Value + s[(x.Index + x.Length)..];
        }
        return s;
    }

    static readonly Regex TextType = new(@"^(n?varchar|n?char|n?text|varchar2|sysname)$", I);

    // CREATE TABLE: int IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT (dropping the T-SQL primary key),
    // text columns compare case-insensitively like SQL Server's default collation, (max) sizes and
    // storage options are dropped.
    static string RewriteCreateTable(string s)
    {
        int open = s.IndexOf('('), close = s.LastIndexOf(')');
        if (open < 0 || close < open) return s;
        var parts = new List<string>();
        int depth = 0, start = open + 1;
        for (int i = open + 1; i < close; i++)
        {
            char c = s[i];
            if (c == '\'' || c == '"' || c == '[') { i = SkipQuoted(s, i) - 1; continue; }
            if (c == '(') depth++; else if (c == ')') depth--;
            else if (c == ',' && depth == 0) { parts.Add(s[start..i]); start = i + 1; }
        }
        parts.Add(s[start..close]);
        bool identity = parts.Any(p => Regex.IsMatch(p, @"\bIDENTITY\b", I));
        var outParts = new List<string>();
        foreach (var p0 in parts)
        {
            string p = Regex.Replace(p0, @"\b(?:NON)?CLUSTERED\b|\bROWGUIDCOL\b|\bCOLLATE\s+\w+", "", I).Trim();
            if (Regex.IsMatch(p, @"^(CONSTRAINT\s+(\[[^\]]*\]|""[^""]*""|\w+)\s+)?PRIMARY\s+KEY\b", I)) { if (!identity) outParts.Add(p); continue; }
            if (Regex.IsMatch(p, @"^(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK|INDEX)\b", I)) { outParts.Add(p); continue; }
            var m = Regex.Match(p, @"^(\[[^\]]+\]|""[^""]+""|\w+)\s+(\w+)(\s*\(\s*[\w\s,]+\))?(.*)$", I | RegexOptions.Singleline);
            if (!m.Success) { outParts.Add(p); continue; }
            string name = m.Groups[1].Value, type = m.Groups[2].Value, size = m.Groups[3].Value, rest = m.Groups[4].Value;
            if (Regex.IsMatch(size, @"max", I)) size = "";
            if (Regex.IsMatch(rest, @"\bIDENTITY\b", I))
            {
                rest = Regex.Replace(rest, @"\bIDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?|\bPRIMARY\s+KEY\b", "", I);
                outParts.Add($"{name} INTEGER PRIMARY KEY AUTOINCREMENT {rest.Trim()}");
                continue;
            }
            if (TextType.IsMatch(type)) rest = " COLLATE SQLSERVER" + rest;
            outParts.Add($"{name} {type}{size}{rest}");
        }
        string tail = Regex.Replace(s[(close + 1)..], @"\b(ON|TEXTIMAGE_ON)\s+(\[\w+\]|\w+)", "", I);
        return s[..(open + 1)] + "\n  " + string.Join(",\n  ", outParts) + "\n)" + tail;
    }
}
