// Stand-in for SQL Server: runs T-SQL statements. Each statement that EF6 or the project sends is
// either rewritten into SQLite's dialect (queries, DML, CREATE/ALTER/DROP TABLE, indexes) or
// carried out here (databases, transactions, SET options, variables, IF, EXEC, bulk insert).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace SqlServerStandIn
{
    public sealed partial class Engine
    {
        static readonly HashSet<string> NoOpProcedures = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "sp_addrolemember", "sp_droprolemember", "sp_adduser", "sp_addlogin", "sp_grantlogin", "sp_grantdbaccess",
            "sp_defaultdb", "sp_changedbowner", "sp_configure", "sp_dboption", "sp_addsrvrolemember", "sp_revokedbaccess",
            "sp_dropuser", "sp_droplogin", "sp_reset_connection", "sp_updatestats", "sp_executesql_noop"
        };

        /// <summary>Runs a T-SQL batch; every statement's result is handed to emit as it completes.</summary>
        public void Execute(string sql, Dictionary<string, object> parameters, Action<Outcome> emit)
        {
            var vars = new Dictionary<string, object>(parameters, StringComparer.OrdinalIgnoreCase);
            RunTokens(TSql.Tokenize(sql), vars, emit);
        }

        void RunTokens(List<Tok> toks, Dictionary<string, object> vars, Action<Outcome> emit)
        {
            foreach (var st in TSql.Split(toks))
            {
                lock (this)
                {
                    if (conn == null) throw new SqlServerError(596, "Cannot continue the execution because the session is in the kill state.", 21);
                    RunStatement(TSql.StripSchemas(st), vars, emit);
                }
            }
        }

        void RunStatement(List<Tok> st, Dictionary<string, object> vars, Action<Outcome> emit)
        {
            if (st.Count == 0) return;
            Tok f = st[0];
            string kw = f.Kind == TokKind.Word ? f.Upper : "";
            Tok second = st.Count > 1 ? st[1] : null;
            switch (kw)
            {
                case "SELECT":
                case "WITH":
                    RunSelect(st, vars, emit);
                    return;
                case "INSERT":
                    if (second != null && second.Is("BULK")) { InsertBulk(st); emit(new Outcome()); return; }
                    if (FormatOnly) return;
                    {
                        var t = new List<Tok>(st);
                        if (!(second != null && second.Is("INTO"))) t.Insert(1, new Tok(TokKind.Word, "INTO"));
                        // without a column list SQL Server leaves identity columns out; SQLite needs them named
                        if (t.Count > 3 && t[2].IsName && (t[3].Is("VALUES") || t[3].Is("SELECT")))
                        {
                            var columns = TableColumns(t[2].Text);
                            if (columns.Values.Any(c => c.Identity))
                            {
                                var list = new List<Tok> { new Tok(TokKind.LParen, "(") };
                                foreach (var c in columns.Values.Where(c => !c.Identity))
                                {
                                    if (list.Count > 1) list.Add(new Tok(TokKind.Comma, ","));
                                    list.Add(new Tok(TokKind.Quoted, c.Name));
                                }
                                list.Add(new Tok(TokKind.RParen, ")"));
                                t.InsertRange(3, list);
                            }
                        }
                        RunDml(t, vars, emit, 0xC3);
                    }
                    return;
                case "UPDATE":
                    if (FormatOnly) return;
                    RunDml(st, vars, emit, 0xC5);
                    return;
                case "DELETE":
                    if (FormatOnly) return;
                    {
                        var t = new List<Tok>(st);
                        if (!(second != null && second.Is("FROM"))) t.Insert(1, new Tok(TokKind.Word, "FROM"));
                        RunDml(t, vars, emit, 0xC4);
                    }
                    return;
                case "TRUNCATE":
                    if (FormatOnly) return;
                    RunDml(new List<Tok> { new Tok(TokKind.Word, "DELETE"), new Tok(TokKind.Word, "FROM"), st[st.Count - 1] }, vars, emit, 0xC4);
                    return;
                case "CREATE": if (!FormatOnly) Create(st, vars, emit); return;
                case "ALTER": if (!FormatOnly) Alter(st, vars, emit); return;
                case "DROP": if (!FormatOnly) Drop(st, vars, emit); return;
                case "DECLARE": Declare(st, vars); return;
                case "SET": Set(st, vars); return;
                case "IF": If(st, vars, emit); return;
                case "EXEC":
                case "EXECUTE":
                    Exec(st, vars, emit); return;
                case "BEGIN":
                    if (second != null && (second.Is("TRAN") || second.Is("TRANSACTION")))
                    {
                        long d = BeginTransaction();
                        emit(new Outcome { Tokens = TdsSession.TransactionTokens(8, d) });
                        emit(new Outcome());
                        return;
                    }
                    {
                        // BEGIN ... END block
                        int end = st.FindLastIndex(x => x.Is("END"));
                        RunTokens(st.GetRange(1, (end < 0 ? st.Count : end) - 1), vars, emit);
                    }
                    return;
                case "COMMIT":
                    {
                        long d = CommitTransaction();
                        if (d != 0) emit(new Outcome { Tokens = TdsSession.TransactionTokens(9, d) });
                        emit(new Outcome());
                        return;
                    }
                case "ROLLBACK":
                    {
                        long d = RollbackTransaction();
                        if (d != 0) emit(new Outcome { Tokens = TdsSession.TransactionTokens(10, d) });
                        emit(new Outcome());
                        return;
                    }
                case "USE":
                    {
                        string old = DatabaseName;
                        UseDatabase(st[1].Text, false);
                        emit(new Outcome { Tokens = DatabaseChangeTokens(DatabaseName, old) });
                        emit(new Outcome());
                        return;
                    }
                case "PRINT": case "WAITFOR": case "RETURN": case "GO": case "END": case "DBCC": case "CHECKPOINT":
                    return;
                default:
                    if (f.Kind == TokKind.Var || kw == "") throw new SqlServerError(102, "Incorrect syntax near '" + f.Text + "'.", 15);
                    RunDml(st, vars, emit, 0);
                    return;
            }
        }

        byte[] DatabaseChangeTokens(string newDb, string oldDb)
        {
            var b = new TdsBuffer();
            var inner = new TdsBuffer();
            inner.Byte(1); inner.BVarChar(newDb); inner.BVarChar(oldDb);
            byte[] bytes = inner.ToArray();
            b.Byte(0xE3); b.UShort((ushort)bytes.Length); b.Bytes(bytes);
            return b.ToArray();
        }

        void RunDml(List<Tok> st, Dictionary<string, object> vars, Action<Outcome> emit, ushort curCmd)
        {
            var hints = new Dictionary<string, SqlType>(StringComparer.OrdinalIgnoreCase);
            string sql = TSql.Join(Translate(st, hints));
            var o = RunSqlite(sql, vars, hints);
            o.CurCmd = curCmd;
            emit(o);
        }

        void RunSelect(List<Tok> st, Dictionary<string, object> vars, Action<Outcome> emit)
        {
            // SELECT @v = expr, ... : assignment
            if (st.Count > 2 && st[1].Kind == TokKind.Var && st[2].Kind == TokKind.Op && st[2].Text == "=")
            {
                var items = SelectItems(st, out int fromIndex);
                var names = new List<string>();
                var exprs = new List<Tok> { new Tok(TokKind.Word, "SELECT") };
                foreach (var item in items)
                {
                    names.Add(item[0].Text);
                    if (exprs.Count > 1) exprs.Add(new Tok(TokKind.Comma, ","));
                    exprs.AddRange(item.Skip(2));
                }
                exprs.AddRange(st.Skip(fromIndex));
                var o = RunSqlite(TSql.Join(Translate(exprs, null)), vars);
                if (o.Result != null && o.Result.Rows.Count > 0)
                {
                    var row = o.Result.Rows[o.Result.Rows.Count - 1];
                    for (int i = 0; i < names.Count; i++) vars[names[i]] = row[i];
                }
                return;
            }
            // SELECT ... INTO new FROM ...
            int into = IndexAtDepth0(st, "INTO");
            if (into > 0 && st[0].Is("SELECT") && !FormatOnly)
            {
                string table = st[into + 1].Text;
                var query = new List<Tok>(st);
                query.RemoveRange(into, 2);
                var hints = new Dictionary<string, SqlType>(StringComparer.OrdinalIgnoreCase);
                string sql = TSql.Join(Translate(query, hints));
                var shape = RunSqlite(sql, vars, hints, true);
                string identity = CopiedIdentity(query);
                var cols = shape.Result.Columns.Select(c => "[" + c.Name + "] " + (string.Equals(c.Name, identity, StringComparison.OrdinalIgnoreCase) ? "INTEGER PRIMARY KEY AUTOINCREMENT" : SqliteDecl(c.Type) + (c.Type.IsString ? " COLLATE NOCASE" : "")));
                RunSqlite("CREATE TABLE [" + table + "] (" + string.Join(", ", cols) + ")", vars);
                var copied = shape.Result.Columns.FirstOrDefault(c => string.Equals(c.Name, identity, StringComparison.OrdinalIgnoreCase));
                if (!table.StartsWith("#"))
                {
                    ForgetTable(table);
                    if (copied != null) RecordIdentity(table, copied.Name, copied.Type.ToDeclaration());
                }
                AddDateTriggers(table, vars);
                var o = RunSqlite("INSERT INTO [" + table + "] " + sql, vars);
                o.CurCmd = 0xC3;
                emit(o);
                return;
            }
            {
                var hints = new Dictionary<string, SqlType>(StringComparer.OrdinalIgnoreCase);
                string sql = TSql.Join(Translate(st, hints));
                var o = RunSqlite(sql, vars, hints, FormatOnly);
                o.CurCmd = 0xC1;
                emit(o);
            }
        }

        /// <summary>
        /// SELECT ... INTO keeps the IDENTITY of a column that the select list copies as it is
        /// (by name or through *) from the one table of its FROM clause, as SQL Server does; no
        /// join, grouping or union. Returns that column's name, or null.
        /// </summary>
        string CopiedIdentity(List<Tok> query)
        {
            int from = IndexAtDepth0(query, "FROM");
            if (from < 0 || from + 1 >= query.Count || !query[from + 1].IsName) return null;
            foreach (string word in new[] { "JOIN", "GROUP", "UNION", "DISTINCT" })
                if (IndexAtDepth0(query, word) >= 0) return null;
            int end = IndexAtDepth0(query, "WHERE", from);
            if (query.GetRange(from, (end < 0 ? query.Count : end) - from).Any(t => t.Kind == TokKind.Comma)) return null;
            string source = query[from + 1].Text;
            var id = TableColumns(source).Values.FirstOrDefault(c => c.Identity);
            if (id == null) return null;
            foreach (var item in SelectItems(query, out _))
            {
                Tok last = item[item.Count - 1];
                if (!(item.Count == 1 || (item.Count == 3 && item[1].Kind == TokKind.Dot))) continue;
                if ((last.Kind == TokKind.Op && last.Text == "*") || (last.IsName && string.Equals(last.Text, id.Name, StringComparison.OrdinalIgnoreCase))) return id.Name;
            }
            return null;
        }

        static int IndexAtDepth0(List<Tok> st, string word, int from = 0)
        {
            int depth = 0;
            for (int i = from; i < st.Count; i++)
            {
                if (st[i].Kind == TokKind.LParen) depth++;
                else if (st[i].Kind == TokKind.RParen) depth--;
                else if (depth == 0 && st[i].Is(word)) return i;
            }
            return -1;
        }

        static List<List<Tok>> SelectItems(List<Tok> st, out int fromIndex)
        {
            fromIndex = IndexAtDepth0(st, "FROM");
            int end = fromIndex < 0 ? st.Count : fromIndex;
            if (fromIndex < 0) fromIndex = st.Count;
            return TSql.SplitCommas(st.GetRange(1, end - 1));
        }

        public static string SqliteDecl(SqlType t)
        {
            if (t.IsString || t.IsBinary) return t.Name + "(" + (t.Length < 0 ? 2147483647 : t.Length) + ")";
            if (t.Name == "decimal") return "decimal(" + t.Precision + "," + t.Scale + ")";
            return t.Name;
        }

        // ---------------------------------------------------------------- expressions

        static readonly HashSet<string> TableHints = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "READPAST", "XLOCK", "PAGLOCK", "NOWAIT", "SERIALIZABLE", "READCOMMITTED", "REPEATABLEREAD" };

        /// <summary>Rewrites a statement's tokens into SQLite's dialect.</summary>
        public List<Tok> Translate(List<Tok> input, Dictionary<string, SqlType> hints)
        {
            if (hints != null) CollectHints(input, hints);
            var o = new List<Tok>();
            for (int i = 0; i < input.Count; i++)
            {
                Tok t = input[i];
                Tok next = i + 1 < input.Count ? input[i + 1] : null;
                // table hints: WITH (NOLOCK) or (NOLOCK)
                if (t.Is("WITH") && next != null && next.Kind == TokKind.LParen && i + 2 < input.Count && TableHints.Contains(input[i + 2].Text))
                { i = TSql.Close(input, i + 1); continue; }
                if (t.Kind == TokKind.LParen && next != null && TableHints.Contains(next.Text) && next.Kind == TokKind.Word)
                {
                    int close = TSql.Close(input, i);
                    if (input.Skip(i + 1).Take(close - i - 1).All(x => x.Kind == TokKind.Comma || TableHints.Contains(x.Text))) { i = close; continue; }
                }
                if (t.Is("COLLATE") && next != null) { i++; continue; }
                // catalog views
                if ((t.Is("sys") || t.Is("INFORMATION_SCHEMA")) && next != null && next.Kind == TokKind.Dot && i + 2 < input.Count)
                {
                    string name = t.Text.Equals("sys", StringComparison.OrdinalIgnoreCase) ? "sys_" + input[i + 2].Text.ToLowerInvariant() : "INFORMATION_SCHEMA_" + input[i + 2].Text.ToUpperInvariant();
                    if (name == "sys_databases") RefreshDatabases();
                    o.Add(new Tok(TokKind.Word, name)); i += 2; continue;
                }
                if (t.Is("sysdatabases")) { RefreshDatabases(); o.Add(new Tok(TokKind.Word, "sys_databases")); continue; }
                if (t.Kind == TokKind.Word && t.Text.StartsWith("#")) { o.Add(new Tok(TokKind.Quoted, t.Text)); continue; }
                if (t.Kind == TokKind.Var && t.Text.StartsWith("@@"))
                {
                    o.AddRange(GlobalVariable(t.Text.Substring(2).ToUpperInvariant()));
                    continue;
                }
                if (t.Kind == TokKind.Op && t.Text == "+" && ((o.Count > 0 && IsTextish(o[o.Count - 1])) || (next != null && next.Kind == TokKind.String)))
                { o.Add(new Tok(TokKind.Op, "||")); continue; }
                if (t.Kind == TokKind.Word && next != null && next.Kind == TokKind.LParen)
                {
                    int close = TSql.Close(input, i + 1);
                    var args = TSql.SplitCommas(input.GetRange(i + 2, close - i - 2));
                    string fn = t.Upper;
                    switch (fn)
                    {
                        case "CAST":
                            {
                                var inner = input.GetRange(i + 2, close - i - 2);
                                int asIndex = IndexAtDepth0(inner, "AS");
                                if (asIndex > 0)
                                {
                                    string type = TSql.Join(inner.Skip(asIndex + 1)).Replace(" ", "");
                                    o.Add(new Tok(TokKind.Word, "tsql_convert")); o.Add(new Tok(TokKind.LParen, "("));
                                    o.Add(new Tok(TokKind.String, type)); o.Add(new Tok(TokKind.Comma, ","));
                                    o.AddRange(Translate(inner.GetRange(0, asIndex), null));
                                    o.Add(new Tok(TokKind.Comma, ",")); o.Add(new Tok(TokKind.Word, "NULL")); o.Add(new Tok(TokKind.RParen, ")"));
                                    i = close; continue;
                                }
                                break;
                            }
                        case "CONVERT":
                            if (args.Count >= 2)
                            {
                                string type = TSql.Join(args[0]).Replace(" ", "");
                                o.Add(new Tok(TokKind.Word, "tsql_convert")); o.Add(new Tok(TokKind.LParen, "("));
                                o.Add(new Tok(TokKind.String, type)); o.Add(new Tok(TokKind.Comma, ","));
                                o.AddRange(Translate(args[1], null));
                                o.Add(new Tok(TokKind.Comma, ","));
                                if (args.Count > 2) o.AddRange(Translate(args[2], null)); else o.Add(new Tok(TokKind.Word, "NULL"));
                                o.Add(new Tok(TokKind.RParen, ")"));
                                i = close; continue;
                            }
                            break;
                        case "DATEADD": case "DATEDIFF": case "DATEPART": case "DATENAME":
                            if (args.Count >= 2 && args[0].Count == 1 && args[0][0].Kind == TokKind.Word)
                            {
                                o.Add(new Tok(TokKind.Word, fn.ToLowerInvariant())); o.Add(new Tok(TokKind.LParen, "("));
                                o.Add(new Tok(TokKind.String, args[0][0].Text));
                                for (int a = 1; a < args.Count; a++) { o.Add(new Tok(TokKind.Comma, ",")); o.AddRange(Translate(args[a], null)); }
                                o.Add(new Tok(TokKind.RParen, ")"));
                                i = close; continue;
                            }
                            break;
                        case "SCOPE_IDENTITY":
                            o.Add(new Tok(TokKind.Word, "last_insert_rowid")); continue;
                        case "ISNULL":
                            o.Add(new Tok(TokKind.Word, "ifnull")); continue;
                        case "COUNT_BIG":
                            o.Add(new Tok(TokKind.Word, "count")); continue;
                        case "LEFT":
                            o.Add(new Tok(TokKind.Word, "tsql_left")); continue;
                        case "RIGHT":
                            o.Add(new Tok(TokKind.Word, "tsql_right")); continue;
                        case "SUBSTRING":
                            o.Add(new Tok(TokKind.Word, "substr")); continue;
                    }
                }
                if (t.Is("SELECT"))
                {
                    o.Add(t);
                    int j = i + 1;
                    if (j < input.Count && (input[j].Is("DISTINCT") || input[j].Is("ALL"))) { o.Add(input[j]); j++; }
                    if (j < input.Count && input[j].Is("TOP"))
                    {
                        List<Tok> limit;
                        int after;
                        if (input[j + 1].Kind == TokKind.LParen) { int c = TSql.Close(input, j + 1); limit = input.GetRange(j + 2, c - j - 2); after = c + 1; }
                        else { limit = new List<Tok> { input[j + 1] }; after = j + 2; }
                        if (after < input.Count && input[after].Is("PERCENT")) after++;
                        if (after + 1 < input.Count && input[after].Is("WITH") && input[after + 1].Is("TIES")) after += 2;
                        // the query ends at the parenthesis that closes its level, or with the statement
                        int depth = 0, end = input.Count;
                        for (int k = after; k < input.Count; k++)
                        {
                            if (input[k].Kind == TokKind.LParen) depth++;
                            if (input[k].Kind == TokKind.RParen) { if (depth == 0) { end = k; break; } depth--; }
                        }
                        var rest = new List<Tok>(input.GetRange(after, end - after));
                        rest.Add(new Tok(TokKind.Word, "LIMIT"));
                        rest.AddRange(limit);
                        var rebuilt = new List<Tok>(input.GetRange(0, j));
                        rebuilt.AddRange(rest);
                        rebuilt.AddRange(input.GetRange(end, input.Count - end));
                        input = rebuilt;
                        i = j - 1;
                        continue;
                    }
                    i = j - 1;
                    continue;
                }
                if (t.Is("OFFSET") && i + 2 < input.Count && (input[i + 2].Is("ROWS") || input[i + 2].Is("ROW")))
                {
                    var offset = Translate(new List<Tok> { input[i + 1] }, null);
                    int k = i + 3;
                    List<Tok> fetch = new List<Tok> { new Tok(TokKind.Number, "-1") };
                    if (k < input.Count && input[k].Is("FETCH"))
                    {
                        int onlyAt = k;
                        while (onlyAt < input.Count && !input[onlyAt].Is("ONLY")) onlyAt++;
                        fetch = input.GetRange(k + 2, onlyAt - k - 3);
                        k = onlyAt + 1;
                    }
                    o.Add(new Tok(TokKind.Word, "LIMIT")); o.AddRange(Translate(fetch, null));
                    o.Add(new Tok(TokKind.Word, "OFFSET")); o.AddRange(offset);
                    i = k - 1;
                    continue;
                }
                o.Add(t);
            }
            return o;
        }

        static bool IsTextish(Tok t) => t.Kind == TokKind.String;

        IEnumerable<Tok> GlobalVariable(string name)
        {
            switch (name)
            {
                case "ROWCOUNT": return new[] { new Tok(TokKind.Word, "changes"), new Tok(TokKind.LParen, "("), new Tok(TokKind.RParen, ")") };
                case "IDENTITY": return new[] { new Tok(TokKind.Word, "last_insert_rowid"), new Tok(TokKind.LParen, "("), new Tok(TokKind.RParen, ")") };
                case "TRANCOUNT": return new[] { new Tok(TokKind.Number, TranCount.ToString()) };
                case "SPID": return new[] { new Tok(TokKind.Number, session.Spid.ToString()) };
                case "ERROR": return new[] { new Tok(TokKind.Number, "0") };
                case "VERSION": return new[] { new Tok(TokKind.String, "Microsoft SQL Server 2012 (SP1) - 11.0.3000.0 (X64) (stand-in on SQLite)") };
                case "SERVERNAME": return new[] { new Tok(TokKind.String, "SQLSTANDIN") };
                case "SERVICENAME": return new[] { new Tok(TokKind.String, "MSSQLSERVER") };
                case "LANGUAGE": return new[] { new Tok(TokKind.String, "us_english") };
                case "OPTIONS": return new[] { new Tok(TokKind.Number, "5496") };
                case "MICROSOFTVERSION": return new[] { new Tok(TokKind.Number, "184552376") };
                default: throw new SqlServerError(137, "Must declare the scalar variable \"@@" + name + "\".", 15);
            }
        }

        /// <summary>Column types that CAST/CONVERT give to aliased select items, for columns SQLite cannot type.</summary>
        static void CollectHints(List<Tok> toks, Dictionary<string, SqlType> hints)
        {
            // names given as aliases keep their names; other expression columns have none
            for (int i = 1; i < toks.Count; i++)
            {
                Tok t = toks[i];
                bool afterAs = toks[i - 1].Is("AS");
                if ((afterAs && t.IsName) || t.Kind == TokKind.String || t.Kind == TokKind.Quoted)
                    if (!hints.ContainsKey(t.Text)) hints[t.Text] = null;
            }
            for (int i = 1; i + 1 < toks.Count; i++)
            {
                if (!toks[i].Is("AS") || !toks[i + 1].IsName) continue;
                Tok prev = toks[i - 1];
                int start = -1;
                if (prev.Kind == TokKind.RParen)
                {
                    int depth = 0;
                    for (int k = i - 1; k >= 0; k--)
                    {
                        if (toks[k].Kind == TokKind.RParen) depth++;
                        if (toks[k].Kind == TokKind.LParen && --depth == 0) { start = k - 1; break; }
                    }
                }
                else if (prev.Is("END"))
                {
                    int depth = 0;
                    for (int k = i - 1; k >= 0; k--)
                    {
                        if (toks[k].Is("END")) depth++;
                        if (toks[k].Is("CASE") && --depth == 0) { start = k; break; }
                    }
                }
                if (start < 0) continue;
                SqlType type = null;
                string fn = toks[start].Upper;
                if (prev.Kind == TokKind.RParen && (fn == "GETDATE" || fn == "GETUTCDATE" || fn == "SYSDATETIME" || fn == "SYSUTCDATETIME" || fn == "DATEADD"))
                    type = new SqlType { Name = "datetime" };
                for (int k = start; k < i - 1 && type == null; k++)
                {
                    if (toks[k].Is("CAST") && k + 1 < toks.Count && toks[k + 1].Kind == TokKind.LParen)
                    {
                        int close = TSql.Close(toks, k + 1);
                        var inner = toks.GetRange(k + 2, close - k - 2);
                        int asIndex = IndexAtDepth0(inner, "AS");
                        if (asIndex > 0) type = SqlType.Parse(TSql.Join(inner.Skip(asIndex + 1)).Replace(" ", ""));
                    }
                    else if (toks[k].Is("CONVERT") && k + 1 < toks.Count && toks[k + 1].Kind == TokKind.LParen)
                    {
                        int close = TSql.Close(toks, k + 1);
                        var args = TSql.SplitCommas(toks.GetRange(k + 2, close - k - 2));
                        type = SqlType.Parse(TSql.Join(args[0]).Replace(" ", ""));
                    }
                    if (prev.Kind == TokKind.RParen && !(toks[start].Is("CAST") || toks[start].Is("CONVERT"))) break;
                }
                if (type != null && type.IsString) type = new SqlType { Name = "nvarchar", Length = type.Length < 0 ? -1 : Math.Max(type.Length, 1) };
                if (type != null) hints[toks[i + 1].Text] = type;
            }
        }

        // ---------------------------------------------------------------- evaluation helpers

        object Evaluate(List<Tok> expr, Dictionary<string, object> vars)
        {
            var q = new List<Tok> { new Tok(TokKind.Word, "SELECT") };
            q.AddRange(expr);
            var o = RunSqlite(TSql.Join(Translate(q, null)), vars);
            return o.Result != null && o.Result.Rows.Count > 0 ? o.Result.Rows[0][0] : null;
        }

        void Declare(List<Tok> st, Dictionary<string, object> vars)
        {
            foreach (var item in TSql.SplitCommas(st.Skip(1).ToList()))
            {
                if (item.Count == 0 || item[0].Kind != TokKind.Var) continue;
                int eq = item.FindIndex(x => x.Kind == TokKind.Op && x.Text == "=");
                vars[item[0].Text] = eq > 0 ? Evaluate(item.Skip(eq + 1).ToList(), vars) : null;
            }
        }

        void Set(List<Tok> st, Dictionary<string, object> vars)
        {
            if (st.Count < 2) return;
            if (st[1].Kind == TokKind.Var)
            {
                int eq = st.FindIndex(x => x.Kind == TokKind.Op && x.Text == "=");
                vars[st[1].Text] = Evaluate(st.Skip(eq + 1).ToList(), vars);
                return;
            }
            bool on = st.Any(x => x.Is("ON"));
            if (st[1].Is("FMTONLY")) FormatOnly = on;
            else if (st[1].Is("NO_BROWSETABLE")) BrowseMode = on;
            else if (st[1].Is("NOCOUNT")) NoCount = on;
            // every other SET option (NOCOUNT, ANSI_*, IDENTITY_INSERT, TRANSACTION ISOLATION LEVEL...) has no effect here
        }

        static readonly HashSet<string> BodyStarts = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "DECLARE", "SET", "EXEC", "EXECUTE", "PRINT", "TRUNCATE", "BEGIN", "RETURN", "IF", "USE", "COMMIT", "ROLLBACK" };

        void If(List<Tok> st, Dictionary<string, object> vars, Action<Outcome> emit)
        {
            int depth = 0, bodyStart = -1;
            for (int i = 1; i < st.Count; i++)
            {
                if (st[i].Kind == TokKind.LParen) depth++;
                else if (st[i].Kind == TokKind.RParen) depth--;
                else if (depth == 0 && st[i].Kind == TokKind.Word && BodyStarts.Contains(st[i].Text)) { bodyStart = i; break; }
            }
            if (bodyStart < 0) throw new SqlServerError(102, "Incorrect syntax near IF.", 15);
            var cond = st.GetRange(1, bodyStart - 1);
            int elseAt = -1;
            depth = 0;
            for (int i = bodyStart; i < st.Count; i++)
            {
                if (st[i].Kind == TokKind.LParen || st[i].Is("CASE") || (st[i].Is("BEGIN") && !(i + 1 < st.Count && (st[i + 1].Is("TRAN") || st[i + 1].Is("TRANSACTION"))))) depth++;
                else if (st[i].Kind == TokKind.RParen || st[i].Is("END")) depth--;
                else if (depth == 0 && st[i].Is("ELSE")) { elseAt = i; break; }
            }
            var q = new List<Tok> { new Tok(TokKind.Word, "CASE"), new Tok(TokKind.Word, "WHEN"), new Tok(TokKind.LParen, "(") };
            q.AddRange(cond);
            q.AddRange(new[] { new Tok(TokKind.RParen, ")"), new Tok(TokKind.Word, "THEN"), new Tok(TokKind.Number, "1"), new Tok(TokKind.Word, "ELSE"), new Tok(TokKind.Number, "0"), new Tok(TokKind.Word, "END") });
            bool yes = Convert.ToInt64(Evaluate(q, vars) ?? 0L) != 0;
            Program.Log("  IF -> " + yes);
            var body = yes ? st.GetRange(bodyStart, (elseAt < 0 ? st.Count : elseAt) - bodyStart)
                           : elseAt < 0 ? new List<Tok>() : st.GetRange(elseAt + 1, st.Count - elseAt - 1);
            if (body.Count > 0) RunTokens(body, vars, emit);
        }

        void Exec(List<Tok> st, Dictionary<string, object> vars, Action<Outcome> emit)
        {
            int i = 1;
            // EXEC @ret = proc ...
            if (i + 1 < st.Count && st[i].Kind == TokKind.Var && st[i + 1].Text == "=") i += 2;
            if (i < st.Count && st[i].Kind == TokKind.LParen)
            {
                // dynamic SQL: EXECUTE('...' + @x + '...')
                int close = TSql.Close(st, i);
                string text = Convert.ToString(Evaluate(st.GetRange(i, close - i + 1), vars));
                Program.Log("  dynamic: " + text);
                RunTokens(TSql.Tokenize(text), vars, emit);
                return;
            }
            // procedure name: the last part of a possibly qualified name
            string proc = null;
            while (i < st.Count && (st[i].Kind == TokKind.Dot || st[i].IsName))
            {
                if (st[i].IsName) proc = st[i].Text;
                i++;
                if (i < st.Count && st[i - 1].IsName && st[i].Kind != TokKind.Dot) break;
            }
            if (proc == null) throw new SqlServerError(102, "Incorrect syntax near EXEC.", 15);
            var args = i < st.Count ? TSql.SplitCommas(st.GetRange(i, st.Count - i)) : new List<List<Tok>>();
            var named = new List<(string name, List<Tok> value)>();
            foreach (var a in args)
            {
                if (a.Count >= 3 && a[0].Kind == TokKind.Var && a[1].Text == "=") named.Add((a[0].Text, a.Skip(2).Where(x => !x.Is("OUTPUT") && !x.Is("OUT")).ToList()));
                else named.Add((null, a.Where(x => !x.Is("OUTPUT") && !x.Is("OUT")).ToList()));
            }
            string lower = proc.ToLowerInvariant();
            if (lower == "sp_executesql")
            {
                string text = Convert.ToString(Evaluate(named[0].value, vars));
                var inner = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                for (int k = 2; k < named.Count; k++)
                    if (named[k].name != null) inner[named[k].name] = Evaluate(named[k].value, vars);
                Program.Log("  sp_executesql: " + text);
                RunTokens(TSql.Tokenize(text), inner, emit);
                return;
            }
            if (lower.StartsWith("sp_tablecollations"))
            {
                string table = TSql.ObjectName(Convert.ToString(Evaluate(named[0].value, vars)));
                var rs = new ResultSet();
                rs.Columns.Add(new Column { Name = "colid", Type = new SqlType { Name = "int" } });
                rs.Columns.Add(new Column { Name = "name", Type = new SqlType { Name = "nvarchar", Length = 128 } });
                rs.Columns.Add(new Column { Name = "tds_collation", Type = new SqlType { Name = "varbinary", Length = 5 } });
                rs.Columns.Add(new Column { Name = "collation_name", Type = new SqlType { Name = "nvarchar", Length = 128 } });
                int id = 1;
                foreach (var c in TableColumns(table).Values)
                {
                    bool text = c.Type.IsString;
                    rs.Rows.Add(new object[] { (long)id++, c.Name, text ? SqlType.Collation : null, text ? "SQL_Latin1_General_CP1_CI_AS" : null });
                }
                emit(new Outcome { Result = rs });
                return;
            }
            if (lower == "sp_rename")
            {
                string from = Convert.ToString(Evaluate(named[0].value, vars));
                string to = TSql.ObjectName(Convert.ToString(Evaluate(named[1].value, vars)));
                string kind = named.Count > 2 ? Convert.ToString(Evaluate(named[2].value, vars)) : "OBJECT";
                var parts = TSql.Tokenize(TSql.Join(TSql.StripSchemas(TSql.Tokenize(from)))).Where(x => x.IsName).Select(x => x.Text).ToList();
                if (string.Equals(kind, "COLUMN", StringComparison.OrdinalIgnoreCase))
                {
                    RunSqlite("DROP TRIGGER IF EXISTS [" + DateTrigger(parts[0], parts[1], "i") + "]", vars);
                    RunSqlite("DROP TRIGGER IF EXISTS [" + DateTrigger(parts[0], parts[1], "u") + "]", vars);
                    RunSqlite("ALTER TABLE [" + parts[0] + "] RENAME COLUMN [" + parts[1] + "] TO [" + to + "]", vars);
                    AddDateTriggers(parts[0], vars);
                }
                else if (string.Equals(kind, "INDEX", StringComparison.OrdinalIgnoreCase))
                { /* index names are not kept apart by SQLite rename; nothing to do */ }
                else
                {
                    RunSqlite("ALTER TABLE [" + parts[parts.Count - 1] + "] RENAME TO [" + to + "]", vars);
                    if (TableExists("__tds_identity"))
                        RunSqlite("UPDATE __tds_identity SET tbl = @n WHERE tbl = @o", new Dictionary<string, object> { ["@n"] = to, ["@o"] = parts[parts.Count - 1] });
                }
                emit(new Outcome());
                return;
            }
            if (NoOpProcedures.Contains(proc)) { emit(new Outcome()); return; }
            throw new SqlServerError(2812, "Could not find stored procedure '" + proc + "'.");
        }

        void InsertBulk(List<Tok> st)
        {
            // INSERT BULK table (columns...) [WITH (options)]
            int i = 2;
            string table = st[i].Text;
            bool keep = st.Any(x => x.Is("KEEP_IDENTITY") || x.Is("KEEPIDENTITY"));
            SetBulkTarget(table, keep);
        }

        // ---------------------------------------------------------------- DDL

        void Create(List<Tok> st, Dictionary<string, object> vars, Action<Outcome> emit)
        {
            int i = 1;
            bool unique = false;
            while (i < st.Count && (st[i].Is("UNIQUE") || st[i].Is("CLUSTERED") || st[i].Is("NONCLUSTERED")))
            {
                if (st[i].Is("UNIQUE")) unique = true;
                i++;
            }
            string what = st[i].Upper;
            switch (what)
            {
                case "DATABASE":
                    CreateDatabase(st[i + 1].Text);
                    emit(new Outcome());
                    return;
                case "TABLE":
                    CreateTable(st, i + 1, vars);
                    emit(new Outcome());
                    return;
                case "INDEX":
                    {
                        string name = st[i + 1].Text;
                        int on = IndexAtDepth0(st, "ON", i);
                        string table = st[on + 1].Text;
                        int open = on + 2;
                        int close = TSql.Close(st, open);
                        var cols = st.GetRange(open, close - open + 1);
                        int where = IndexAtDepth0(st, "WHERE", close);
                        var sql = "CREATE " + (unique ? "UNIQUE " : "") + "INDEX IF NOT EXISTS [" + IndexName(table, name) + "] ON [" + table + "] " + TSql.Join(cols);
                        if (where > 0)
                        {
                            int endWhere = st.FindIndex(where, x => x.Is("WITH") || x.Is("ON"));
                            sql += " " + TSql.Join(Translate(st.GetRange(where, (endWhere < 0 ? st.Count : endWhere) - where), null));
                        }
                        RunSqlite(sql, vars);
                        emit(new Outcome());
                        return;
                    }
                case "VIEW":
                    {
                        var t = Translate(st, null);
                        RunSqlite(TSql.Join(t), vars);
                        emit(new Outcome());
                        return;
                    }
                default:
                    // procedures, functions, triggers, logins, users, schemas, roles: not kept
                    Program.Log("  ignored CREATE " + what);
                    emit(new Outcome());
                    return;
            }
        }

        static string IndexName(string table, string index) => table + "$" + index;

        static readonly HashSet<string> ColumnConstraintStarts = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "NOT", "NULL", "CONSTRAINT", "PRIMARY", "UNIQUE", "CHECK", "REFERENCES", "IDENTITY", "COLLATE", "DEFAULT", "ROWGUIDCOL", "SPARSE", "FOREIGN" };

        void CreateTable(List<Tok> st, int nameAt, Dictionary<string, object> vars)
        {
            string table = st[nameAt].Text;
            bool temp = table.StartsWith("#");
            int open = nameAt + 1;
            if (open >= st.Count || st[open].Kind != TokKind.LParen) throw new SqlServerError(102, "Incorrect syntax near '" + table + "'.", 15);
            int close = TSql.Close(st, open);
            var defs = TSql.SplitCommas(st.GetRange(open + 1, close - open - 1));
            var outDefs = new List<string>();
            var identities = new List<(string col, string type)>();
            foreach (var def in defs)
            {
                if (def.Count == 0) continue;
                if (def[0].Is("CONSTRAINT") || def[0].Is("PRIMARY") || def[0].Is("UNIQUE") || def[0].Is("FOREIGN") || def[0].Is("CHECK") || def[0].Is("INDEX"))
                    continue; // added after the columns are known
                outDefs.Add(ColumnDefinition(def, identities));
            }
            foreach (var def in defs)
            {
                if (def.Count == 0) continue;
                if (!(def[0].Is("CONSTRAINT") || def[0].Is("PRIMARY") || def[0].Is("UNIQUE") || def[0].Is("FOREIGN") || def[0].Is("CHECK"))) continue;
                var c = TableConstraint(def);
                if (c == null) continue;
                if (identities.Count > 0 && def.Any(x => x.Is("PRIMARY"))) continue; // the identity column is the key
                outDefs.Add(c);
            }
            string sql = "CREATE " + (temp ? "TEMP " : "") + "TABLE [" + table + "] (" + string.Join(", ", outDefs) + ")";
            RunSqlite(sql, vars);
            if (!temp)
            {
                ForgetTable(table);
                foreach (var (col, type) in identities) RecordIdentity(table, col, type);
            }
            AddDateTriggers(table, vars);
        }

        static bool IsDateType(SqlType t) => t.Name == "datetime" || t.Name == "smalldatetime" || t.Name == "datetime2" || t.Name == "date";

        /// <summary>
        /// SQL Server converts text written to a date column; here triggers rewrite such text
        /// into the one form the stand-in keeps, so that dates compare and sort as dates.
        /// </summary>
        void AddDateTriggers(string table, Dictionary<string, object> vars)
        {
            string schema = table.StartsWith("#") ? "temp." : "";
            foreach (var c in TableColumns(table).Values)
            {
                if (!IsDateType(c.Type)) continue;
                string conv = "tsql_convert('" + c.Type.Name + "', NEW.[" + c.Name + "], NULL)";
                string when = "WHEN typeof(NEW.[" + c.Name + "]) = 'text' AND NEW.[" + c.Name + "] IS NOT " + conv;
                string body = "BEGIN UPDATE [" + table + "] SET [" + c.Name + "] = " + conv + " WHERE rowid = NEW.rowid; END";
                RunSqlite("CREATE TRIGGER IF NOT EXISTS " + schema + "[" + DateTrigger(table, c.Name, "i") + "] AFTER INSERT ON [" + table + "] " + when + " " + body, vars);
                RunSqlite("CREATE TRIGGER IF NOT EXISTS " + schema + "[" + DateTrigger(table, c.Name, "u") + "] AFTER UPDATE OF [" + c.Name + "] ON [" + table + "] " + when + " " + body, vars);
            }
        }

        static string DateTrigger(string table, string column, string kind) => table + "$" + column + "$date" + kind;

        string ColumnDefinition(List<Tok> def, List<(string col, string type)> identities)
        {
            string name = def[0].Text;
            int i = 1;
            // type name: one or more words up to a constraint keyword or a parenthesis
            var typeWords = new List<string>();
            while (i < def.Count && def[i].IsName && !ColumnConstraintStarts.Contains(def[i].Text) && !def[i].Is("AS")) { typeWords.Add(def[i].Text); i++; }
            string typeText = string.Join(" ", typeWords);
            if (i < def.Count && def[i].Kind == TokKind.LParen)
            {
                int c = TSql.Close(def, i);
                typeText += "(" + string.Join("", def.GetRange(i + 1, c - i - 1).Select(x => x.Text)) + ")";
                i = c + 1;
            }
            if (typeWords.Count == 0 && i < def.Count && def[i].Is("AS"))
            {
                // computed column
                return "[" + name + "] " + TSql.Join(Translate(def.Skip(i).ToList(), null));
            }
            SqlType type = SqlType.Parse(typeText) ?? new SqlType { Name = "nvarchar", Length = -1 };
            var rest = new List<string>();
            bool identity = false;
            bool notNull = false;
            while (i < def.Count)
            {
                Tok t = def[i];
                if (t.Is("IDENTITY"))
                {
                    identity = true; i++;
                    if (i < def.Count && def[i].Kind == TokKind.LParen) i = TSql.Close(def, i) + 1;
                    continue;
                }
                if (t.Is("NOT") && i + 1 < def.Count && def[i + 1].Is("NULL")) { notNull = true; i += 2; continue; }
                if (t.Is("NOT") && i + 2 < def.Count && def[i + 1].Is("FOR") && def[i + 2].Is("REPLICATION")) { i += 3; continue; }
                if (t.Is("NULL")) { i++; continue; }
                if (t.Is("ROWGUIDCOL") || t.Is("SPARSE") || t.Is("CLUSTERED") || t.Is("NONCLUSTERED") || t.Is("FILESTREAM")) { i++; continue; }
                if (t.Is("COLLATE")) { i += 2; continue; }
                if (t.Is("CONSTRAINT")) { i += 2; continue; }
                if (t.Is("DEFAULT"))
                {
                    int j = i + 1;
                    int depth = 0;
                    var expr = new List<Tok>();
                    while (j < def.Count)
                    {
                        if (def[j].Kind == TokKind.LParen) depth++;
                        if (def[j].Kind == TokKind.RParen) depth--;
                        if (depth == 0 && expr.Count > 0 && def[j].Kind == TokKind.Word && ColumnConstraintStarts.Contains(def[j].Text)) break;
                        expr.Add(def[j]); j++;
                    }
                    rest.Add("DEFAULT (" + TSql.Join(Translate(expr, null)) + ")");
                    i = j;
                    continue;
                }
                if (t.Is("PRIMARY"))
                {
                    i += 2;
                    while (i < def.Count && (def[i].Is("CLUSTERED") || def[i].Is("NONCLUSTERED") || def[i].Is("ASC") || def[i].Is("DESC"))) i++;
                    if (!identity) rest.Add("PRIMARY KEY");
                    continue;
                }
                if (t.Is("UNIQUE")) { rest.Add("UNIQUE"); i++; while (i < def.Count && (def[i].Is("CLUSTERED") || def[i].Is("NONCLUSTERED"))) i++; continue; }
                if (t.Is("FOREIGN") || t.Is("REFERENCES") || t.Is("CHECK"))
                {
                    // references and checks are not enforced here
                    i++;
                    while (i < def.Count && !(def[i].Kind == TokKind.Word && ColumnConstraintStarts.Contains(def[i].Text) && !def[i].Is("NULL") && !def[i].Is("NOT")))
                    {
                        if (def[i].Kind == TokKind.LParen) { i = TSql.Close(def, i) + 1; continue; }
                        i++;
                    }
                    continue;
                }
                i++;
            }
            if (identity)
            {
                identities.Add((name, type.ToDeclaration()));
                return "[" + name + "] INTEGER PRIMARY KEY AUTOINCREMENT";
            }
            return "[" + name + "] " + SqliteDecl(type) + (notNull ? " NOT NULL" : "") + (rest.Count > 0 ? " " + string.Join(" ", rest) : "") + (type.IsString || type.Name == "uniqueidentifier" ? " COLLATE NOCASE" : "");
        }

        string TableConstraint(List<Tok> def)
        {
            int i = 0;
            string name = null;
            if (def[0].Is("CONSTRAINT")) { name = def[1].Text; i = 2; }
            if (i >= def.Count) return null;
            if (def[i].Is("PRIMARY") || def[i].Is("UNIQUE"))
            {
                string kind = def[i].Is("PRIMARY") ? "PRIMARY KEY" : "UNIQUE";
                int open = def.FindIndex(i, x => x.Kind == TokKind.LParen);
                if (open < 0) return null;
                int close = TSql.Close(def, open);
                var cols = def.GetRange(open + 1, close - open - 1).Where(x => !x.Is("ASC") && !x.Is("DESC"));
                return (name != null ? "CONSTRAINT [" + name + "] " : "") + kind + " (" + TSql.Join(cols) + ")";
            }
            return null; // foreign keys and checks are not enforced here
        }

        void Alter(List<Tok> st, Dictionary<string, object> vars, Action<Outcome> emit)
        {
            if (st.Count > 2 && st[1].Is("DATABASE"))
            {
                string db = st[2].Text;
                if (st.Any(x => x.Is("SINGLE_USER")) || st.Any(x => x.Is("OFFLINE"))) KillOthers(FindDatabase(db, out string real) != null ? real : db);
                emit(new Outcome());
                return;
            }
            if (st.Count < 4 || !st[1].Is("TABLE")) { Program.Log("  ignored ALTER"); emit(new Outcome()); return; }
            string table = st[2].Text;
            int i = 3;
            if (st[i].Is("WITH")) i += 2; // WITH CHECK / NOCHECK
            if (st[i].Is("ADD"))
            {
                var defs = TSql.SplitCommas(st.GetRange(i + 1, st.Count - i - 1));
                foreach (var def in defs)
                {
                    if (def.Count == 0) continue;
                    if (def[0].Is("CONSTRAINT") || def[0].Is("PRIMARY") || def[0].Is("UNIQUE") || def[0].Is("FOREIGN") || def[0].Is("CHECK") || def[0].Is("DEFAULT"))
                        continue; // constraints are not enforced here
                    var ids = new List<(string, string)>();
                    string col = ColumnDefinition(def, ids);
                    if (ids.Count > 0) col = "[" + def[0].Text + "] " + SqliteDecl(SqlType.Parse(ids[0].Item2));
                    if (col.Contains(" NOT NULL") && !col.Contains("DEFAULT")) col = col.Replace(" NOT NULL", "");
                    RunSqlite("ALTER TABLE [" + table + "] ADD COLUMN " + col, vars);
                }
                AddDateTriggers(table, vars);
                emit(new Outcome());
                return;
            }
            if (st[i].Is("DROP"))
            {
                if (st[i + 1].Is("COLUMN"))
                {
                    foreach (var c in TSql.SplitCommas(st.GetRange(i + 2, st.Count - i - 2)))
                    {
                        string column = c.Last(x => x.IsName).Text;
                        foreach (var row in RunSqliteQuiet("SELECT DISTINCT il.name FROM pragma_index_list(@t) il JOIN pragma_index_info(il.name) ii WHERE ii.name = @c COLLATE NOCASE AND il.origin = 'c'",
                            new Dictionary<string, object> { ["@t"] = table, ["@c"] = column }))
                            RunSqlite("DROP INDEX IF EXISTS [" + row[0] + "]", vars);
                        RunSqlite("DROP TRIGGER IF EXISTS [" + DateTrigger(table, column, "i") + "]", vars);
                        RunSqlite("DROP TRIGGER IF EXISTS [" + DateTrigger(table, column, "u") + "]", vars);
                        RunSqlite("ALTER TABLE [" + table + "] DROP COLUMN [" + column + "]", vars);
                    }
                }
                emit(new Outcome());
                return;
            }
            // ALTER COLUMN, CHECK/NOCHECK CONSTRAINT...: SQLite keeps no column types to change
            Program.Log("  ignored ALTER TABLE " + st[i].Text);
            emit(new Outcome());
        }

        void Drop(List<Tok> st, Dictionary<string, object> vars, Action<Outcome> emit)
        {
            string what = st[1].Upper;
            int i = 2;
            bool ifExists = false;
            if (i + 1 < st.Count && st[i].Is("IF") && st[i + 1].Is("EXISTS")) { ifExists = true; i += 2; }
            switch (what)
            {
                case "DATABASE":
                    foreach (var n in TSql.SplitCommas(st.GetRange(i, st.Count - i)))
                    {
                        if (ifExists && FindDatabase(n[0].Text, out _) == null) continue;
                        DropDatabase(n[0].Text);
                    }
                    emit(new Outcome());
                    return;
                case "TABLE":
                case "VIEW":
                    foreach (var n in TSql.SplitCommas(st.GetRange(i, st.Count - i)))
                    {
                        string table = n.Last(x => x.IsName).Text;
                        RunSqlite("DROP " + what + (ifExists ? " IF EXISTS" : "") + " [" + table + "]", vars);
                        if (what == "TABLE" && !table.StartsWith("#")) ForgetTable(table);
                    }
                    emit(new Outcome());
                    return;
                case "INDEX":
                    {
                        // DROP INDEX name ON table, or DROP INDEX table.name
                        string index, table;
                        int on = IndexAtDepth0(st, "ON");
                        if (on > 0) { index = st[on - 1].Text; table = st[on + 1].Text; }
                        else { var names = st.Skip(i).Where(x => x.IsName).ToList(); table = names[0].Text; index = names[names.Count - 1].Text; }
                        RunSqlite("DROP INDEX IF EXISTS [" + IndexName(table, index) + "]", vars);
                        emit(new Outcome());
                        return;
                    }
                default:
                    Program.Log("  ignored DROP " + what);
                    emit(new Outcome());
                    return;
            }
        }
    }
}
