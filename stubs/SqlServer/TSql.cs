// Part of the SQL Server stand-in: turns the T-SQL of this project's statements into SQLite, and
// gives SQLite what T-SQL has and SQLite lacks (LIKE with [ ] classes that ignores case for any
// letter, ISNUMERIC, comparisons that ignore case and trailing spaces).
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

/// <summary>
/// Registers SQLite functions and a collation that mimic T-SQL, and rewrites T-SQL text into SQLite
/// in one left-to-right scan that copies string literals untouched.
/// </summary>
static class TSql
{
    static readonly Dictionary<string, Regex> Patterns = new Dictionary<string, Regex>();
    static readonly Regex Number = new Regex(@"^\s*[-+]?\s*(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$");

    public static void Register(SqliteConnection db)
    {
        db.CreateFunction("like", (string pattern, string value) => pattern == null || value == null ? (bool?)null : Like(pattern).IsMatch(value));
        // This gives 0 for currency text such as '$5' or a lone '.', whereas SQL Server's
        // ISNUMERIC gives 1.
        db.CreateFunction("ISNUMERIC", (string value) => value != null && Number.IsMatch(value) ? 1 : 0);
        db.CreateCollation("TSQL", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase));
    }

    // Text columns compare as SQL Server's case-insensitive collations do.
    public static string WithCollation(string schema) =>
        Translate(Regex.Replace(schema, @"(?i)(n?varchar\s*\(\s*(\d+|max)\s*\))", "$1 COLLATE TSQL"));

    static Regex Like(string pattern)
    {
        if (Patterns.TryGetValue(pattern, out Regex regex)) return regex;
        var sb = new StringBuilder("^");
        for (int i = 0; i < pattern.Length; i++)
        {
            char c = pattern[i];
            int close = c == '[' ? pattern.IndexOf(']', i + 1) : -1;
            if (c == '%') sb.Append(".*");
            else if (c == '_') sb.Append('.');
            else if (close > i + 1)
            {
                string set = pattern.Substring(i + 1, close - i - 1);
                sb.Append('[');
                int start = 0;
                if (set[0] == '^') { sb.Append('^'); start = 1; }
                for (int k = start; k < set.Length; k++)
                {
                    bool range = set[k] == '-' && k > start && k < set.Length - 1;
                    sb.Append(range ? "-" : Regex.Escape(set[k].ToString()).Replace("-", "\\-").Replace("]", "\\]"));
                }
                sb.Append(']');
                i = close;
            }
            else sb.Append(Regex.Escape(c.ToString()));
        }
        regex = new Regex(sb.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.CultureInvariant | RegexOptions.Singleline);
        Patterns[pattern] = regex;
        return regex;
    }

    static bool IsWord(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '@';

    // String literals pass unchanged; N'…' loses its N, + becomes ||, ISNULL becomes IFNULL,
    // SUBSTRING becomes substr, CONVERT to a text type keeps its value and CONVERT to an integer
    // type becomes CAST(… AS INTEGER), which gives 0 for ''.
    public static string Translate(string sql)
    {
        var sb = new StringBuilder();
        int i = 0;
        while (i < sql.Length)
        {
            char c = sql[i];
            if (c == '\'')
            {
                int end = EndOfLiteral(sql, i);
                sb.Append(sql, i, end - i);
                i = end;
            }
            else if ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\'' && (i == 0 || !IsWord(sql[i - 1]))) i++;
            else if (c == '+') { sb.Append("||"); i++; }
            else if (IsWord(c))
            {
                int j = i;
                while (j < sql.Length && IsWord(sql[j])) j++;
                string word = sql.Substring(i, j - i);
                int k = j;
                while (k < sql.Length && char.IsWhiteSpace(sql[k])) k++;
                bool call = k < sql.Length && sql[k] == '(';
                string upper = word.ToUpperInvariant();
                if (call && upper == "ISNULL") sb.Append("IFNULL");
                else if (call && upper == "SUBSTRING") sb.Append("substr");
                else if (call && upper == "CONVERT")
                {
                    int close = Matching(sql, k);
                    List<string> args = Arguments(sql.Substring(k + 1, close - k - 1));
                    string type = args[0].Trim().ToLowerInvariant();
                    string value = Translate(args[1]);
                    // A non-numeric string converts to 0 here, where SQL Server raises an error; a
                    // text CONVERT never truncates to the target length.
                    sb.Append(type.Contains("int") ? "CAST(" + value + " AS INTEGER)" : "(" + value + ")");
                    j = close + 1;
                }
                else sb.Append(word);
                i = j;
            }
            else { sb.Append(c); i++; }
        }
        return sb.ToString();
    }

    static int EndOfLiteral(string sql, int start)
    {
        int i = start + 1;
        while (i < sql.Length)
        {
            if (sql[i] == '\'')
            {
                if (i + 1 < sql.Length && sql[i + 1] == '\'') { i += 2; continue; }
                return i + 1;
            }
            i++;
        }
        return sql.Length;
    }

    static int Matching(string sql, int open)
    {
        int depth = 0;
        for (int i = open; i < sql.Length; i++)
        {
            if (sql[i] == '\'') { i = EndOfLiteral(sql, i) - 1; continue; }
            if (sql[i] == '(') depth++;
            if (sql[i] == ')' && --depth == 0) return i;
        }
        throw new ArgumentException("unbalanced parentheses");
    }

    static List<string> Arguments(string inner)
    {
        var args = new List<string>();
        int depth = 0, start = 0;
        for (int i = 0; i < inner.Length; i++)
        {
            if (inner[i] == '\'') { i = EndOfLiteral(inner, i) - 1; continue; }
            if (inner[i] == '(') depth++;
            if (inner[i] == ')') depth--;
            if (inner[i] == ',' && depth == 0) { args.Add(inner.Substring(start, i - start)); start = i + 1; }
        }
        args.Add(inner.Substring(start));
        return args;
    }
}
