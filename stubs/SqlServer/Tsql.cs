// Part of the stand-in for Microsoft SQL Server (Server.cs): turns the T-SQL that the suite sends into SQLite.
// Translated: [db].dbo.[t] three-part names (the other database's file is attached under its name), dbo.,
// sys.objects / sysobjects and sys.databases, nvarchar(max), text columns compare without case (as the default
// SQL Server collation does), ALTER TABLE ... ADD without COLUMN, SELECT TOP n, and date values kept as text
// 'yyyy-MM-dd HH:mm:ss'. ALTER TABLE ... ALTER COLUMN is accepted and changes nothing (SQLite keeps no column
// types to change). CREATE DATABASE and USE are handled by the session.
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    static class Tsql
    {
        const RegexOptions I = RegexOptions.IgnoreCase;
        const string Name = @"(?:\[[^\]]+\]|[\w-]+)";

        public static string Bracket(string name) => "[" + name.Replace("]", "]]") + "]";
        public static string Unbracket(string name) => name.StartsWith("[") ? name.Substring(1, name.Length - 2).Replace("]]", "]") : name;
        public static string DateText(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss");

        // Splits a batch at the semicolons that stand outside quotes and brackets.
        public static List<string> Split(string sql)
        {
            var list = new List<string>();
            int start = 0;
            for (int i = 0; i <= sql.Length; i++)
            {
                if (i < sql.Length && sql[i] != ';') { i = SkipQuoted(sql, i); continue; }
                string s = sql.Substring(start, i - start);
                if (s.Trim().Length > 0) list.Add(s);
                start = i + 1;
            }
            return list;
        }

        // Index of the last character of the quoted part that starts at i ('...', [...], "..."), else i.
        static int SkipQuoted(string sql, int i)
        {
            char open = sql[i];
            char close = open == '[' ? ']' : open;
            if (open != '\'' && open != '[' && open != '"') return i;
            for (int j = i + 1; j < sql.Length; j++)
                if (sql[j] == close)
                {
                    if (j + 1 < sql.Length && sql[j + 1] == close) j++;
                    else return j;
                }
            return sql.Length - 1;
        }

        // Applies map to the parts of sql that are not string literals.
        static string OutsideStrings(string sql, Func<string, string> map)
        {
            var sb = new StringBuilder();
            int start = 0;
            for (int i = 0; i < sql.Length; i++)
            {
                int end = SkipQuoted(sql, i);
                if (sql[i] == '\'')
                {
                    sb.Append(map(sql.Substring(start, i - start))).Append(sql, i, end - i + 1);
                    start = end + 1;
                }
                i = end;
            }
            return sb.Append(map(sql.Substring(start))).ToString();
        }

        // The SQLite text of one statement, or null when the statement has nothing to do here.
        public static string ToSqlite(string statement, Func<string, string> schemaOf)
        {
            if (Regex.IsMatch(statement, @"^\s*alter\s+table\s+" + Name + @"\s+alter\s+column\b", I)) return null;
            bool definition = Regex.IsMatch(statement, @"^\s*(create|alter)\s+table\b", I);
            string sql = OutsideStrings(statement, code =>
            {
                code = Regex.Replace(code, @"(" + Name + @")\s*\.\s*(?:\[?dbo\]?)?\s*\.\s*(?=[\[\w])", m => schemaOf(Unbracket(m.Groups[1].Value)) + ".", I);
                code = Regex.Replace(code, @"(?<![\w\].])\[?dbo\]?\s*\.", "", I);
                code = Regex.Replace(code, @"\bsys\s*\.\s*objects\b|\bsysobjects\b", "temp.sys_objects", I);
                code = Regex.Replace(code, @"\bsys\s*\.\s*databases\b", "temp.sys_databases", I);
                code = Regex.Replace(code, @"\(\s*max\s*\)", "", I);
                if (definition)
                {
                    code = Regex.Replace(code, @"^(\s*alter\s+table\s+" + Name + @"\s+add)\s+(?!column\b)", "$1 COLUMN ", I);
                    code = Regex.Replace(code, @"\b(n?varchar|n?char)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", I);
                }
                return code;
            });
            var top = Regex.Match(sql, @"^(\s*select\s+(?:distinct\s+)?)top\s*\(?\s*(\d+)\s*\)?\s*", I);
            if (top.Success) sql = top.Groups[1].Value + sql.Substring(top.Length) + " LIMIT " + top.Groups[2].Value;
            return sql;
        }

        // SQL Server's number and wording for the SQLite errors that the suite can meet.
        public static (int, string) Message(SqliteException e)
        {
            var m = Regex.Match(e.Message, @"^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline);
            string text = m.Success ? m.Groups[1].Value : e.Message;
            var known = new (string, int, string)[]
            {
                (@"^no such table: (?:\w+\.)?(.+)$", 208, "Invalid object name '{0}'."),
                (@"^no such column: (.+)$", 207, "Invalid column name '{0}'."),
                (@"^table (.+) already exists$", 2714, "There is already an object named '{0}' in the database."),
                (@"^near ""(.*)"": syntax error$", 102, "Incorrect syntax near '{0}'."),
                (@"^duplicate column name: (.+)$", 2705, "Column names in each table must be unique. Column name '{0}' is specified more than once."),
                (@"^table (.+) has \d+ columns but \d+ values were supplied$", 213, "Column name or number of supplied values does not match table definition."),
            };
            foreach (var (pattern, number, format) in known)
            {
                var k = Regex.Match(text, pattern);
                if (k.Success) return (number, string.Format(format, k.Groups[1].Value.Trim('[', ']', '"')));
            }
            return (50000, text);
        }
    }
}
