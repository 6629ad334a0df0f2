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

    static bool WordChar(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '#' || c == '$';

    // Index just past a quoted section that starts at i ('...' or [...]); doubled closers escape.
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

    // Splits a batch into statements at ';'. Comments are dropped.
    public static List<string> Split(string sql)
    {
        var list = new List<string>();
        var cur = new StringBuilder();
        void Flush() { var t = cur.ToString().Trim(); if (t.Length > 0) list.Add(t); cur.Clear(); }
        for (int i = 0; i < sql.Length;)
        {
            char c = sql[i];
            if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-') { while (i < sql.Length && sql[i] != '\n') i++; cur.Append(' '); continue; }
            if (c == '\'' || c == '[') { int e = SkipQuoted(sql, i); cur.Append(sql, i, e - i); i = e; continue; }
            if (c == ';') { Flush(); i++; continue; }
            cur.Append(c); i++;
        }
        Flush();
        return list;
    }

    // The stored form first, then the forms of the dates that the project writes into its SQL text.
    static readonly string[] DateFormats = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy/M/d H:mm:ss", "yyyy/M/d", "M/d/yyyy H:mm:ss" };

    public static bool TryDate(string s, out DateTime d) =>
        DateTime.TryParseExact(s.Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d);

    public static string Quote(string s) => "'" + s.Replace("'", "''") + "'";

    // Rewrites one statement for SQLite. Identifiers in [] stay as they are (SQLite accepts them).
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
            if (c == '[') { int e = SkipQuoted(s, i); o.Append(s, i, e - i); i = e; continue; }
            if (string.Compare(s, i, "@@IDENTITY", 0, 10, StringComparison.OrdinalIgnoreCase) == 0) { o.Append("last_insert_rowid()"); i += 10; continue; }
            o.Append(c); i++;
        }
        string r = RewriteTop(o.ToString());
        // SQL Server takes SET [T].[col]=... in an UPDATE of T; SQLite wants the bare column.
        var up = Regex.Match(r, @"^\s*UPDATE\s+(\[[^\]]+\]|\w+)\s+SET\b", I);
        if (up.Success)
        {
            string t = Regex.Escape(up.Groups[1].Value.Trim('[', ']'));
            r = Regex.Replace(r, @"(\bSET\s+|,\s*)(?:\[" + t + @"\]|\b" + t + @")\.(?=(?:\[[^\]]+\]|\w+)\s*=)", "$1", I);
        }
        if (Regex.IsMatch(r, @"^\s*CREATE\s+TABLE\b", I)) r = RewriteCreateTable(r);
        return r;
    }

    static readonly Regex TopRx = new(@"\bSELECT(\s+DISTINCT)?\s+TOP\s+(\d+)", I);

    // SELECT [DISTINCT] TOP n ... -> SELECT [DISTINCT] ... LIMIT n.
    static string RewriteTop(string s)
    {
        var x = TopRx.Match(s);
        if (!x.Success) return s;
        return s[..x.Index] + "SELECT" + x.Groups[1].Value + s[(x.Index + x.Length)..].TrimEnd() + " LIMIT " + x.Groups[2].Value;
    }

    static readonly Regex TextType = new(@"^(nvarchar|ntext)$", I);

    // CREATE TABLE: int IDENTITY PRIMARY KEY -> INTEGER PRIMARY KEY AUTOINCREMENT, and text columns
    // compare case-insensitively like SQL Server's default collation.
    static string RewriteCreateTable(string s)
    {
        int open = s.IndexOf('('), close = s.LastIndexOf(')');
        var parts = new List<string>();
        int depth = 0, start = open + 1;
        for (int i = open + 1; i < close; i++)
        {
            char c = s[i];
            if (c == '\'') { i = SkipQuoted(s, i) - 1; continue; }
            if (c == '(') depth++; else if (c == ')') depth--;
            else if (c == ',' && depth == 0) { parts.Add(s[start..i]); start = i + 1; }
        }
        parts.Add(s[start..close]);
        var outParts = new List<string>();
        foreach (var p in parts)
        {
            var m = Regex.Match(p.Trim(), @"^(\w+)\s+(\w+)(\(\d+\))?(.*)$", I | RegexOptions.Singleline);
            string name = m.Groups[1].Value, type = m.Groups[2].Value, size = m.Groups[3].Value, rest = m.Groups[4].Value;
            if (Regex.IsMatch(rest, @"\bIDENTITY\b", I))
            {
                rest = Regex.Replace(rest, @"\bIDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?|\bPRIMARY\s+KEY\b", "", I);
                outParts.Add($"{name} INTEGER PRIMARY KEY AUTOINCREMENT {rest.Trim()}");
                continue;
            }
            if (TextType.IsMatch(type)) rest = " COLLATE SQLSERVER" + rest;
            outParts.Add($"{name} {type}{size}{rest}");
        }
        return s[..(open + 1)] + "\n  " + string.Join(",\n  ", outParts) + "\n)";
    }
}
