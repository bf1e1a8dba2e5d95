// Part of the SQL Server stand-in (see SqlServer.cs): runs the T-SQL that 004, 005 and 006 send on
// SQLite. Only those forms: [brackets], N'...', TOP n, dbo./master.. prefixes, IF [NOT] EXISTS ...
// [ELSE ...], BEGIN ... END, EXECUTE sp_executesql N'...', CREATE DATABASE, CREATE TABLE with
// IDENTITY/COLLATE/ON [PRIMARY], ALTER TABLE ADD / ALTER COLUMN, sysdatabases, sysobjects,
// syscolumns and object_id. What SQLite has no equivalent for (ALTER COLUMN, constraints added
// later, procedures, SET options) passes without effect.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    /// <summary>
    /// Runs each batch by tokenizing it, splitting it into statements, stepping through
    /// IF/ELSE/BEGIN blocks and rewriting each statement for SQLite. The results go out as TDS
    /// tokens, and Column picks each result column's TDS type from its declared SQLite type and its
    /// values.
    /// </summary>
    internal sealed class Tok
    {
        internal char Kind; // w word, i quoted identifier, s string literal (Text as written, quotes doubled), n number, p punctuation
        internal string Text;
        internal string Upper => Kind == 'w' || Kind == 'i' ? Text.ToUpperInvariant() : Text;
        internal bool Is(string word) => Kind == 'w' && Text.Equals(word, StringComparison.OrdinalIgnoreCase);
        internal Tok(char kind, string text) { Kind = kind; Text = text; }
    }

    internal sealed class TSql
    {
        private readonly SqliteConnection Db;
        private bool FmtOnly;

        internal TSql(SqliteConnection db, string name)
        {
            Db = db;
            // SQL Server's *_CI_* collations ignore case beyond ASCII too; SQLite's NOCASE is replaced to do the same.
            db.CreateCollation("NOCASE", (a, b) => string.Compare(a, b, CultureInfo.InvariantCulture, CompareOptions.IgnoreCase));
            db.CreateFunction("getdate", () => TdsValue.Stamp(DateTime.Now));
            db.CreateFunction("len", (string value) => value?.TrimEnd(' ').Length, true);
            // The id is the lower-cased last part of the name, and it comes back even when no such
            // object exists. SQL Server returns an int id, or NULL for an unknown object.
            db.CreateFunction("object_id", (string value) => value == null ? null : ObjectName(value), true);
            if (!name.Equals("master", StringComparison.OrdinalIgnoreCase))
            {
                Exec("ATTACH DATABASE @file AS mastercat", ("@file", Catalog.FileOf("master")));
                Exec("CREATE TEMP VIEW sysdatabases AS SELECT name, dbid, crdate FROM mastercat.sysdatabases");
            }
            Exec("CREATE TEMP VIEW sysobjects AS SELECT lower(name) AS id, name, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS xtype, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS type FROM main.sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%'");
            Exec("CREATE TEMP VIEW syscolumns AS SELECT lower(m.name) AS id, c.name COLLATE NOCASE AS name, c.cid + 1 AS colid FROM main.sqlite_master m JOIN pragma_table_info(m.name, 'main') c WHERE m.type IN ('table', 'view')");
        }

        /// <summary>object_id(N'[dbo].[T]') gives the id that sysobjects and syscolumns show: the lower-case table name.</summary>
        private static string ObjectName(string value)
        {
            var parts = Tokenize(value).Where(t => t.Kind == 'w' || t.Kind == 'i').ToList();
            return parts.Count == 0 ? value.ToLowerInvariant() : parts[^1].Text.ToLowerInvariant();
        }

        private void Exec(string sql, params (string Name, object Value)[] parameters)
        {
            using SqliteCommand command = Db.CreateCommand();
            command.CommandText = sql;
            foreach (var (name, value) in parameters) command.Parameters.AddWithValue(name, value);
            command.ExecuteNonQuery();
        }

        // ---- running a batch ----

        private Tokens Out;
        private int DoneToken;
        private Dictionary<string, object> Parameters;

        internal Tokens RunBatch(string text, Dictionary<string, object> parameters, bool rpc)
        {
            Out = new Tokens();
            DoneToken = rpc ? 0xFF : 0xFD;
            Parameters = parameters;
            int final = rpc ? 0xFE : 0xFD;
            try
            {
                lock (Program.Gate) RunText(text);
                if (rpc) { Out.Byte(0x79); Out.Int(0); }
                Out.Done(final, 0, 0, 0);
            }
            catch (Exception e)
            {
                Out.Error(Map(e));
                Out.Done(final, 2, 0, 0);
            }
            return Out;
        }

        private void RunText(string text)
        {
            List<List<Tok>> statements = Split(Tokenize(text));
            // A procedure, function or trigger is a whole batch whose body SQLite cannot run.
            if (statements.Count > 0 && statements[0].Count > 1 && (statements[0][0].Is("CREATE") || statements[0][0].Is("ALTER"))
                && new[] { "PROCEDURE", "PROC", "FUNCTION", "TRIGGER" }.Contains(statements[0][1].Upper))
            {
                // The procedure, function or trigger is not created at all, yet the batch reports
                // success; SQL Server would store it so it could be called later.
                Out.Done(DoneToken, 1, 0, 0);
                return;
            }
            for (int i = 0; i < statements.Count;) Run(statements, ref i, true);
        }

        /// <summary>Runs (or, when run is false, only steps over) one statement with its IF/ELSE/BEGIN parts.</summary>
        private void Run(List<List<Tok>> statements, ref int i, bool run)
        {
            List<Tok> statement = statements[i++];
            if (statement[0].Is("IF"))
            {
                bool condition = run && Scalar("SELECT CASE WHEN " + Translate(statement.Skip(1).ToList()) + " THEN 1 ELSE 0 END") == 1;
                if (i < statements.Count) Run(statements, ref i, run && condition);
                if (i < statements.Count && statements[i][0].Is("ELSE"))
                {
                    i++;
                    if (i < statements.Count) Run(statements, ref i, run && !condition);
                }
            }
            else if (statement.Count == 1 && statement[0].Is("BEGIN"))
            {
                while (i < statements.Count && !statements[i][0].Is("END")) Run(statements, ref i, run);
                i++;
            }
            else if (run) RunStatement(statement);
        }

        private long Scalar(string sql)
        {
            using SqliteCommand command = Command(sql);
            return Convert.ToInt64(command.ExecuteScalar());
        }

        private SqliteCommand Command(string sql)
        {
            SqliteCommand command = Db.CreateCommand();
            command.CommandText = sql;
            foreach (var parameter in Parameters)
                command.Parameters.AddWithValue(parameter.Key.StartsWith("@") ? parameter.Key : "@" + parameter.Key, parameter.Value ?? DBNull.Value);
            return command;
        }

        private void RunStatement(List<Tok> s)
        {
            string first = s[0].Upper, second = s.Count > 1 ? s[1].Upper : "";
            if (first == "EXEC" || first == "EXECUTE")
            {
                if (second != "SP_EXECUTESQL" || s.Count < 3 || s[2].Kind != 's')
                    throw new SqlError(2812, "Could not find stored procedure '" + (s.Count > 1 ? s[1].Text : "") + "'.");
                // The parameter definitions and values that follow the string are ignored; the
                // inner batch binds the outer batch's parameters instead, unlike SQL Server's
                // sp_executesql.
                RunText(s[2].Text.Replace("''", "'"));
                return;
            }
            if (first == "CREATE" && second == "DATABASE")
            {
                if (s.Count < 3) throw new SqlError(102, "Incorrect syntax near 'DATABASE'.");
                Catalog.Create(s[2].Text);
                Out.Done(DoneToken, 1, 0, 0);
                return;
            }
            if (first == "SET" || first == "PRINT" || first == "USE" || first == "GO")
            {
                // USE does not switch databases, PRINT sends no message, and every SET option
                // other than FMTONLY has no effect. In SQL Server, each of these changes the
                // session or sends an INFO token.
                if (second == "FMTONLY") FmtOnly = s.Count > 2 && s[2].Is("ON");
                Out.Done(DoneToken, 1, 0, 0);
                return;
            }
            if (first == "ALTER" && second == "TABLE")
            {
                foreach (string sql in AlterTable(s)) NonQuery(sql, false);
                Out.Done(DoneToken, 1, 0, 0);
                return;
            }
            string text = Translate(s);
            if (first == "SELECT" || first == "WITH") Select(text);
            else NonQuery(text, first == "INSERT" || first == "UPDATE" || first == "DELETE");
        }

        private void NonQuery(string sql, bool counted)
        {
            if (FmtOnly) { Out.Done(DoneToken, 1, 0, 0); return; }
            using SqliteCommand command = Command(sql);
            int rows = command.ExecuteNonQuery();
            if (counted) Out.Done(DoneToken, 0x11, 0xC3, rows);
            else Out.Done(DoneToken, 1, 0, 0);
        }

        /// <summary>SQL Server has ALTER TABLE ... ADD a, b; SQLite adds one column at a time and has no ALTER COLUMN or added constraints.</summary>
        private static List<string> AlterTable(List<Tok> s)
        {
            var result = new List<string>();
            int at = 2;
            while (at < s.Count && !(s[at].Kind == 'w' && new[] { "ADD", "ALTER", "DROP", "WITH", "CHECK", "NOCHECK" }.Contains(s[at].Upper))) at++;
            List<Tok> table = s.GetRange(2, at - 2);
            if (at < s.Count && s[at].Is("WITH")) at += 2;
            if (at >= s.Count) return result;
            string action = s[at].Upper, next = at + 1 < s.Count ? s[at + 1].Upper : "";
            if (action == "DROP" && next != "CONSTRAINT") result.Add(Translate(s));
            if (action != "ADD" || new[] { "CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "DEFAULT", "CHECK" }.Contains(next)) return result;
            int depth = 0, start = at + 1;
            for (int i = at + 1; i <= s.Count; i++)
            {
                if (i < s.Count && s[i].Text == "(" && s[i].Kind == 'p') depth++;
                if (i < s.Count && s[i].Text == ")" && s[i].Kind == 'p') depth--;
                if (i < s.Count && !(depth == 0 && s[i].Kind == 'p' && s[i].Text == ",")) continue;
                List<Tok> column = s.GetRange(start, i - start);
                // An added IDENTITY column gets no generated numbers here, unlike SQL Server.
                RemoveIdentity(column);
                // Without a DEFAULT, a NOT NULL added column is made nullable. SQL Server keeps it
                // NOT NULL and refuses the change on a table that has rows.
                if (!column.Any(t => t.Is("DEFAULT")))
                    for (int j = column.Count - 2; j >= 0; j--)
                        if (column[j].Is("NOT") && column[j + 1].Is("NULL")) column.RemoveRange(j, 2);
                var statement = new List<Tok> { new Tok('w', "ALTER"), new Tok('w', "TABLE") };
                statement.AddRange(table);
                statement.Add(new Tok('w', "ADD"));
                statement.Add(new Tok('w', "COLUMN"));
                statement.AddRange(column);
                result.Add(Translate(statement));
                start = i + 1;
            }
            return result;
        }

        private static void RemoveIdentity(List<Tok> column)
        {
            int at = column.FindIndex(t => t.Is("IDENTITY"));
            if (at < 0) return;
            int end = at + 1;
            if (end < column.Count && column[end].Text == "(") end = Close(column, end) + 1;
            column.RemoveRange(at, end - at);
        }

        /// <summary>Runs a SELECT and sends COLMETADATA, the rows and DONE with the row count.</summary>
        private void Select(string sql)
        {
            using SqliteCommand command = Command(sql);
            using SqliteDataReader reader = command.ExecuteReader();
            int count = reader.FieldCount;
            var names = new string[count];
            var declared = new string[count];
            // The reader cuts "(p, s)" off declared types; the statement itself keeps them.
            SQLitePCL.raw.sqlite3_prepare_v2(Db.Handle, sql, out SQLitePCL.sqlite3_stmt statement);
            using (statement)
                for (int c = 0; c < count; c++)
                {
                    names[c] = reader.GetName(c);
                    declared[c] = SQLitePCL.raw.sqlite3_column_decltype(statement, c).utf8_to_string();
                }
            var rows = new List<object[]>();
            while (!FmtOnly && reader.Read())
            {
                var row = new object[count];
                for (int c = 0; c < count; c++) row[c] = reader.IsDBNull(c) ? null : reader.GetValue(c);
                rows.Add(row);
            }
            if (rows.Count == 0 && declared.Contains(null)) Computed(sql, declared);
            var kinds = new Column[count];
            for (int c = 0; c < count; c++) kinds[c] = Column.For(declared[c], rows.Select(r => r[c]).ToList());

            Out.Byte(0x81);
            Out.UShort(count);
            for (int c = 0; c < count; c++)
            {
                Out.Int(0);
                Out.UShort(0x0009);
                kinds[c].WriteType(Out);
                Out.BVarChar(names[c]);
            }
            foreach (object[] row in rows)
            {
                Out.Byte(0xD1);
                for (int c = 0; c < count; c++) kinds[c].WriteValue(Out, row[c]);
            }
            Out.Done(DoneToken, 0x11, 0xC1, rows.Count);
        }

        /// <summary>
        /// With no rows to go by (a shape read such as WHERE 0=1), fills in the types of the computed columns,
        /// which SQLite declares none for: int for COUNT, else the declared type of the first column its
        /// expression names, as SUM(balance) is numeric like balance.
        /// </summary>
        private void Computed(string sql, string[] declared)
        {
            List<Tok> t = Tokenize(sql);
            int from = -1, depth = 0, start = t.Count > 1 && t[1].Is("DISTINCT") ? 2 : 1;
            var items = new List<List<Tok>>();
            for (int i = start; i < t.Count && from < 0; i++)
            {
                if (IsP(t, i, "(")) depth++;
                if (IsP(t, i, ")")) depth--;
                if (depth > 0 || !IsP(t, i, ",") && !t[i].Is("FROM")) continue;
                items.Add(t.GetRange(start, i - start));
                start = i + 1;
                if (t[i].Is("FROM")) from = i;
            }
            if (from < 0) return;
            string rest = " " + Render(t.GetRange(from, t.Count - from));
            for (int c = 0; c < declared.Length && c < items.Count; c++)
            {
                List<Tok> item = items[c];
                if (declared[c] == null && item.Count > 0 && item[0].Is("COUNT")) declared[c] = "int";
                for (int i = 0; i < item.Count && declared[c] == null && !item[i].Is("AS"); i++)
                {
                    if (item[i].Kind != 'w' && item[i].Kind != 'i' || IsP(item, i + 1, "(") || IsP(item, i + 1, ".")) continue;
                    string column = Render(item.GetRange(IsP(item, i - 1, ".") ? i - 2 : i, IsP(item, i - 1, ".") ? 3 : 1));
                    bool prepared = SQLitePCL.raw.sqlite3_prepare_v2(Db.Handle, "SELECT " + column + rest, out SQLitePCL.sqlite3_stmt statement) == 0;
                    using (statement)
                        declared[c] = prepared ? SQLitePCL.raw.sqlite3_column_decltype(statement, 0).utf8_to_string() : null;
                }
            }
        }

        /// <summary>SQLite's errors as the SQL Server errors (number and text) that the clients look for.</summary>
        private static SqlError Map(Exception e)
        {
            if (e is SqlError error) return error;
            string m = e.Message;
            const string unbound = "Must add values for the following parameters: ";
            if (m.StartsWith(unbound)) return new SqlError(137, "Must declare the scalar variable \"" + m.Substring(unbound.Length).Split(',')[0].Trim() + "\".", 15);
            int a = m.IndexOf('\''), b = m.LastIndexOf('\'');
            if (a >= 0 && b > a) m = m.Substring(a + 1, b - a - 1);
            string tail = m.Substring(m.IndexOf(':') + 1).Trim();
            if (m.StartsWith("no such table:")) return new SqlError(208, "Invalid object name '" + tail + "'.");
            if (m.StartsWith("no such column:")) return new SqlError(207, "Invalid column name '" + tail + "'.");
            if (m.StartsWith("no such function:")) return new SqlError(195, "'" + tail + "' is not a recognized built-in function name.");
            if (m.EndsWith("syntax error") && m.StartsWith("near \"")) return new SqlError(102, "Incorrect syntax near '" + m.Substring(6, m.IndexOf("\":") - 6) + "'.");
            if (m.StartsWith("UNIQUE constraint failed:"))
                return new SqlError(2601, "Cannot insert duplicate key row in object 'dbo." + tail.Split('.')[0] + "' with unique index on '" + tail + "'.", 14);
            if (m.StartsWith("NOT NULL constraint failed:"))
                return new SqlError(515, "Cannot insert the value NULL into column '" + tail + "'; column does not allow nulls. INSERT fails.");
            if (m.StartsWith("table ") && m.EndsWith(" already exists"))
                return new SqlError(2714, "There is already an object named '" + m.Substring(6, m.Length - 21).Trim('"') + "' in the database.");
            if (m.StartsWith("index ") && m.EndsWith(" already exists"))
                return new SqlError(1913, "The operation failed because an index or statistics with name '" + m.Substring(6, m.Length - 21).Trim('"') + "' already exists.");
            if (m.StartsWith("duplicate column name:"))
                return new SqlError(2705, "Column names in each table must be unique. Column name '" + tail + "' is specified more than once.");
            // Any SQLite error not matched above goes out with number 50000 and SQLite's own text,
            // not the number SQL Server would give.
            return new SqlError(50000, m);
        }

        // ---- tokens and translation ----

        internal static List<Tok> Tokenize(string sql)
        {
            var tokens = new List<Tok>();
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-') { while (i < sql.Length && sql[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
                {
                    int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    i = end < 0 ? sql.Length : end + 2;
                    continue;
                }
                if ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'' || c == '[' || c == '"')
                {
                    char close = c == '[' ? ']' : c;
                    var text = new StringBuilder();
                    int j = i + 1;
                    while (j < sql.Length)
                    {
                        if (sql[j] == close && j + 1 < sql.Length && sql[j + 1] == close)
                        {
                            text.Append(c == '\'' ? "''" : close.ToString());
                            j += 2;
                            continue;
                        }
                        if (sql[j] == close) break;
                        text.Append(sql[j++]);
                    }
                    if (j >= sql.Length) throw new SqlError(105, "Unclosed quotation mark after the character string '" + text + "'.", 15);
                    tokens.Add(new Tok(c == '\'' ? 's' : 'i', text.ToString()));
                    i = j + 1;
                    continue;
                }
                int k = i;
                if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    while (k < sql.Length && (char.IsLetterOrDigit(sql[k]) || "_@#$".IndexOf(sql[k]) >= 0)) k++;
                    tokens.Add(new Tok('w', sql.Substring(i, k - i)));
                }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < sql.Length && char.IsDigit(sql[i + 1])))
                {
                    while (k < sql.Length && (char.IsLetterOrDigit(sql[k]) || sql[k] == '.')) k++;
                    tokens.Add(new Tok('n', sql.Substring(i, k - i)));
                }
                else
                {
                    k = i + 1;
                    if (k < sql.Length && new[] { "<>", "<=", ">=", "!=", "!<", "!>", "||" }.Contains(sql.Substring(i, 2))) k++;
                    tokens.Add(new Tok('p', sql.Substring(i, k - i)));
                }
                i = k;
            }
            return tokens;
        }

        private static readonly string[] Starts = { "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "IF", "EXEC", "EXECUTE", "SET", "PRINT", "USE" };

        /// <summary>Cuts a batch into statements: at ';' and where a statement keyword starts a new one (T-SQL needs no ';').</summary>
        internal static List<List<Tok>> Split(List<Tok> tokens)
        {
            var statements = new List<List<Tok>>();
            var current = new List<Tok>();
            int depth = 0, cases = 0;
            for (int i = 0; i < tokens.Count; i++)
            {
                Tok t = tokens[i];
                if (t.Kind == 'p' && t.Text == ";" && depth == 0)
                {
                    if (current.Count > 0) statements.Add(current);
                    current = new List<Tok>();
                    continue;
                }
                if (t.Kind == 'p' && t.Text == "(") depth++;
                if (t.Kind == 'p' && t.Text == ")") depth--;
                bool split = false, alone = false;
                if (t.Kind == 'w')
                {
                    string u = t.Upper, previous = i > 0 ? tokens[i - 1].Upper : "", next = i + 1 < tokens.Count ? tokens[i + 1].Upper : "";
                    string head = current.Count > 0 ? current[0].Upper : "";
                    if (u == "CASE") cases++;
                    else if (u == "END" && cases > 0) cases--;
                    else if (depth == 0 && (u == "END" || u == "ELSE" && cases == 0)) split = alone = true;
                    else if (depth == 0 && u == "BEGIN") { split = true; alone = next != "TRAN" && next != "TRANSACTION"; }
                    else if (depth == 0 && Starts.Contains(u))
                    {
                        split = true;
                        if (u == "SELECT" && (new[] { "UNION", "ALL", "EXCEPT", "INTERSECT", "AS" }.Contains(previous) || head == "INSERT" && !current.Any(x => x.Is("VALUES")))) split = false;
                        if ((u == "UPDATE" || u == "DELETE" || u == "INSERT") && new[] { "ON", "FOR", "OF", "," }.Contains(previous)) split = false;
                        if (u == "SET" && (head == "UPDATE" || previous == "DELETE" || previous == "UPDATE")) split = false;
                        if ((u == "ALTER" || u == "DROP") && (next == "COLUMN" || next == "CONSTRAINT" || head == "ALTER" && u == "DROP")) split = false;
                        if (u == "IF" && new[] { "TABLE", "INDEX", "VIEW" }.Contains(previous)) split = false;
                    }
                }
                if (split && current.Count > 0)
                {
                    statements.Add(current);
                    current = new List<Tok>();
                }
                current.Add(t);
                if (alone)
                {
                    statements.Add(current);
                    current = new List<Tok>();
                }
            }
            if (current.Count > 0) statements.Add(current);
            return statements;
        }

        /// <summary>Index of the ")" that closes the "(" at open.</summary>
        private static int Close(List<Tok> tokens, int open)
        {
            int depth = 0;
            for (int i = open; i < tokens.Count; i++)
            {
                if (tokens[i].Kind == 'p' && tokens[i].Text == "(") depth++;
                if (tokens[i].Kind == 'p' && tokens[i].Text == ")" && --depth == 0) return i;
            }
            throw new SqlError(102, "Incorrect syntax near '('.");
        }

        private static bool IsP(List<Tok> t, int i, string text) => i >= 0 && i < t.Count && t[i].Kind == 'p' && t[i].Text == text;

        /// <summary>Rewrites one T-SQL statement as SQLite SQL.</summary>
        internal static string Translate(List<Tok> input)
        {
            var t = new List<Tok>(input);
            if (t.Count > 2 && (t[0].Is("CREATE") && t[1].Is("TABLE") || t[0].Is("ALTER") && t.Any(x => x.Is("ADD"))))
                for (int i = 1; i < t.Count; i++)
                {
                    // Text columns without a COLLATE take the database's, which is case-insensitive.
                    if (!new[] { "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT", "SYSNAME" }.Contains(t[i].Upper) || t[i].Kind != 'w' || t[i - 1].Is("AS") || t[i - 1].Kind == 'p') continue;
                    int end = IsP(t, i + 1, "(") ? Close(t, i + 1) + 1 : i + 1;
                    if (end >= t.Count || !t[end].Is("COLLATE")) t.Insert(end, new Tok('w', "COLLATE NOCASE"));
                }
            for (int i = 0; i < t.Count; i++)
            {
                Tok x = t[i];
                string u = x.Kind == 'w' || x.Kind == 'i' ? x.Upper : "";
                // dbo. and master.. / master.dbo. prefixes: one database file, one schema.
                if ((u == "DBO" || u == "MASTER") && IsP(t, i + 1, ".")) { t.RemoveRange(i, IsP(t, i + 2, ".") ? 3 : 2); i--; continue; }
                if (x.Kind == 'w' && (u == "CLUSTERED" || u == "NONCLUSTERED" || u == "ROWGUIDCOL")) { t.RemoveAt(i--); continue; }
                if (x.Kind == 'w' && u == "NOT" && i + 2 < t.Count && t[i + 1].Is("FOR") && t[i + 2].Is("REPLICATION")) { t.RemoveRange(i--, 3); continue; }
                if (x.Kind == 'w' && (u == "ON" || u == "TEXTIMAGE_ON") && i + 1 < t.Count && t[i + 1].Upper == "PRIMARY" && !(i + 2 < t.Count && t[i + 2].Is("KEY"))) { t.RemoveRange(i--, 2); continue; }
                if (x.Kind == 'w' && u == "WITH" && i + 1 < t.Count && (t[i + 1].Is("NOCHECK") || t[i + 1].Is("CHECK"))) { t.RemoveRange(i--, 2); continue; }
                if (x.Kind == 'w' && u == "WITH" && IsP(t, i + 1, "(") && t.Count > 1 && (t[1].Is("TABLE") || t.Any(y => y.Is("INDEX")))) { t.RemoveRange(i, Close(t, i + 1) - i + 1); i--; continue; }
                if (x.Kind == 'w' && u == "ISNULL" && IsP(t, i + 1, "(")) { t[i] = new Tok('w', "ifnull"); continue; }
                if (IsP(t, i, "(") && i + 2 < t.Count && t[i + 1].Is("MAX") && IsP(t, i + 2, ")")) { t.RemoveRange(i--, 3); continue; }
                if (x.Kind == 'w' && u == "COLLATE" && i + 1 < t.Count)
                {
                    bool caseless = t[i + 1].Upper.Contains("_CI");
                    t.RemoveRange(i, 2);
                    if (caseless) t.Insert(i, new Tok('w', "COLLATE NOCASE"));
                    else i--;
                    continue;
                }
                if (x.Kind == 'w' && u == "TOP" && i > 0 && (t[i - 1].Is("SELECT") || t[i - 1].Is("DISTINCT") || t[i - 1].Is("ALL")) && i + 1 < t.Count)
                {
                    int end = IsP(t, i + 1, "(") ? Close(t, i + 1) + 1 : i + 2;
                    List<Tok> count = t.GetRange(i + 1, end - i - 1);
                    // TOP n PERCENT is dropped, not limited, so every row comes back; SQL Server
                    // returns only that share.
                    bool percent = end < t.Count && t[end].Is("PERCENT");
                    if (percent) end++;
                    // WITH TIES is dropped, so rows tied with the last one are cut at exactly n,
                    // where SQL Server would include them.
                    if (end + 1 < t.Count && t[end].Is("WITH") && t[end + 1].Is("TIES")) end += 2;
                    t.RemoveRange(i, end - i);
                    if (!percent)
                    {
                        int at = i, depth = 0;
                        for (; at < t.Count; at++)
                        {
                            if (IsP(t, at, "(")) depth++;
                            if (IsP(t, at, ")") && depth-- == 0) break;
                            if (depth == 0 && (t[at].Is("UNION") || t[at].Is("EXCEPT") || t[at].Is("INTERSECT"))) break;
                        }
                        count.Insert(0, new Tok('w', "LIMIT"));
                        t.InsertRange(at, count);
                    }
                    i--;
                    continue;
                }
            }
            if (t.Count > 2 && t[0].Is("CREATE") && t[1].Is("TABLE")) Identity(t);
            return Render(t);
        }

        /// <summary>An IDENTITY column becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT; another primary key then goes.</summary>
        private static void Identity(List<Tok> t)
        {
            int at = t.FindIndex(x => x.Is("IDENTITY"));
            if (at < 1) return;
            // Seed and increment are ignored: AUTOINCREMENT numbers from 1 by 1, whatever
            // IDENTITY(seed, step) says. The column also becomes INTEGER, whatever its declared
            // integer type.
            int end = IsP(t, at + 1, "(") ? Close(t, at + 1) + 1 : at + 1;
            int type = at - 1;
            if (IsP(t, type, ")")) { while (!IsP(t, type, "(")) type--; type--; }
            var key = new Tok('w', "INTEGER PRIMARY KEY AUTOINCREMENT");
            t.RemoveRange(type, end - type);
            t.Insert(type, key);
            for (int i = 0; i + 1 < t.Count; i++)
            {
                if (!t[i].Is("PRIMARY") || !t[i + 1].Is("KEY")) continue;
                int start = i >= 2 && t[i - 2].Is("CONSTRAINT") ? i - 2 : i, stop = i + 2;
                if (IsP(t, stop, "("))
                {
                    stop = Close(t, stop) + 1;
                    if (IsP(t, start - 1, ",")) start--;
                }
                t.RemoveRange(start, stop - start);
                i = start - 1;
            }
        }

        private static string Render(List<Tok> tokens)
        {
            var sql = new StringBuilder();
            foreach (Tok t in tokens)
            {
                if (sql.Length > 0) sql.Append(' ');
                if (t.Kind == 'i') sql.Append('"').Append(t.Text.Replace("\"", "\"\"")).Append('"');
                else if (t.Kind == 's') sql.Append('\'').Append(t.Text).Append('\'');
                else sql.Append(t.Text);
            }
            return sql.ToString();
        }
    }

    /// <summary>The TDS type of a result column, chosen from the SQLite declared type and checked against the values.</summary>
    internal sealed class Column
    {
        private char Kind; // i int, b bigint, t bit, f float, n decimal/numeric, m money, d datetime, s nvarchar, x varbinary
        private bool Max;
        private int Token = 0x6A, Precision = 18, Scale;

        internal static Column For(string declared, List<object> values)
        {
            string d = (declared ?? "").ToLowerInvariant();
            char kind = d.Contains("bigint") ? 'b' : d.Contains("int") ? 'i' : d == "bit" ? 't'
                : d.Contains("real") || d.Contains("floa") || d.Contains("doub") ? 'f' : d.Contains("money") ? 'm' : d.Contains("dec") || d.Contains("num") ? 'n'
                : d.Contains("date") || d.Contains("time") ? 'd'
                : d.Contains("bin") || d.Contains("image") || d.Contains("blob") ? 'x' : d.Length > 0 ? 's' : '?';
            if (kind == '?' || !values.All(v => v == null || Fits(kind, v)))
            {
                var present = values.Where(v => v != null).ToList();
                kind = present.Count == 0 ? 's'
                    : present.All(v => v is long) ? 'b'
                    : present.All(v => v is long || v is double) ? 'f'
                    : present.All(v => v is byte[]) ? 'x' : 's';
                if (kind == 'b' && present.All(v => Fits('i', v))) kind = 'i';
            }
            var column = new Column { Kind = kind };
            if (kind == 'n')
            {
                // decimal(p, s) / numeric(p, s) as declared; SQL Server's default is (18, 0).
                var size = System.Text.RegularExpressions.Regex.Match(d, @"\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)");
                if (size.Success) column.Precision = Math.Min(38, int.Parse(size.Groups[1].Value));
                if (size.Groups[2].Success) column.Scale = Math.Min(column.Precision, int.Parse(size.Groups[2].Value));
                if (d.Contains("num")) column.Token = 0x6C;
            }
            column.Max = values.Any(v => v != null && (kind == 's' && Text(v).Length > 4000 || kind == 'x' && ((byte[])v).Length > 8000));
            return column;
        }

        private static bool Fits(char kind, object v) => kind switch
        {
            'i' => v is long l && l >= int.MinValue && l <= int.MaxValue,
            'b' or 't' => v is long,
            'f' or 'n' or 'm' => v is long || v is double,
            'd' => v is string s && DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out _),
            'x' => v is byte[],
            _ => true,
        };

        private static string Text(object v) => v is byte[] b ? Convert.ToHexString(b) : Convert.ToString(v, CultureInfo.InvariantCulture);

        internal void WriteType(Tokens o)
        {
            switch (Kind)
            {
                case 'i': o.Byte(0x26); o.Byte(4); break;
                case 'b': o.Byte(0x26); o.Byte(8); break;
                case 't': o.Byte(0x68); o.Byte(1); break;
                case 'f': o.Byte(0x6D); o.Byte(8); break;
                case 'n': o.Byte(Token); o.Byte(17); o.Byte(Precision); o.Byte(Scale); break;
                case 'm': o.Byte(0x6E); o.Byte(8); break;
                // Every date or time declared type is sent as datetime, while SQL Server sends
                // date, time and datetime2 columns as their own types.
                case 'd': o.Byte(0x6F); o.Byte(8); break;
                case 'x': o.Byte(0xA5); o.UShort(Max ? 0xFFFF : 8000); break;
                // Every text column, char and varchar included, goes out as nvarchar(4000) or
                // nvarchar(max), not as the declared type and length that SQL Server would report.
                default: o.Byte(0xE7); o.UShort(Max ? 0xFFFF : 8000); o.Bytes(Tokens.Collation); break;
            }
        }

        internal void WriteValue(Tokens o, object v)
        {
            if (Kind == 's' || Kind == 'x')
            {
                byte[] bytes = v == null ? null : Kind == 'x' ? (byte[])v : Encoding.Unicode.GetBytes(Text(v));
                if (Max)
                {
                    if (bytes == null) { o.Long(-1); return; }
                    o.Long(bytes.Length);
                    if (bytes.Length > 0) { o.Int(bytes.Length); o.Bytes(bytes); }
                    o.Int(0);
                    return;
                }
                o.UShort(bytes == null ? 0xFFFF : bytes.Length);
                if (bytes != null) o.Bytes(bytes);
                return;
            }
            if (v == null) { o.Byte(0); return; }
            switch (Kind)
            {
                case 'i': o.Byte(4); o.Int((int)(long)v); break;
                case 'b': o.Byte(8); o.Long((long)v); break;
                case 't': o.Byte(1); o.Byte((long)v != 0 ? 1 : 0); break;
                case 'f': o.Byte(8); o.Long(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v, CultureInfo.InvariantCulture))); break;
                case 'n':
                    decimal units = decimal.Truncate(Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), Scale, MidpointRounding.AwayFromZero) * (decimal)Math.Pow(10, Scale));
                    int[] bits = decimal.GetBits(units);
                    o.Byte(17); o.Byte(units < 0 ? 0 : 1); o.Int(bits[0]); o.Int(bits[1]); o.Int(bits[2]); o.Int(0);
                    break;
                case 'm':
                    long money = (long)Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture) * 10000);
                    o.Byte(8); o.Int((int)(money >> 32)); o.Int((int)money);
                    break;
                case 'd':
                    DateTime when = DateTime.Parse((string)v, CultureInfo.InvariantCulture, DateTimeStyles.None);
                    int days = (when.Date - new DateTime(1900, 1, 1)).Days;
                    long ticks = (long)Math.Round(when.TimeOfDay.TotalMilliseconds * 0.3);
                    if (ticks >= 25920000) { days++; ticks = 0; }
                    o.Byte(8); o.Int(days); o.Int((int)ticks);
                    break;
            }
        }
    }
}
