// Stand-in for SQL Server: reads T-SQL text into tokens and statements, and rewrites the
// statements that EF6 and the project send into SQLite's dialect.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace SqlServerStandIn
{
    public enum TokKind { Word, Quoted, String, Number, Hex, Var, Op, LParen, RParen, Comma, Dot, Semi }

    public sealed class Tok
    {
        public TokKind Kind;
        public string Text;   // word as written, identifier name, string content, operator...
        public Tok(TokKind kind, string text) { Kind = kind; Text = text; }
        public string Upper => Text.ToUpperInvariant();
        public bool Is(string word) => (Kind == TokKind.Word) && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
        public bool IsName => Kind == TokKind.Word || Kind == TokKind.Quoted;
        public override string ToString() => Emit();

        public string Emit()
        {
            switch (Kind)
            {
                case TokKind.Quoted: return Text.Contains("]") ? "\"" + Text.Replace("\"", "\"\"") + "\"" : "[" + Text + "]";
                case TokKind.String: return "'" + Text.Replace("'", "''") + "'";
                case TokKind.Hex: return "X'" + Text + "'";
                default: return Text;
            }
        }
    }

    public static class TSql
    {
        public static List<Tok> Tokenize(string sql)
        {
            var list = new List<Tok>();
            int i = 0, n = sql.Length;
            while (i < n)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < n && sql[i + 1] == '*')
                {
                    int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    i = end < 0 ? n : end + 2; continue;
                }
                if ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'')
                {
                    var sb = new StringBuilder();
                    i++;
                    while (i < n)
                    {
                        if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                        sb.Append(sql[i++]);
                    }
                    list.Add(new Tok(TokKind.String, sb.ToString()));
                    continue;
                }
                if (c == '[')
                {
                    var sb = new StringBuilder();
                    i++;
                    while (i < n)
                    {
                        if (sql[i] == ']') { if (i + 1 < n && sql[i + 1] == ']') { sb.Append(']'); i += 2; continue; } i++; break; }
                        sb.Append(sql[i++]);
                    }
                    list.Add(new Tok(TokKind.Quoted, sb.ToString()));
                    continue;
                }
                if (c == '"')
                {
                    var sb = new StringBuilder();
                    i++;
                    while (i < n)
                    {
                        if (sql[i] == '"') { if (i + 1 < n && sql[i + 1] == '"') { sb.Append('"'); i += 2; continue; } i++; break; }
                        sb.Append(sql[i++]);
                    }
                    list.Add(new Tok(TokKind.Quoted, sb.ToString()));
                    continue;
                }
                if (c == '0' && i + 1 < n && (sql[i + 1] == 'x' || sql[i + 1] == 'X'))
                {
                    int s = i + 2; i = s;
                    while (i < n && Uri.IsHexDigit(sql[i])) i++;
                    string hex = sql.Substring(s, i - s);
                    if (hex.Length % 2 == 1) hex = "0" + hex;
                    list.Add(new Tok(TokKind.Hex, hex));
                    continue;
                }
                if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
                {
                    int s = i;
                    while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    if (i < n && (sql[i] == 'e' || sql[i] == 'E') && i + 1 < n && (char.IsDigit(sql[i + 1]) || sql[i + 1] == '-' || sql[i + 1] == '+'))
                    {
                        i += 2;
                        while (i < n && char.IsDigit(sql[i])) i++;
                    }
                    list.Add(new Tok(TokKind.Number, sql.Substring(s, i - s)));
                    continue;
                }
                if (c == '@' || c == '#' || char.IsLetter(c) || c == '_')
                {
                    int s = i; i++;
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++;
                    string w = sql.Substring(s, i - s);
                    list.Add(new Tok(c == '@' ? TokKind.Var : TokKind.Word, w));
                    continue;
                }
                switch (c)
                {
                    case '(': list.Add(new Tok(TokKind.LParen, "(")); i++; continue;
                    case ')': list.Add(new Tok(TokKind.RParen, ")")); i++; continue;
                    case ',': list.Add(new Tok(TokKind.Comma, ",")); i++; continue;
                    case '.': list.Add(new Tok(TokKind.Dot, ".")); i++; continue;
                    case ';': list.Add(new Tok(TokKind.Semi, ";")); i++; continue;
                }
                string[] ops = { "<>", "!=", ">=", "<=", "!<", "!>", "||", "+=", "-=" };
                string op = ops.FirstOrDefault(o => string.CompareOrdinal(sql, i, o, 0, 2) == 0);
                if (op != null) { list.Add(new Tok(TokKind.Op, op)); i += 2; continue; }
                list.Add(new Tok(TokKind.Op, c.ToString())); i++;
            }
            return list;
        }

        static readonly HashSet<string> StatementStarts = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "DECLARE", "SET", "IF", "EXEC", "EXECUTE",
            "PRINT", "TRUNCATE", "BEGIN", "COMMIT", "ROLLBACK", "USE", "WAITFOR", "RETURN", "GO", "ELSE", "MERGE", "WITH", "DBCC", "CHECKPOINT"
        };

        /// <summary>Splits a batch into statements: at semicolons, and where a new statement keyword starts at depth zero.</summary>
        public static List<List<Tok>> Split(List<Tok> toks)
        {
            var result = new List<List<Tok>>();
            var cur = new List<Tok>();
            int depth = 0;
            int segStart = 0;      // where the statement that decides splitting begins (after IF conditions)
            bool inIfCondition = false;
            for (int i = 0; i < toks.Count; i++)
            {
                Tok t = toks[i];
                bool tran = i + 1 < toks.Count && (toks[i + 1].Is("TRAN") || toks[i + 1].Is("TRANSACTION"));
                if (t.Kind == TokKind.Semi && depth <= 0)
                {
                    if (cur.Count > 0) result.Add(cur);
                    cur = new List<Tok>(); depth = 0; segStart = 0; inIfCondition = false;
                    continue;
                }
                if (depth == 0 && t.Kind == TokKind.Word && StatementStarts.Contains(t.Text))
                {
                    if (cur.Count == 0) { }
                    else if (inIfCondition) { inIfCondition = false; segStart = cur.Count; }
                    else if (t.Is("ELSE") && cur.Count > 0 && cur[0].Is("IF")) { cur.Add(t); segStart = cur.Count; continue; }
                    else if (segStart < cur.Count && StartsNew(cur.GetRange(segStart, cur.Count - segStart), t))
                    {
                        result.Add(cur);
                        cur = new List<Tok>(); segStart = 0;
                    }
                    if (t.Is("IF") && (cur.Count == 0 || segStart == cur.Count)) inIfCondition = true;
                }
                if (t.Kind == TokKind.LParen || t.Is("CASE") || (t.Is("BEGIN") && !tran)) depth++;
                if (t.Kind == TokKind.RParen || t.Is("END")) depth--;
                cur.Add(t);
            }
            if (cur.Count > 0) result.Add(cur);
            return result;
        }

        static bool StartsNew(List<Tok> cur, Tok t)
        {
            Tok first = cur[0];
            Tok prev = cur[cur.Count - 1];
            string w = t.Upper;
            if (prev.Kind == TokKind.Dot) return false;
            // IF cond statement: the statement after the condition belongs to the IF
            if (prev.Is("ON") && (w == "DELETE" || w == "UPDATE")) return false;
            if (w == "WITH") return false;
            if (w == "END") return false;
            switch (w)
            {
                case "SELECT":
                    if (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || prev.Kind == TokKind.LParen) return false;
                    if (first.Is("INSERT") && !cur.Any(x => x.Is("VALUES") || x.Is("SELECT"))) return false;
                    if ((first.Is("CREATE") || first.Is("ALTER")) && prev.Is("AS")) return false;
                    if (first.Is("WITH")) return !cur.Any(x => x.Is("SELECT"));
                    return true;
                case "SET":
                    if (first.Is("UPDATE") && !cur.Any(x => x.Is("SET"))) return false;
                    if (first.Is("ALTER")) return false;
                    return true;
                case "DROP":
                case "ROLLBACK":
                    if (first.Is("ALTER") || prev.Is("WITH")) return false;
                    return true;
                case "EXEC":
                case "EXECUTE":
                    if (first.Is("INSERT") && !cur.Any(x => x.Is("VALUES") || x.Is("SELECT"))) return false;
                    return true;
                case "UPDATE":
                case "DELETE":
                case "INSERT":
                    if (first.Is("WITH")) return cur.Any(x => x.Is("SELECT") || x.Is("INSERT") || x.Is("UPDATE") || x.Is("DELETE"));
                    return true;
                case "ELSE":
                    return true;
                default:
                    return true;
            }
        }

        /// <summary>Renders tokens back into text, one space apart.</summary>
        public static string Join(IEnumerable<Tok> toks) => string.Join(" ", toks.Select(t => t.Emit()));

        /// <summary>Splits tokens at commas of depth zero.</summary>
        public static List<List<Tok>> SplitCommas(List<Tok> toks)
        {
            var result = new List<List<Tok>>();
            var cur = new List<Tok>();
            int depth = 0;
            foreach (var t in toks)
            {
                if (t.Kind == TokKind.LParen) depth++;
                if (t.Kind == TokKind.RParen) depth--;
                if (t.Kind == TokKind.Comma && depth == 0) { result.Add(cur); cur = new List<Tok>(); continue; }
                cur.Add(t);
            }
            if (cur.Count > 0 || result.Count > 0) result.Add(cur);
            return result;
        }

        /// <summary>Index of the parenthesis closing the one at open.</summary>
        public static int Close(List<Tok> toks, int open)
        {
            int depth = 0;
            for (int i = open; i < toks.Count; i++)
            {
                if (toks[i].Kind == TokKind.LParen) depth++;
                if (toks[i].Kind == TokKind.RParen && --depth == 0) return i;
            }
            return toks.Count - 1;
        }

        /// <summary>Removes dbo./[dbo]. and database.. qualifiers, leaving the object name.</summary>
        public static List<Tok> StripSchemas(List<Tok> toks)
        {
            var r = new List<Tok>();
            for (int i = 0; i < toks.Count; i++)
            {
                Tok t = toks[i];
                bool nextDot = i + 1 < toks.Count && toks[i + 1].Kind == TokKind.Dot;
                if (t.IsName && nextDot && (r.Count == 0 || r[r.Count - 1].Kind != TokKind.Dot) && !(t.Kind == TokKind.Word && (t.Is("EXEC") || t.Is("EXECUTE") || t.Is("FROM") || t.Is("JOIN") || t.Is("INTO") || t.Is("TABLE") || t.Is("UPDATE"))))
                {
                    string name = t.Text.ToLowerInvariant();
                    bool dotdot = i + 2 < toks.Count && toks[i + 2].Kind == TokKind.Dot;
                    if (name == "dbo" || dotdot || (i + 3 < toks.Count && toks[i + 2].IsName && toks[i + 3].Kind == TokKind.Dot && toks[i + 2].Text.Equals("dbo", StringComparison.OrdinalIgnoreCase)))
                    {
                        // skip "x." and, for "db..x" or "db.dbo.x", the rest of the qualifier
                        i++;
                        while (i + 1 < toks.Count && (toks[i + 1].Kind == TokKind.Dot || (toks[i + 1].IsName && toks[i + 1].Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 2 < toks.Count && toks[i + 2].Kind == TokKind.Dot)))
                            i++;
                        continue;
                    }
                }
                r.Add(t);
            }
            return r;
        }

        /// <summary>The object name a multi-part name string such as "[dbo].[Jobs]" stands for.</summary>
        public static string ObjectName(string text)
        {
            var toks = Tokenize(text).Where(t => t.IsName).ToList();
            return toks.Count == 0 ? text : toks[toks.Count - 1].Text;
        }
    }
}
