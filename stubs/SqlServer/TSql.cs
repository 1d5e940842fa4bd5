// Stand-in for Microsoft SQL Server: the light T-SQL -> PostgreSQL rewrite (token based; no SQL parser).
using System.Text;
using System.Text.RegularExpressions;

enum TokKind { Ws, Word, Str, Quo, Num, Pun }

record struct Tok(TokKind K, string S)
{
    public string U => S.ToUpperInvariant();
    public bool Is(string s) => K is TokKind.Word or TokKind.Pun && string.Equals(S, s, StringComparison.OrdinalIgnoreCase);
}

static class TSql
{
    public static List<Tok> Lex(string s)
    {
        var r = new List<Tok>();
        for (int i = 0, j; i < s.Length; i = j)
        {
            char c = s[i]; j = i + 1; TokKind k;
            if (char.IsWhiteSpace(c)) { while (j < s.Length && char.IsWhiteSpace(s[j])) j++; k = TokKind.Ws; }
            else if (c == '-' && At(s, j, '-')) { while (j < s.Length && s[j] != '\n') j++; k = TokKind.Ws; }
            else if (c == '/' && At(s, j, '*')) { j = s.IndexOf("*/", j + 1, StringComparison.Ordinal); j = j < 0 ? s.Length : j + 2; k = TokKind.Ws; }
            else if (c == '\'' || c is 'N' or 'n' && At(s, j, '\'')) { j = Close(s, c == '\'' ? j : j + 1, '\''); k = TokKind.Str; }
            else if (c == '[') { j = Close(s, j, ']'); k = TokKind.Quo; }
            else if (c == '"') { j = Close(s, j, '"'); k = TokKind.Quo; }
            else if (char.IsDigit(c) || c == '.' && j < s.Length && char.IsDigit(s[j]))
            { while (j < s.Length && (char.IsLetterOrDigit(s[j]) || s[j] == '.')) j++; k = TokKind.Num; }
            else if (char.IsLetter(c) || c is '_' or '@' or '#')
            { while (j < s.Length && (char.IsLetterOrDigit(s[j]) || s[j] is '_' or '@' or '#' or '$')) j++; k = TokKind.Word; }
            else k = TokKind.Pun;
            r.Add(new Tok(k, s[i..j]));
        }
        return r;
    }

    static bool At(string s, int j, char c) => j < s.Length && s[j] == c;

    static int Close(string s, int j, char q)
    {
        while (j < s.Length)
            if (s[j++] == q) { if (j < s.Length && s[j] == q) j++; else break; }
        return j;
    }

    public static List<Tok> Sig(IEnumerable<Tok> t) => t.Where(x => x.K != TokKind.Ws).ToList();

    // Splits a batch into statements: at ';' and where a statement keyword starts a new statement.
    public static List<List<Tok>> Split(List<Tok> toks)
    {
        var all = new List<List<Tok>>();
        var cur = new List<Tok>();
        var top = new List<string>();   // the words of the current statement outside parentheses
        int depth = 0;
        foreach (var t in toks)
        {
            if (t.K == TokKind.Pun && t.S == ";" && depth == 0) { Flush(); continue; }
            if (t.K == TokKind.Pun) depth += t.S == "(" ? 1 : t.S == ")" ? -1 : 0;
            else if (t.K == TokKind.Word && depth == 0)
            {
                if (Starts(t.U, top)) Flush();
                top.Add(t.U);
            }
            if (t.K != TokKind.Ws || cur.Count > 0) cur.Add(t);
        }
        Flush();
        return all;

        void Flush()
        {
            if (cur.Any(x => x.K != TokKind.Ws)) all.Add(cur);
            cur = new(); top = new(); depth = 0;
        }
    }

    static bool Starts(string w, List<string> top)
    {
        if (top.Count == 0) return false;
        string first = top[0], prev = top[^1];
        if (first is "CREATE" or "ALTER" or "GRANT" or "REVOKE" or "MERGE") return false;
        bool dml = top.Skip(1).Any(x => x is "SELECT" or "INSERT" or "UPDATE" or "DELETE");
        switch (w)
        {
            case "SELECT":
                if (prev is "UNION" or "ALL" or "EXCEPT" or "INTERSECT") return false;
                if (first == "INSERT" && !top.Contains("VALUES") && !top.Contains("SELECT")) return false;
                return !(first == "WITH" && !dml);
            case "INSERT" or "UPDATE" or "DELETE":
                return prev is not ("ON" or "FOR") && !(first == "WITH" && !dml);
            case "SET":
                return !(first == "UPDATE" && !top.Skip(1).Contains("SET"));
            case "EXEC" or "EXECUTE" or "DECLARE" or "PRINT" or "TRUNCATE" or "COMMIT" or "ROLLBACK" or "SAVE" or "BEGIN"
                or "CREATE" or "DROP" or "ALTER":
                return true;
            default: return false;
        }
    }

    // Splits tokens at commas outside parentheses.
    public static List<List<Tok>> Commas(List<Tok> t)
    {
        var r = new List<List<Tok>> { new() };
        int depth = 0;
        foreach (var x in t)
        {
            if (x.K == TokKind.Pun) depth += x.S == "(" ? 1 : x.S == ")" ? -1 : 0;
            if (x.K == TokKind.Pun && x.S == "," && depth == 0) r.Add(new());
            else r[^1].Add(x);
        }
        return r;
    }

    public static string Ident(string name) =>
        Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]*$") ? name : "\"" + name.Replace("\"", "\"\"") + "\"";

    // The parts of a (multi-part) name such as [db].dbo.[name]; an omitted part is "".
    public static List<string> NameParts(IEnumerable<Tok> t)
    {
        var parts = new List<string> { "" };
        foreach (var x in t)
            if (x.K == TokKind.Pun && x.S == ".") parts.Add("");
            else parts[^1] += x.K == TokKind.Quo ? x.S[1..^1] : x.S;
        return parts;
    }

    // Rewrites one statement for PostgreSQL. param maps a @variable to its PostgreSQL parameter ($n).
    public static string Rewrite(List<Tok> t, Func<string, string> param, int tranCount, int rowCount)
    {
        var sb = new StringBuilder();
        var limits = new Dictionary<int, string>();
        int depth = 0;
        string prevWord = "";
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i];
            string u = x.U;
            switch (x.K)
            {
                case TokKind.Ws: sb.Append(x.S.StartsWith("--") || x.S.StartsWith("/*") ? " " : x.S); continue;
                case TokKind.Str: sb.Append(x.S[0] == '\'' ? x.S : x.S[1..]); break;
                case TokKind.Quo: sb.Append(x.S[0] == '[' ? Ident(x.S[1..^1].Replace("]]", "]")) : x.S); break;
                case TokKind.Num: sb.Append(u.StartsWith("0X") ? $"'\\x{x.S[2..]}'::bytea" : x.S); break;
                case TokKind.Pun:
                    if (x.S == "(") depth++;
                    if (x.S == ")") { if (limits.Remove(depth, out var l)) sb.Append(" LIMIT " + l); depth--; }
                    // Only a + next to a string literal becomes ||. SQL Server also concatenates
                    // with + when both operands are string-typed columns or variables, but this
                    // stub leaves those as +, so PostgreSQL treats them as addition.
                    if (x.S == "+" && (Near(t, i, -1)?.K == TokKind.Str || Near(t, i, 1)?.K == TokKind.Str)) { sb.Append("||"); break; }
                    sb.Append(x.S);
                    break;
                case TokKind.Word:
                    // @@ERROR always becomes 0 here, whereas SQL Server returns the error number
                    // of the previous statement. @@IDENTITY and SCOPE_IDENTITY() both become
                    // PostgreSQL's lastval(). Unlike SCOPE_IDENTITY, lastval() is not limited to
                    // the current scope, and it raises an error instead of giving NULL when no
                    // sequence value has been drawn in the session.
                    if (u.StartsWith("@@"))
                        sb.Append(u switch
                        {
                            "@@IDENTITY" => "lastval()",
                            "@@TRANCOUNT" => tranCount.ToString(),
                            "@@ROWCOUNT" => rowCount.ToString(),
                            "@@ERROR" => "0",
                            _ => throw new TdsError(50000, $"{x.S} is not supported by the SQL Server stand-in."),
                        });
                    else if (u[0] == '@') sb.Append(param(x.S[1..]));
                    else if (u == "SCOPE_IDENTITY" && NextIs(t, ref i, "(", ")")) sb.Append("lastval()::numeric(38,0)");
                    else if (u == "ISNULL" && Near(t, i, 1)?.S == "(") sb.Append("COALESCE");
                    else if (u is "DATEADD" or "DATEDIFF" or "DATEPART" && Near(t, i, 1)?.S == "(" && Near(t, i, 2) is { K: TokKind.Word } part)
                    {
                        sb.Append(x.S).Append("('").Append(part.S).Append('\'');
                        i = t.IndexOf(part, i);
                    }
                    else if (u == "TOP" && prevWord is "SELECT" or "DISTINCT" or "ALL")
                    {
                        int j = t.FindIndex(i + 1, y => y.K != TokKind.Ws);
                        if (t[j].S == "(")
                        {
                            int end = j, d = 0;
                            do d += t[end].S == "(" ? 1 : t[end].S == ")" ? -1 : 0; while (d > 0 && ++end < t.Count);
                            limits[depth] = Rewrite(t.GetRange(j, end - j + 1), param, tranCount, rowCount);
                            i = end;
                        }
                        else { limits[depth] = t[j].S; i = j; }
                        continue;
                    }
                    else sb.Append(x.S);
                    prevWord = u;
                    continue;
            }
            prevWord = "";
        }
        if (limits.Remove(0, out var l0)) sb.Append(" LIMIT " + l0);
        return sb.ToString();
    }

    // The significant token dir steps before (-1) or after (+1) t[i].
    static Tok? Near(List<Tok> t, int i, int dir)
    {
        for (int n = Math.Abs(dir), j = i + Math.Sign(dir); j >= 0 && j < t.Count; j += Math.Sign(dir))
            if (t[j].K != TokKind.Ws && --n == 0) return t[j];
        return null;
    }

    static bool NextIs(List<Tok> t, ref int i, params string[] s)
    {
        int j = i;
        foreach (var x in s)
        {
            j = t.FindIndex(j + 1, y => y.K != TokKind.Ws);
            if (j < 0 || t[j].S != x) return false;
        }
        i = j;
        return true;
    }

    // Identifiers as the text spells them: lower case -> spelling, for those with a capital letter.
    public static Dictionary<string, string> Spellings(List<Tok> t)
    {
        var r = new Dictionary<string, string>();
        foreach (var x in t)
        {
            string? s = x.K == TokKind.Word && x.S[0] != '@' && x.S[0] != '#' ? x.S : x.K == TokKind.Quo ? x.S[1..^1] : null;
            if (s != null && s != s.ToLowerInvariant()) r.TryAdd(s.ToLowerInvariant(), s);
        }
        return r;
    }
}

sealed class TdsError(int number, string message) : Exception(message)
{
    public int Number { get; } = number;
}
