// Stand-in for SQL Server: the T-SQL the project sends, translated to SQLite (TOP, ISNULL, SELECT … INTO, #temp
// tables), and GETDATE() registered with SQLite. String literals and [names] are left as they are.
using System;
using System.Collections.Generic;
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
            s = Regex.Replace(s, @"\bISNULL\s*\(", "ifnull(", Options);
            s = Regex.Replace(s, @"^\s*SELECT\s+(?<columns>.*?)\s+INTO\s+(?<table>[^\s(]+)\s+(?<rest>FROM\b.*)$",
                m => "CREATE " + (m.Groups["table"].Value.StartsWith("[#") ? "TEMP " : "") + "TABLE " + m.Groups["table"].Value
                    + " AS SELECT " + m.Groups["columns"].Value + " " + m.Groups["rest"].Value, Options);
            s = JetSql.MoveTopToLimit(s);
            return Regex.Replace(s, "\u0001(\\d+)\u0001", m => literals[int.Parse(m.Groups[1].Value)]);
        }

        public static void Register()
        {
            if (_registered) return;
            _registered = true;
            SqliteFunction.RegisterFunction(typeof(GetDateFunction));
        }

        [SqliteFunction(Name = "getdate", Arguments = 0, FuncType = FunctionType.Scalar)]
        private class GetDateFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                return JetFunctions.ToSqlite(DateTime.Now);
            }
        }
    }
}
