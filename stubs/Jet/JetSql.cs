// Stand-in for the Access database engine: the Jet SQL the project sends, translated to SQLite, and the
// Jet functions it calls (Val, IsNull, Left, Now) registered with SQLite. IIf and Trim are SQLite's own.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Jet
{
    public static class JetSql
    {
        private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.Singleline;

        /// <summary>
        /// SQLite text for a Jet statement. Its parameter markers (? or @name, bound by position in Jet)
        /// become @p0, @p1, …; count is how many there are.
        /// </summary>
        public static string Translate(string sql, out int count)
        {
            var literals = new List<string>();
            var names = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            var text = new StringBuilder();
            count = 0;
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                // Only single quotes, brackets and hashes are read as delimiters here. Jet also
                // takes a double-quoted string as text, but here it passes through unchanged, so
                // SQLite may read it as a name.
                if (c == '\'' || c == '[' || c == '#')
                {
                    char close = c == '[' ? ']' : c;
                    int end = i + 1;
                    var inner = new StringBuilder();
                    while (end < sql.Length)
                    {
                        if (sql[end] == close && (c == '[' || c == '#' || end + 1 >= sql.Length || sql[end + 1] != close)) break;
                        if (sql[end] == close) end++; // a doubled quote inside a string
                        inner.Append(sql[end++]);
                    }
                    string value = inner.ToString();
                    string literal = c == '[' ? "[" + value + "]"
                        : c == '#' ? "'" + DateTime.Parse(value, CultureInfo.GetCultureInfo("en-US")).ToString("yyyy-MM-dd HH:mm:ss") + "'"
                        : "'" + value.Replace("'", "''") + "'";
                    text.Append('\u0001').Append(literals.Count).Append('\u0001');
                    literals.Add(literal);
                    i = end;
                }
                else if (c == '?')
                {
                    text.Append("@p").Append(count++);
                }
                else if (c == '@' && i + 1 < sql.Length && (char.IsLetter(sql[i + 1]) || sql[i + 1] == '_'))
                {
                    int end = i + 1;
                    while (end < sql.Length && (char.IsLetterOrDigit(sql[end]) || sql[end] == '_')) end++;
                    string name = sql.Substring(i + 1, end - i - 1);
                    if (!names.ContainsKey(name)) names[name] = count++;
                    text.Append("@p").Append(names[name]);
                    i = end - 1;
                }
                else
                {
                    text.Append(c);
                }
            }

            string s = text.ToString();
            s = Regex.Replace(s, @"\s+WITH\s+COMPRESSION\b", "", Options);
            s = Regex.Replace(s, @"\bCOUNTER\b", "INTEGER PRIMARY KEY AUTOINCREMENT", Options);
            s = Regex.Replace(s, @"\b(IsNull|Left)\s*\(", "jet_$1(", Options);
            s = Regex.Replace(s, @"^\s*SELECT\s+(?<columns>.*?)\s+INTO\s+(?<table>[^\s(]+)\s+(?<rest>FROM\b.*)$",
                "CREATE TABLE ${table} AS SELECT ${columns} ${rest}", Options);
            s = MoveTopToLimit(s);
            return Regex.Replace(s, "\u0001(\\d+)\u0001", m => literals[int.Parse(m.Groups[1].Value)]);
        }

        /// <summary>SELECT [DISTINCT] TOP n … becomes SELECT [DISTINCT] … LIMIT n, at the end of that SELECT's parentheses.</summary>
        public static string MoveTopToLimit(string s)
        {
            Match top;
            // LIMIT keeps exactly n rows, unlike Jet's TOP, which also keeps the rows tied with
            // the last one on the ORDER BY.
            while ((top = Regex.Match(s, @"\bSELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", Options)).Success)
            {
                int depth = 0, end = top.Index + top.Length;
                for (; end < s.Length; end++)
                {
                    if (s[end] == '(') depth++;
                    else if (s[end] == ')' && depth-- == 0) break;
                }
                string body = s.Substring(top.Index + top.Length, end - top.Index - top.Length).TrimEnd().TrimEnd(';');
                s = s.Substring(0, top.Index) + "SELECT " + top.Groups[1].Value + body + " LIMIT " + top.Groups[2].Value + s.Substring(end);
            }
            return s;
        }
    }

    /// <summary>The Jet functions the project's SQL calls, for SQLite.</summary>
    public static class JetFunctions
    {
        private static bool _registered;

        public static void Register()
        {
            if (_registered) return;
            _registered = true;
            SqliteFunction.RegisterFunction(typeof(ValFunction));
            SqliteFunction.RegisterFunction(typeof(IsNullFunction));
            SqliteFunction.RegisterFunction(typeof(LeftFunction));
            SqliteFunction.RegisterFunction(typeof(NowFunction));
        }

        /// <summary>A parameter value as SQLite stores it (dates as text, as Now() writes them).</summary>
        public static object ToSqlite(object value)
        {
            if (value == null || value is DBNull) return DBNull.Value;
            if (value is DateTime) return ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss");
            if (value is decimal || value is float) return Convert.ToDouble(value);
            // True is stored as 1, unlike Jet, which stores it as -1.
            if (value is bool) return (bool)value ? 1 : 0;
            return value;
        }

        private static bool IsNull(object value)
        {
            return value == null || value is DBNull;
        }

        [SqliteFunction(Name = "val", Arguments = 1, FuncType = FunctionType.Scalar)]
        private class ValFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (IsNull(args[0])) return null;
                // Only decimal numbers are read. Jet's Val also reads &H and &O prefixes, which
                // give 0 here.
                Match number = Regex.Match(Convert.ToString(args[0], CultureInfo.InvariantCulture).Replace(" ", ""), @"^[+-]?(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?");
                return number.Success ? double.Parse(number.Value, CultureInfo.InvariantCulture) : 0.0;
            }
        }

        [SqliteFunction(Name = "jet_isnull", Arguments = 1, FuncType = FunctionType.Scalar)]
        private class IsNullFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                // True comes back as 1, where Jet's IsNull gives -1.
                return IsNull(args[0]) ? 1 : 0;
            }
        }

        [SqliteFunction(Name = "jet_left", Arguments = 2, FuncType = FunctionType.Scalar)]
        private class LeftFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (IsNull(args[0])) return null;
                string s = Convert.ToString(args[0], CultureInfo.InvariantCulture);
                return s.Substring(0, Math.Min(s.Length, Convert.ToInt32(args[1])));
            }
        }

        [SqliteFunction(Name = "now", Arguments = 0, FuncType = FunctionType.Scalar)]
        private class NowFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                // Now gives text, not a Date value as in Jet, so it compares as a string.
                return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            }
        }
    }
}
