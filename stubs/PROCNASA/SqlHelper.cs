// Stand-in for the maker's data-access helper and for SQL Server, neither of which is to be had:
// it runs each T-SQL batch on a SQLite database (Mono.Data.Sqlite), after rewriting the T-SQL-only
// forms that its callers send. Connection strings are SQLite's ("Data Source=FILE"). Values given
// after the SQL are bound in order to @p0, @p1, ...
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace LORVAVEX.PROCNASA.DataAccess
{
    public static class SqlHelper
    {
        const RegexOptions Opts = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        static readonly string[] StatementStarts = { "DECLARE", "INSERT", "UPDATE", "DELETE", "DROP", "CREATE", "SELECT" };

        public static object ExecuteScalar(string commandText, string connectionString, params object[] values)
        {
            DataTable table = ExecuteDatatable(commandText, connectionString, values);
            return table.Rows.Count > 0 && table.Columns.Count > 0 ? table.Rows[0][0] : null;
        }

        public static int ExecuteNonQuery(string commandText, string connectionString, params object[] values)
        {
            int affected = 0;
            Run(commandText, connectionString, values, command => affected += command.ExecuteNonQuery());
            return affected;
        }

        public static DataTable ExecuteDatatable(string commandText, string connectionString, params object[] values)
        {
            DataTable result = new DataTable();
            Run(commandText, connectionString, values, command =>
            {
                if (!Regex.IsMatch(command.CommandText, @"^\s*SELECT\b", Opts))
                {
                    command.ExecuteNonQuery();
                    return;
                }
                result = new DataTable();
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    for (int i = 0; i < reader.FieldCount; i++)
                        result.Columns.Add(reader.GetName(i), typeof(object));
                    object[] row = new object[reader.FieldCount];
                    while (reader.Read())
                    {
                        reader.GetValues(row);
                        result.Rows.Add(row);
                    }
                }
            });
            return result;
        }

        static void Run(string commandText, string connectionString, object[] values, Action<SqliteCommand> each)
        {
            using (SqliteConnection connection = new SqliteConnection(connectionString))
            {
                connection.Open();
                foreach (string statement in ToSqlite(commandText))
                {
                    using (SqliteCommand command = new SqliteCommand(statement, connection))
                    {
                        for (int i = 0; i < values.Length; i++)
                            command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
                        each(command);
                    }
                }
            }
        }

        /// <summary>Rewrites a T-SQL batch into the SQLite statements that do the same work.</summary>
        public static List<string> ToSqlite(string batch)
        {
            string sql = Regex.Replace(batch, @"^\s*if\s+(.*)\s+select\s+(\w+)\s*;\s*else\s+select\s+(\w+)\s*;?\s*$", "SELECT CASE WHEN $1 THEN $2 ELSE $3 END", Opts);
            // FOR XML PATH in SQL Server writes characters such as '&' and '<' as XML entities,
            // but the group_concat that replaces it here joins the values unchanged.
            sql = Regex.Replace(sql, @"STUFF\(\(\s*SELECT\s+'([^']*)'\s*\+\s*(.+?)\s+FROM\s+(.+?)\s+FOR\s+XML\s+PATH\(''\)\s*\)\s*,\s*1\s*,\s*\d+\s*,\s*''\s*\)", "(SELECT group_concat($2, '$1') FROM $3)", Opts);
            sql = Regex.Replace(sql, @"\bSTRING_AGG\s*\(", "group_concat(", Opts);
            sql = Regex.Replace(sql, @"\bisnull\s*\(", "ifnull(", Opts);
            sql = Regex.Replace(sql, @"\[(\w+)\]", "$1");
            sql = Regex.Replace(sql, @"\(\s*max\s*\)", "", Opts);

            List<string> tableVariables = new List<string>();
            foreach (Match m in Regex.Matches(sql, @"\bDECLARE\s+@(\w+)\s+(AS\s+)?TABLE\b", Opts))
                tableVariables.Add(m.Groups[1].Value);

            List<string> statements = new List<string>();
            foreach (string part in Split(sql))
            {
                string statement = Regex.Replace(part, @"^DECLARE\s+@(\w+)\s+(AS\s+)?TABLE\b", "CREATE TEMP TABLE $1", Opts);
                // SELECT ... INTO always makes a temporary table here, one that ends when Run
                // closes the connection. In SQL Server it makes a permanent table unless the name
                // begins with '#'.
                statement = Regex.Replace(statement, @"^SELECT\s+(.*?)\s+INTO\s+([#@]?\w+)\s+FROM\b", "CREATE TEMP TABLE $2 AS SELECT $1 FROM", Opts);
                statement = Regex.Replace(statement, @"#(\w+)", "$1");
                foreach (string name in tableVariables)
                    statement = Regex.Replace(statement, "@" + name + @"\b", name, RegexOptions.IgnoreCase);
                statements.Add(statement);
            }
            return statements;
        }

        /// <summary>Splits a batch at ';' and at each top-level keyword that starts a statement.</summary>
        static List<string> Split(string sql)
        {
            List<string> statements = new List<string>();
            StringBuilder current = new StringBuilder();
            void Flush()
            {
                if (current.ToString().Trim().Length > 0) statements.Add(current.ToString().Trim());
                current.Clear();
            }

            int depth = 0;
            bool awaitingSelect = false;
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'')
                {
                    int end = sql.IndexOf('\'', i + 1);
                    while (end >= 0 && end + 1 < sql.Length && sql[end + 1] == '\'')
                        end = sql.IndexOf('\'', end + 2);
                    if (end < 0) end = sql.Length - 1;
                    current.Append(sql, i, end - i + 1);
                    i = end;
                    continue;
                }
                if (c == '(') depth++;
                if (c == ')') depth--;
                if (depth == 0 && c == ';')
                {
                    Flush();
                    continue;
                }
                if (depth == 0 && char.IsLetter(c) && (i == 0 || !(char.IsLetterOrDigit(sql[i - 1]) || sql[i - 1] == '_' || sql[i - 1] == '@' || sql[i - 1] == '#' || sql[i - 1] == '.')))
                {
                    int end = i;
                    while (end < sql.Length && (char.IsLetterOrDigit(sql[end]) || sql[end] == '_')) end++;
                    string word = sql.Substring(i, end - i).ToUpperInvariant();
                    if (word == "VALUES" || (word == "SELECT" && awaitingSelect))
                        awaitingSelect = false;
                    else if (Array.IndexOf(StatementStarts, word) >= 0)
                    {
                        Flush();
                        awaitingSelect = word == "INSERT";
                    }
                    current.Append(sql, i, end - i);
                    i = end - 1;
                    continue;
                }
                current.Append(c);
            }
            Flush();
            return statements;
        }
    }
}
