// Part of the SQL Server stand-in: splits T-SQL into statements and rewrites the few T-SQL forms that
// PostgreSQL lacks. Everything else goes to PostgreSQL as written, so wrong T-SQL stays wrong.
using System.Text;
using Npgsql;
using NpgsqlTypes;

/// <summary>
/// Turns T-SQL text into tokens (kind, text, offset), splits the tokens into statements, and
/// rewrites each statement into PostgreSQL text. Program.Load and Session.Exec call Lex, then
/// Split, then Rewrite. FromClause reads an already rewritten select for browse mode.
/// </summary>
record Tok(char K, string T, int P = 0); // K: w word, q quoted name, s string literal, p @parameter, n number, ' ' blank/comment, o symbol

static class Sql
{
    static char At(string s, int i) => i < s.Length ? s[i] : '\0';
    static bool IsId(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '$' || c == '#';

    public static List<Tok> Lex(string s)
    {
        var r = new List<Tok>();
        int i = 0;
        while (i < s.Length)
        {
            char c = s[i];
            int st = i;
            if (char.IsWhiteSpace(c)) { while (i < s.Length && char.IsWhiteSpace(s[i])) i++; r.Add(new(' ', s[st..i], st)); }
            else if (c == '-' && At(s, i + 1) == '-') { while (i < s.Length && s[i] != '\n') i++; r.Add(new(' ', s[st..i], st)); }
            else if (c == '/' && At(s, i + 1) == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? s.Length : e + 2; r.Add(new(' ', s[st..i], st)); }
            else if (c == '\'' || ((c == 'N' || c == 'n') && At(s, i + 1) == '\''))
            {
                if (c != '\'') st = ++i; // N'...' is a plain string in PostgreSQL
                for (i++; i < s.Length; i++)
                    if (s[i] == '\'') { if (At(s, i + 1) == '\'') i++; else { i++; break; } }
                r.Add(new('s', s[st..i], st));
            }
            else if (c == '[' || c == '"')
            {
                char end = c == '[' ? ']' : '"';
                var sb = new StringBuilder();
                for (i++; i < s.Length; i++)
                    if (s[i] == end) { if (At(s, i + 1) == end) sb.Append(s[++i]); else { i++; break; } }
                    else sb.Append(s[i]);
                r.Add(new('q', sb.ToString(), st));
            }
            else if (c == '@') { for (i++; i < s.Length && (IsId(s[i]) || s[i] == '@'); i++) ; r.Add(new('p', s[st..i], st)); }
            else if (char.IsDigit(c) || (c == '.' && char.IsDigit(At(s, i + 1))))
            { while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '.')) i++; r.Add(new('n', s[st..i], st)); }
            else if (char.IsLetter(c) || c == '_' || c == '#') { while (i < s.Length && IsId(s[i])) i++; r.Add(new('w', s[st..i], st)); }
            else { i++; r.Add(new('o', c.ToString(), st)); }
        }
        return r;
    }

    public static int Next(List<Tok> t, int i) { do i++; while (i < t.Count && t[i].K == ' '); return i; }
    public static string Lw(List<Tok> t, int i) => i < t.Count && t[i].K != 's' && t[i].K != 'q' ? t[i].T.ToLowerInvariant() : "";
    public static string FirstWord(List<Tok> t) { int i = t.Count > 0 && t[0].K == ' ' ? Next(t, 0) : 0; return Lw(t, i); }

    // Statements end at ';' and around "SET option ON|OFF" (the client appends "SET FMTONLY OFF;"
    // straight after the user's SQL). In a schema file a new CREATE/INSERT/... also starts one.
    public static List<List<Tok>> Split(List<Tok> t, bool ddl)
    {
        var res = new List<List<Tok>>();
        var cur = new List<Tok>();
        string prev = "";
        void Flush() { if (cur.Exists(k => k.K != ' ')) res.Add(cur); cur = new List<Tok>(); prev = ""; }
        for (int i = 0, depth = 0; i < t.Count; i++)
        {
            var k = t[i];
            string lw = Lw(t, i);
            if (lw == "(") depth++;
            else if (lw == ")") depth--;
            if (depth == 0 && lw == ";") { Flush(); continue; }
            if (depth == 0 && lw == "set" && Lw(t, Next(t, Next(t, i))) is "on" or "off")
            {
                Flush();
                int e = Next(t, Next(t, i));
                cur.AddRange(t.GetRange(i, e - i + 1));
                Flush();
                i = e;
                continue;
            }
            if (ddl && depth == 0 && prev != "" && prev != "on" && prev != "for" && lw is "create" or "insert" or "alter" or "drop" or "update" or "delete")
                Flush();
            cur.Add(k);
            if (k.K != ' ') prev = lw;
        }
        Flush();
        return res;
    }

    /// <summary>
    /// Quoted names are folded to lower case, so [Name] and [NAME] reach the same PostgreSQL
    /// column. In SQL Server, whether such names match depends on the collation.
    /// </summary>
    public static string Quote(string name) => "\"" + name.ToLowerInvariant().Replace("\"", "\"\"") + "\"";

    static readonly HashSet<string> NotAlias = new() { "where", "inner", "left", "right", "full", "outer", "cross", "join", "on", "order", "group", "having", "limit", "union", "natural", "," };

    // For browse mode: where the top-level FROM starts in a (rewritten) select, and the name or alias by
    // which each table is referenced there (null for a table referenced twice); -1 where that does not fit.
    public static int FromClause(List<Tok> t, Dictionary<string, string> refs)
    {
        int from = -1;
        for (int i = 0, depth = 0; i < t.Count; i++)
        {
            string lw = Lw(t, i);
            if (lw == "(") depth++;
            else if (lw == ")") depth--;
            if (depth != 0) continue;
            if (lw is "distinct" or "group" or "union" or "intersect" or "except") return -1;
            if (lw == "from" && from < 0) from = i;
            if (from < 0 || !(lw is "from" or "join" or ",")) continue;
            int j = Next(t, i);
            if (j >= t.Count || t[j].K is not ('w' or 'q')) continue;
            if (Lw(t, Next(t, j)) == ".") j = Next(t, Next(t, j));
            string name = t[j].K == 'q' ? t[j].T.ToLowerInvariant() : Lw(t, j), rf = t[j].K == 'q' ? Quote(t[j].T) : t[j].T;
            int k = Next(t, j);
            if (Lw(t, k) == "as") k = Next(t, k);
            if (k < t.Count && t[k].K is 'w' or 'q' && !NotAlias.Contains(Lw(t, k))) rf = t[k].K == 'q' ? Quote(t[k].T) : t[k].T;
            refs[name] = refs.ContainsKey(name) ? null : rf;
        }
        return from;
    }

    // T-SQL column types that PostgreSQL spells otherwise (schema files only).
    static readonly Dictionary<string, string> Types = new()
    {
        ["bit"] = "boolean", ["datetime"] = "timestamp", ["datetime2"] = "timestamp", ["smalldatetime"] = "timestamp",
        ["nvarchar"] = "varchar", ["nchar"] = "char", ["ntext"] = "text", ["money"] = "numeric(19,4)",
        ["smallmoney"] = "numeric(10,4)", ["float"] = "double precision", ["tinyint"] = "smallint",
        ["uniqueidentifier"] = "uuid", ["image"] = "bytea", ["varbinary"] = "bytea",
    };

    // Rewrites one statement: [name] and "name" -> "lower-case name", @p -> $n (adding the parameter to
    // used), isnull -> tsql_isnull, getdate() -> localtimestamp(2), datediff(part, ...) -> tsql_datediff('part', ...),
    // SELECT TOP n -> LIMIT n, count(...) -> count(...)::int, dbo. dropped; with ddl also the column types and IDENTITY(1,1).
    public static string Rewrite(List<Tok> t, Dictionary<string, (NpgsqlDbType, object)> prm, List<NpgsqlParameter> used, bool ddl)
    {
        var sb = new StringBuilder();
        var map = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        string limit = null, prev = "";
        var counts = new Stack<int>();
        for (int i = 0, depth = 0; i < t.Count; i++)
        {
            var k = t[i];
            if (k.K == ' ') { sb.Append(k.T); continue; }
            string lw = Lw(t, i), o = k.T;
            if (lw == "(") depth++;
            else if (lw == ")" && depth-- > 0 && counts.Count > 0 && counts.Peek() == depth + 1) { counts.Pop(); o = ")::int"; } // COUNT gives int
            int j = Next(t, i);
            if ((k.K == 'q' || lw == "dbo") && k.T.Equals("dbo", StringComparison.OrdinalIgnoreCase) && Lw(t, j) == ".") { i = j; continue; }
            if (k.K == 'q') o = Quote(k.T);
            else if (k.K == 'p' && prm != null && prm.TryGetValue(k.T, out var p))
            {
                if (!map.TryGetValue(k.T, out int n))
                {
                    used.Add(new NpgsqlParameter { NpgsqlDbType = p.Item1, Value = p.Item2 });
                    map[k.T] = n = used.Count;
                }
                o = "$" + n;
            }
            else if (k.K == 'w')
            {
                string nx = Lw(t, j);
                if (lw == "isnull" && nx == "(") o = "tsql_isnull";
                else if (lw == "count" && nx == "(") counts.Push(depth + 1);
                else if (lw == "getdate" && nx == "(" && Lw(t, Next(t, j)) == ")") { o = "localtimestamp(2)"; i = Next(t, j); }
                else if (lw == "datediff" && nx == "(" && t[Next(t, j)].K == 'w' && Lw(t, Next(t, Next(t, j))) == ",")
                { i = Next(t, j); depth++; o = "tsql_datediff('" + Lw(t, i) + "'"; }
                else if (lw == "top" && prev is "select" or "distinct")
                {
                    if (t[j].K == 'n') { limit = t[j].T; i = j; continue; }
                    if (nx == "(" && Lw(t, Next(t, Next(t, j))) == ")") { i = Next(t, Next(t, j)); limit = t[Next(t, j)].T; continue; }
                }
                else if (ddl && lw == "identity" && nx == "(")
                {
                    while (Lw(t, i) != ")" && i < t.Count) i++;
                    // The seed and step written inside IDENTITY(...) are skipped, so every
                    // identity column here starts at 1 and steps by 1, whatever the T-SQL asked
                    // for.
                    o = "generated by default as identity";
                }
                else if (ddl && Types.TryGetValue(lw, out var ty) && (prev == "q" || prev.Length > 0 && char.IsLetter(prev[0])))
                {
                    o = ty;
                    if (nx == "(" && (ty is "bytea" || Lw(t, Next(t, j)) == "max"))
                    {
                        if (ty != "bytea") o = "text";
                        for (i = j; i < t.Count && Lw(t, i) != ")"; i++) ;
                    }
                }
            }
            sb.Append(o);
            prev = k.K == 'q' ? "q" : lw;
        }
        string sql = sb.ToString().TrimEnd();
        return limit == null ? sql : sql + " LIMIT " + limit;
    }
}
