// Stands in for SQL Server (stubs/SqlServer): runs a T-SQL batch on MariaDB. Only the T-SQL the project sends is
// translated: [brackets], @parameters, TOP n, dbo. / [dbo]., N'' literals, comments, IF [NOT] EXISTS (...) with
// BEGIN ... END [ELSE ...], sysobjects / object_id / OBJECTPROPERTY(.., 'IsUserTable'), IDENTITY, getdate(),
// app_name(), ON [PRIMARY], CREATE CLUSTERED INDEX, BEGIN TRAN[SACTION], several statements in one command.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn
{
    /// <summary>A lexical token: w word, q quoted identifier, s string, v @variable, n number, p punctuation.</summary>
    class Tok
    {
        public char Kind;
        public string Text;
        public bool Space;      // whitespace or a comment before it

        public bool Is(string word) { return (Kind == 'w' || Kind == 'p') && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase); }
    }

    /// <summary>A statement: plain (Tokens), or IF/BEGIN block (Condition null for BEGIN ... END).</summary>
    class Statement
    {
        public List<Tok> Tokens, Condition;
        public List<Statement> Then, Else;
    }

    class SqlError : Exception
    {
        public readonly int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }

    class Batch
    {
        static readonly HashSet<string> Starters = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            { "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "TRUNCATE", "IF", "BEGIN", "END", "ELSE" };

        readonly OdbcConnection db;
        readonly string appName;
        readonly TokenWriter reply;
        readonly bool inProc;
        List<Tok> toks;
        int pos;
        bool donePending;
        ushort doneStatus, doneCommand;
        long doneRows;

        public Batch(OdbcConnection db, string appName, TokenWriter reply, bool inProc)
        {
            this.db = db; this.appName = appName; this.reply = reply; this.inProc = inProc;
        }

        /// <summary>Runs the batch, writing results and one DONE (DONEINPROC in an RPC) per statement; stops at the first error.</summary>
        public void Run(string sql, Dictionary<string, object> parameters)
        {
            // Any error ends the whole batch here, so the statements after it never run, whereas
            // SQL Server goes on with the next statement after many statement-level errors, such
            // as a constraint violation, unless XACT_ABORT is on.
            try
            {
                toks = Tokenize(sql);
                pos = 0;
                Execute(ParseBlock(false), parameters);
            }
            catch (Exception e)
            {
                var odbc = e as OdbcException;
                var error = e as SqlError;
                FlushDone(true);
                // Every error goes out with severity 16, and a MariaDB failure keeps MariaDB's
                // native error number, so both can differ from what SQL Server reports for the
                // same failure; for a duplicate key, for instance, SQL Server sends 2627 where
                // MariaDB's number is 1062.
                reply.Error(error != null ? error.Number : odbc != null && odbc.Errors.Count > 0 ? odbc.Errors[0].NativeError : 50000, 16,
                            odbc != null && odbc.Errors.Count > 0 ? Regex.Replace(odbc.Errors[0].Message, @"^(\[[^\]]*\])+", "") : e.Message);
                doneStatus = TokenWriter.DoneError; doneCommand = 0; doneRows = 0; donePending = true;
            }
            FlushDone(inProc);
            if (!inProc && !donePending && reply.Length == 0) reply.Done(TokenWriter.DONE, 0, 0, 0);
        }

        void FlushDone(bool more)
        {
            if (!donePending) return;
            reply.Done(inProc ? TokenWriter.DONEINPROC : TokenWriter.DONE, (ushort)(doneStatus | (more ? TokenWriter.DoneMore : 0)), doneCommand, doneRows);
            donePending = false;
        }

        void Done(ushort status, ushort command, long rows)
        {
            FlushDone(true);
            doneStatus = status; doneCommand = command; doneRows = rows; donePending = true;
        }

        static List<Tok> Tokenize(string s)
        {
            var list = new List<Tok>();
            bool space = false;
            for (int i = 0; i < s.Length; )
            {
                char c = s[i];
                int start = i;
                if (char.IsWhiteSpace(c)) { i++; space = true; continue; }
                if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { while (i < s.Length && s[i] != '\n') i++; space = true; continue; }
                if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') { i = s.IndexOf("*/", i + 2, StringComparison.Ordinal); i = i < 0 ? s.Length : i + 2; space = true; continue; }
                var t = new Tok { Space = space };
                space = false;
                if ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'' || c == '[' || c == '"')
                {
                    char close = c == '[' ? ']' : c;
                    var text = new StringBuilder();
                    for (i++; i < s.Length; i++)
                    {
                        if (s[i] == close) { if (i + 1 < s.Length && s[i + 1] == close) i++; else break; }
                        text.Append(s[i]);
                    }
                    i++;
                    t.Kind = c == '\'' ? 's' : 'q';
                    t.Text = text.ToString();
                }
                else if (char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#')
                {
                    while (i < s.Length && (char.IsLetterOrDigit(s[i]) || "_@#$.".IndexOf(s[i]) >= 0 && (s[i] != '.' || char.IsDigit(c)))) i++;
                    t.Kind = c == '@' ? 'v' : char.IsDigit(c) ? 'n' : 'w';
                    t.Text = s.Substring(start, i - start);
                }
                else
                {
                    i += i + 1 < s.Length && "<>!".IndexOf(c) >= 0 && "=>".IndexOf(s[i + 1]) >= 0 ? 2 : 1;
                    t.Kind = 'p';
                    t.Text = s.Substring(start, i - start);
                }
                list.Add(t);
            }
            return list;
        }

        bool At(string word) { return pos < toks.Count && toks[pos].Is(word); }

        List<Statement> ParseBlock(bool inBegin)
        {
            var list = new List<Statement>();
            while (pos < toks.Count)
            {
                if (At(";")) { pos++; continue; }
                if (inBegin && At("END")) { pos++; return list; }
                list.Add(ParseStatement());
            }
            if (inBegin) throw new SqlError(102, "Incorrect syntax near the end of the batch: END expected.");
            return list;
        }

        Statement ParseStatement()
        {
            if (At("BEGIN") && pos + 1 < toks.Count && (toks[pos + 1].Is("TRAN") || toks[pos + 1].Is("TRANSACTION")))
            {
                // BEGIN TRAN[SACTION] is MariaDB's START TRANSACTION; COMMIT and ROLLBACK read the same in both.
                pos += 2;
                return new Statement { Tokens = new List<Tok> { new Tok { Kind = 'w', Text = "START" }, new Tok { Kind = 'w', Text = "TRANSACTION", Space = true } } };
            }
            if (At("BEGIN")) { pos++; return new Statement { Then = ParseBlock(true) }; }
            if (At("IF"))
            {
                // IF [NOT] EXISTS (...) statement-or-block [ELSE statement-or-block]
                var condition = new List<Tok>();
                for (pos++; pos < toks.Count && !At("("); pos++) condition.Add(toks[pos]);
                for (int depth = 0; pos < toks.Count; )
                {
                    Tok t = toks[pos++];
                    condition.Add(t);
                    depth += t.Is("(") ? 1 : t.Is(")") ? -1 : 0;
                    if (depth == 0) break;
                }
                // Only EXISTS tests are accepted after IF in this stub, whereas SQL Server takes
                // any boolean expression there.
                if (!condition.Any(t => t.Is("EXISTS"))) throw new SqlError(102, "Only IF [NOT] EXISTS (...) is supported.");
                var statement = new Statement { Condition = condition, Then = new List<Statement> { ParseStatement() } };
                if (At("ELSE")) { pos++; statement.Else = new List<Statement> { ParseStatement() }; }
                return statement;
            }
            var tokens = new List<Tok> { toks[pos++] };
            for (int depth = 0; pos < toks.Count && !At(";") && !(depth == 0 && toks[pos].Kind == 'w' && Starters.Contains(toks[pos].Text)); pos++)
            {
                depth += At("(") ? 1 : At(")") ? -1 : 0;
                tokens.Add(toks[pos]);
            }
            return new Statement { Tokens = tokens };
        }

        void Execute(List<Statement> statements, Dictionary<string, object> parameters)
        {
            foreach (Statement s in statements)
            {
                if (s.Tokens == null)
                {
                    bool run = true;
                    if (s.Condition != null)
                    {
                        var values = new List<object>();
                        using (OdbcCommand cmd = Command("SELECT " + Translate(s.Condition, parameters, values), values))
                            run = Convert.ToInt64(cmd.ExecuteScalar()) != 0;
                    }
                    List<Statement> branch = run ? s.Then : s.Else;
                    if (branch != null) Execute(branch, parameters);
                    continue;
                }
                var args = new List<object>();
                string sql = Translate(s.Tokens, parameters, args);
                string verb = s.Tokens[0].Text.ToUpperInvariant();
                ushort command = (ushort)(verb == "SELECT" ? 0xC1 : verb == "INSERT" ? 0xC3 : verb == "DELETE" ? 0xC4 : verb == "UPDATE" ? 0xC5 : verb == "CREATE" ? 0xC6 : 0);
                using (OdbcCommand cmd = Command(sql, args))
                using (OdbcDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.FieldCount == 0)
                    {
                        int affected = reader.RecordsAffected;
                        Done(command == 0xC6 || affected < 0 ? (ushort)0 : TokenWriter.DoneCount, command, Math.Max(0, affected));
                        continue;
                    }
                    FlushDone(true);
                    Column[] columns = Columns(reader, CountColumns(s.Tokens));
                    reply.ColMetadata(columns);
                    long rows = 0;
                    var values = new object[columns.Length];
                    while (reader.Read())
                    {
                        for (int i = 0; i < columns.Length; i++) values[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                        reply.Row(columns, values);
                        rows++;
                    }
                    Done(TokenWriter.DoneCount, command, rows);
                }
            }
        }

        OdbcCommand Command(string sql, List<object> args)
        {
            var cmd = new OdbcCommand(sql, db);
            foreach (object v in args)
            {
                var p = cmd.CreateParameter();
                p.OdbcType = v is int || v is short || v is byte ? OdbcType.Int : v is long ? OdbcType.BigInt : v is bool ? OdbcType.Bit
                           : v is DateTime ? OdbcType.DateTime : v is double || v is float ? OdbcType.Double : v is byte[] ? OdbcType.VarBinary : OdbcType.NVarChar;
                p.Value = v;
                cmd.Parameters.Add(p);
            }
            return cmd;
        }

        /// <summary>Ordinals of the select list's COUNT(...) items: SQL Server gives int where MariaDB gives bigint.</summary>
        static HashSet<int> CountColumns(List<Tok> tokens)
        {
            var counts = new HashSet<int>();
            int item = 0, depth = 0;
            bool itemStart = true;
            for (int i = 1; i < tokens.Count; i++)
            {
                Tok t = tokens[i];
                if (depth == 0 && t.Is("FROM")) break;
                if (i == 1 && t.Is("TOP")) { i++; continue; }
                if (itemStart && t.Is("COUNT")) counts.Add(item);
                itemStart = false;
                depth += t.Is("(") ? 1 : t.Is(")") ? -1 : 0;
                if (depth == 0 && t.Is(",")) { item++; itemStart = true; }
            }
            return counts;
        }

        static Column[] Columns(OdbcDataReader reader, HashSet<int> counts)
        {
            DataTable schema = reader.GetSchemaTable();
            var columns = new Column[reader.FieldCount];
            for (int i = 0; i < columns.Length; i++)
            {
                // In this stub, decimal columns go out as float, and any type not listed becomes
                // nvarchar, whereas SQL Server describes decimal and numeric columns with their
                // own type, precision and scale.
                Type type = reader.GetFieldType(i);
                int size = Convert.ToInt32(schema.Rows[i]["ColumnSize"]);
                var c = new Column { Name = reader.GetName(i), Nullable = Convert.ToBoolean(schema.Rows[i]["AllowDBNull"]) };
                if (counts.Contains(i)) { c.Kind = ColumnKind.Int; c.Size = 4; }
                else if (type == typeof(short) || type == typeof(byte) || type == typeof(sbyte)) { c.Kind = ColumnKind.Int; c.Size = 2; }
                else if (type == typeof(int)) { c.Kind = ColumnKind.Int; c.Size = 4; }
                else if (type == typeof(long)) { c.Kind = ColumnKind.Int; c.Size = 8; }
                else if (type == typeof(bool)) c.Kind = ColumnKind.Bit;
                else if (type == typeof(DateTime)) c.Kind = ColumnKind.DateTime;
                else if (type == typeof(double) || type == typeof(float) || type == typeof(decimal)) c.Kind = ColumnKind.Float;
                else if (type == typeof(byte[])) { c.Kind = ColumnKind.VarBinary; c.Max = size > 8000; }
                else { c.Kind = ColumnKind.NVarChar; c.Max = size > 16000; }     // utf8mb4 size in bytes: 4000 characters
                columns[i] = c;
            }
            return columns;
        }

        static string Quote(string s) { return "'" + s.Replace("\\", "\\\\").Replace("'", "''") + "'"; }

        /// <summary>The MariaDB text of one statement; @parameters become ? with their values added to args.</summary>
        string Translate(List<Tok> tokens, Dictionary<string, object> parameters, List<object> args)
        {
            var sql = new StringBuilder();
            string limit = null;
            bool space = false;
            Func<int, string, bool> next = (i, text) => i < tokens.Count && tokens[i].Is(text);
            for (int i = 0; i < tokens.Count; i++)
            {
                Tok t = tokens[i];
                string text = t.Text, upper = text.ToUpperInvariant();
                space |= t.Space;
                if ((t.Kind == 'w' || t.Kind == 'q') && upper == "DBO" && next(i + 1, ".")) { i++; continue; }
                if (t.Kind == 'w')
                {
                    if (i == 1 && upper == "TOP" && tokens[0].Is("SELECT")) { limit = tokens[++i].Text; continue; }
                    if (upper == "CLUSTERED" || upper == "NONCLUSTERED") continue;
                    if (upper == "ON" && i + 1 < tokens.Count && tokens[i + 1].Kind == 'q' && tokens[i + 1].Text.ToUpperInvariant() == "PRIMARY") { i++; continue; }
                    // IDENTITY(seed, increment) loses its seed and increment here, so new rows are
                    // numbered by MariaDB's AUTO_INCREMENT rather than from the seed in those
                    // steps, as SQL Server numbers them.
                    if (upper == "IDENTITY" && next(i + 1, "(")) { while (!tokens[i].Is(")")) i++; text = "AUTO_INCREMENT UNIQUE"; }
                    else if (upper == "GETDATE") text = "NOW";
                    else if (upper == "APP_NAME" && next(i + 1, "(") && next(i + 2, ")")) { i += 2; text = Quote(appName); }
                    else if (upper == "OBJECT_ID" && next(i + 1, "(") && i + 2 < tokens.Count && tokens[i + 2].Kind == 's' && next(i + 3, ")"))
                    {
                        string name = tokens[i + 2].Text.Replace("[", "").Replace("]", "");
                        // OBJECT_ID gives the lowercased last part of the name as a quoted string,
                        // not SQL Server's integer object id, and it gives that value even when no
                        // such object exists, where SQL Server gives NULL.
                        text = Quote(name.Substring(name.LastIndexOf('.') + 1).ToLowerInvariant());
                        i += 3;
                    }
                    else if (upper == "OBJECTPROPERTY" && next(i + 1, "(") && next(i + 3, ",") && i + 4 < tokens.Count && tokens[i + 4].Text.Equals("IsUserTable", StringComparison.OrdinalIgnoreCase) && next(i + 5, ")"))
                    {
                        // For a missing table this count gives 0, where SQL Server's
                        // OBJECTPROPERTY gives NULL.
                        text = "(SELECT COUNT(*) FROM information_schema.TABLES t WHERE t.TABLE_SCHEMA = DATABASE() AND t.TABLE_TYPE = 'BASE TABLE' AND t.TABLE_NAME = " + tokens[i + 2].Text + ")";
                        i += 5;
                    }
                    else if (upper == "SYSOBJECTS")
                        text = "(SELECT TABLE_NAME AS id, TABLE_NAME AS name FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE()) AS sysobjects";
                }
                else if (t.Kind == 'q') text = "`" + text.Replace("`", "``") + "`";
                else if (t.Kind == 's') text = Quote(text);
                else if (t.Kind == 'v' && !text.StartsWith("@@"))
                {
                    object value;
                    if (!parameters.TryGetValue(text, out value)) throw new SqlError(137, "Must declare the scalar variable \"" + text + "\".");
                    args.Add(value);
                    text = "?";
                }
                if (space && sql.Length > 0) sql.Append(' ');
                sql.Append(text);
                space = false;
            }
            if (limit != null) sql.Append(" LIMIT ").Append(limit);
            return sql.ToString();
        }
    }
}
