// Stand-in for SQL Server: the T-SQL the project sends, translated to SQLite (TOP, ISNULL, SELECT … INTO, #temp
// tables, + beside a string, 'true'/'false' compared with a bit, CONVERT to text, UPDATE … FROM … JOIN), and GETDATE()
// and CONVERT registered with SQLite. String literals and [names] are left as they are.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Jet;
using Mono.Data.Sqlite;

namespace SqlServer
{
    public static class TSql
    {
        private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        private static bool _registered;

        public static string Translate(string sql)
        {
            var literals = new List<string>();
            string s = Regex.Replace(sql, @"'(?:[^']|'')*'|\[[^\]]*\]", m =>
            {
                literals.Add(m.Value);
                return "\u0001" + (literals.Count - 1) + "\u0001";
            });
            s = Regex.Replace(s, @"(#\w+)", "[$1]");
            Func<Group, bool> isText = n => n.Success && literals[int.Parse(n.Value)].StartsWith("'");
            s = Regex.Replace(s, "(?:\u0001(\\d+)\u0001)?\\s*\\+(?=\\s*\u0001(\\d+)\u0001|)",
                m => isText(m.Groups[1]) || isText(m.Groups[2]) ? m.Value.Replace("+", "||") : m.Value);
            s = Regex.Replace(s, "(=|<>)\\s*\u0001(\\d+)\u0001", m => Regex.IsMatch(literals[int.Parse(m.Groups[2].Value)], "^'(true|false)'$", Options)
                ? m.Groups[1].Value + " " + (literals[int.Parse(m.Groups[2].Value)].ToLower() == "'true'" ? "1" : "0") : m.Value);
            s = Regex.Replace(s, @"\bCONVERT\s*\(\s*(n?varchar|n?char)\b(\s*\(\s*\d+\s*\))?", "convert('$1'", Options);
            s = Regex.Replace(s, @"^\s*UPDATE\s+(?<table>\S+)\s+SET\s+(?<set>.*?)\s+FROM\s+(?<from>\k<table>\s.*?)(?:\s+WHERE\s+(?<where>.*))?$", UpdateFrom, Options);
            s = Regex.Replace(s, @"\bISNULL\s*\(", "ifnull(", Options);
            s = Regex.Replace(s, @"^\s*SELECT\s+(?<columns>.*?)\s+INTO\s+(?<table>[^\s(]+)\s+(?<rest>FROM\b.*)$",
                m => "CREATE " + (m.Groups["table"].Value.StartsWith("[#") ? "TEMP " : "") + "TABLE " + m.Groups["table"].Value
                    + " AS SELECT " + m.Groups["columns"].Value + " " + m.Groups["rest"].Value, Options);
            s = JetSql.MoveTopToLimit(s);
            return Regex.Replace(s, "\u0001(\\d+)\u0001", m => literals[int.Parse(m.Groups[1].Value)]);
        }

        /// <summary>
        /// UPDATE t SET t.a = … FROM t INNER JOIN x ON … becomes SQLite's UPDATE t SET a = … FROM x WHERE …: the updated
        /// table is not named again, and the joins' conditions join the WHERE.
        /// </summary>
        private static string UpdateFrom(Match m)
        {
            string table = m.Groups["table"].Value;
            var from = new List<string>();
            var where = new List<string>();
            foreach (string join in Regex.Split(m.Groups["from"].Value, @"\s+INNER\s+JOIN\s+", Options))
            {
                Match on = Regex.Match(join, @"^(?<name>.*?)\s+ON\s+(?<on>.*)$", Options);
                from.Add(on.Success ? on.Groups["name"].Value : join.Trim());
                if (on.Success) where.Add("(" + on.Groups["on"].Value + ")");
            }
            from.RemoveAt(0);
            if (m.Groups["where"].Success) where.Add("(" + m.Groups["where"].Value + ")");
            return "UPDATE " + table + " SET " + Regex.Replace(m.Groups["set"].Value, @"(^|,)\s*" + Regex.Escape(table) + @"\.", "$1", Options)
                + (from.Count > 0 ? " FROM " + string.Join(", ", from) : "") + (where.Count > 0 ? " WHERE " + string.Join(" AND ", where) : "");
        }

        /// <summary>A date as the database keeps it when it has no time ('yyyy/MM/dd', as ExamDate), else as Jet's stand-in writes it.</summary>
        public static object ToDate(object value)
        {
            if (value is string) value = DateTime.Parse((string)value, CultureInfo.CurrentCulture);
            return value is DateTime && ((DateTime)value).TimeOfDay == TimeSpan.Zero ? ((DateTime)value).ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) : JetFunctions.ToSqlite(value);
        }

        public static void Register()
        {
            if (_registered) return;
            _registered = true;
            SqliteFunction.RegisterFunction(typeof(GetDateFunction));
            SqliteFunction.RegisterFunction(typeof(ConvertFunction));
        }

        [SqliteFunction(Name = "getdate", Arguments = 0, FuncType = FunctionType.Scalar)]
        private class GetDateFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                return JetFunctions.ToSqlite(DateTime.Now);
            }
        }

        /// <summary>CONVERT(nvarchar, value, style) to text: style 111 a date as yyyy/MM/dd.</summary>
        [SqliteFunction(Name = "convert", Arguments = 3, FuncType = FunctionType.Scalar)]
        private class ConvertFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                DateTime date;
                if (args[1] == null || args[1] is DBNull) return null;
                string text = Convert.ToString(args[1], CultureInfo.InvariantCulture);
                return Convert.ToInt32(args[2]) == 111 && DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out date)
                    ? date.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) : text;
            }
        }
    }
}
