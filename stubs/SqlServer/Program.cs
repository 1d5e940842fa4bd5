// Stand-in for Microsoft SQL Server. A small TDS 7.4 server (written from MS-TDS) for Mono's
// System.Data.SqlClient: PRELOGIN (answered "no encryption"), LOGIN7, SQL batches, RPC (stored
// procedures with output parameters; sp_executesql, sp_prepexec, sp_prepare, sp_execute,
// sp_unprepare), transaction-manager requests and bulk load. Each statement goes to PostgreSQL
// through Npgsql after a light T-SQL rewrite (TSql.cs); a procedure is a PostgreSQL function.
// One PostgreSQL connection per client connection, to the database the client names (Initial
// Catalog), opened anew for each login (not pooled: the server may have ended a pooled one). Any
// login and password are accepted. Database/Create.sql makes schema dbo and the helper functions
// (getdate(), dateadd(), ...).
//
// Start:  dotnet run --project stubs/SqlServer -- 1433
//   port: the first argument, else env TDS_PORT, else 1433; listens on 127.0.0.1
//   PostgreSQL: env PG_CONNECTION, default Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres
using System.Collections.Concurrent;
using System.Data;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
int port = args.Length > 0 ? int.Parse(args[0])
    : int.TryParse(Environment.GetEnvironmentVariable("TDS_PORT"), out var envPort) ? envPort : 1433;
string pgConn = Environment.GetEnvironmentVariable("PG_CONNECTION") ?? "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres";
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => new Session(client, pgConn).Run()) { IsBackground = true }.Start();
}

record Param(string Name, int Status, Col Col, object? Value)
{
    public bool ByRef => (Status & 1) != 0;
}

sealed class Result
{
    public List<Col>? Cols;
    public readonly List<object?[]> Rows = new();
    public int Affected = -1;
}

// One client connection.
sealed class Session(TcpClient client, string pgConn)
{
    // Identifier spellings (lower case -> as written) from every text seen, to restore result column names.
    static readonly ConcurrentDictionary<string, string> Spelling = new();
    readonly NetworkStream net = client.GetStream();
    NpgsqlConnection? pg;
    Wr w = new();
    int packetSize = 4096, nextHandle = 1, rowCount;
    long txDesc;
    bool inTx, fmtOnly, noCount, harvested;
    string bulkTable = "";
    Dictionary<string, string> local = new();
    readonly HashSet<string> savepoints = new();
    readonly Dictionary<int, (string Sql, string Decl)> prepared = new();
    readonly Dictionary<string, (bool RetSet, HashSet<string> Inputs)> procs = new(StringComparer.OrdinalIgnoreCase);

    public void Run()
    {
        try
        {
            for (byte[]? data; (data = Read(out int type, out int status)) != null; Send())
            {
                w = new Wr();
                // Status bit 0x08 asks for a connection reset. Here that only rolls back an open
                // transaction and turns FMTONLY and NOCOUNT off, whereas SQL Server restores the
                // whole session state.
                if ((status & 0x08) != 0) Reset();
                switch (type)
                {
                    case 0x12: PreLogin(); break;
                    case 0x10: if (!Login(data)) { Send(); return; } break;
                    case 0x01: Batch(data); break;
                    case 0x03: Rpc(data); break;
                    case 0x0E: TxRequest(data); break;
                    case 0x07: BulkLoad(data); break;
                    // An attention (cancel) is answered with DONE at once. Requests are handled
                    // one at a time, so nothing is running that could be stopped, whereas SQL
                    // Server interrupts the running batch.
                    case 0x06: w.Done(0xFD, 0x20, 0, 0); break;
                    default: Fail(new TdsError(50000, $"TDS message type {type} is not supported."), ""); w.Done(0xFD, 2, 0, 0); break;
                }
            }
        }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { client.Close(); pg?.Dispose(); }
    }

    byte[]? Read(out int type, out int status)
    {
        var ms = new MemoryStream();
        var h = new byte[8];
        type = status = 0;
        for (bool first = true; ; first = false)
        {
            if (!Fill(h)) return null;
            if (first) { type = h[0]; status = h[1]; }
            var body = new byte[(h[2] << 8 | h[3]) - 8];
            if (!Fill(body)) return null;
            ms.Write(body);
            if ((h[1] & 1) != 0) return ms.ToArray();
        }
    }

    bool Fill(byte[] b)
    {
        for (int n = 0, r; n < b.Length; n += r)
            if ((r = net.Read(b, n, b.Length - n)) == 0) return false;
        return true;
    }

    // Sends the response built in w as packets of type 4 (tabular result).
    void Send()
    {
        var data = w.S.ToArray();
        int off = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(packetSize - 8, data.Length - off);
            var p = new byte[n + 8];
            p[0] = 4; p[1] = (byte)(off + n >= data.Length ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = id++;
            Array.Copy(data, off, p, 8, n);
            net.Write(p);
            off += n;
        } while (off < data.Length);
    }

    void PreLogin() =>
        // Options VERSION, ENCRYPTION (2: not supported), INSTOPT, MARS; then their data.
        w.Bytes(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 11, 0, 0, 0, 0, 0, 2, 0, 0 });

    bool Login(byte[] d)
    {
        string db = new Rd(d, BitConverter.ToUInt16(d, 68)).Str(BitConverter.ToUInt16(d, 70));
        try
        {
            pg = new NpgsqlConnection(new NpgsqlConnectionStringBuilder(pgConn) { Database = db, Pooling = false }.ConnectionString);
            pg.Open();
        }
        catch (Exception e)
        {
            w.Message(0xAA, 4060, 11, $"Cannot open database \"{db}\" requested by the login. {e.Message}", "");
            w.Done(0xFD, 2, 0, 0);
            return false;
        }
        int size = BitConverter.ToInt32(d, 8);
        if (size >= 512) packetSize = Math.Min(size, 32767);
        w.EnvChange(1, db, "master");
        w.EnvChange(7, Tds.Collation, []);
        // The language is always reported as us_english, whatever the login asks for.
        w.EnvChange(2, "us_english", "");
        w.Token(0xAD, () => { w.U8(1); w.Bytes([0x74, 0, 0, 4]); w.BVarChar("SQL Server stand-in"); w.Bytes([11, 0, 0, 0]); });
        w.EnvChange(4, packetSize.ToString(), packetSize.ToString());
        w.Done(0xFD, 0, 0, 0);
        return true;
    }

    void Reset()
    {
        if (inTx) { Raw("ROLLBACK"); inTx = false; }
        fmtOnly = noCount = false;
    }

    void Batch(byte[] d)
    {
        int h = BitConverter.ToInt32(d, 0);
        bool ok = RunText(Encoding.Unicode.GetString(d, h, d.Length - h), new(StringComparer.OrdinalIgnoreCase), 0xFD, "");
        if (ok && w.LastDone + 12 == w.S.Length) w.EndDone(); else w.Done(0xFD, ok ? 0 : 2, 0, 0);
    }

    // Runs the statements of a T-SQL text, writing their results; false after an error (which ends it).
    bool RunText(string text, Dictionary<string, object?> vars, int tok, string proc)
    {
        var toks = TSql.Lex(text);
        local = TSql.Spellings(toks);
        foreach (var kv in local) Spelling.TryAdd(kv.Key, kv.Value);
        foreach (var st in TSql.Split(toks))
        {
            try { Statement(st, vars, tok); }
            catch (Exception e) { Fail(e, proc); return false; }
        }
        return true;
    }

    void Statement(List<Tok> st, Dictionary<string, object?> vars, int tok)
    {
        var s = TSql.Sig(st);
        string kw = s[0].U, k2 = s.Count > 1 ? s[1].U : "";
        switch (kw)
        {
            case "SET" when k2.StartsWith('@'): Assign(st, Next(st, 0), vars); return;
            case "SET":   // options: only FMTONLY and NOCOUNT change anything here
                if (k2 is "FMTONLY" or "NOCOUNT" && s.Count > 2) { bool on = s[2].U == "ON"; if (k2 == "FMTONLY") fmtOnly = on; else noCount = on; }
                return;
            case "DECLARE":
                foreach (var part in TSql.Commas(st.Skip(1).ToList()))
                {
                    var ps = TSql.Sig(part);
                    if (ps.Count == 0 || !ps[0].S.StartsWith('@')) continue;
                    vars[ps[0].S[1..]] = null;
                    if (TopFind(part, 0, "=") > 0) Assign(part, 0, vars);
                }
                return;
            // PRINT sends nothing back, whereas SQL Server returns the text to the client as an
            // informational message.
            case "PRINT": return;
            case "BEGIN": if (k2 is "TRAN" or "TRANSACTION") Begin(2); return;
            case "COMMIT": Commit(); return;
            case "ROLLBACK": Rollback(s.Count > 2 ? s[2].S : ""); return;
            case "SAVE": Save(s[^1].S); return;
            case "EXEC" or "EXECUTE": Exec(st, vars, tok); return;
            case "INSERT" when k2 == "BULK":
                bulkTable = string.Join(".", TSql.NameParts(s.Skip(2).TakeWhile(x => x.S != "(")).Where(x => x != "").Select(TSql.Ident));
                w.Done(tok, 1, 0, 0);
                return;
        }
        if (kw == "SELECT" && k2.StartsWith('@') && !k2.StartsWith("@@") && s.Count > 2 && s[2].S == "=") { Assign(st, Next(st, 0), vars); return; }
        if (fmtOnly && kw is not ("SELECT" or "WITH")) return;
        var args = new List<object?>();
        Send(Pg(Rewrite(st, vars, args), args), tok, kw);
    }

    static int Next(List<Tok> t, int i) => t.FindIndex(i + 1, x => x.K != TokKind.Ws);

    // The index of word outside parentheses, from index from on; -1 if none.
    static int TopFind(List<Tok> t, int from, string word)
    {
        for (int i = from, d = 0; i < t.Count; i++)
        {
            if (t[i].S == "(") d++;
            else if (t[i].S == ")") d--;
            else if (d == 0 && t[i].Is(word)) return i;
        }
        return -1;
    }

    // "@a = expr, @b = expr [FROM ...]" (of SELECT, SET or DECLARE) from index start: runs it as a SELECT and sets the variables.
    void Assign(List<Tok> t, int start, Dictionary<string, object?> vars)
    {
        int end = TopFind(t, start, "FROM");
        if (end < 0) end = t.Count;
        var names = new List<string>();
        var sel = new List<Tok> { new(TokKind.Word, "SELECT"), new(TokKind.Ws, " ") };
        foreach (var item in TSql.Commas(t.GetRange(start, end - start)))
        {
            names.Add(TSql.Sig(item)[0].S[1..]);
            if (names.Count > 1) sel.Add(new(TokKind.Pun, ","));
            sel.AddRange(item.Skip(item.FindIndex(x => x.S == "=") + 1));
        }
        sel.AddRange(t.Skip(end));
        var args = new List<object?>();
        var r = Pg(Rewrite(sel, vars, args), args);
        if (r.Rows.Count > 0)
            for (int i = 0; i < names.Count; i++) vars[names[i]] = r.Rows[^1][i];
        rowCount = r.Rows.Count;
    }

    string Rewrite(List<Tok> t, Dictionary<string, object?> vars, List<object?> args)
    {
        var map = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        return TSql.Rewrite(t, name =>
        {
            if (!vars.TryGetValue(name, out var v)) throw new TdsError(137, $"Must declare the scalar variable \"@{name}\".");
            if (!map.TryGetValue(name, out int n)) { args.Add(v); map[name] = n = args.Count; }
            return "$" + n;
        }, inTx ? 1 : 0, rowCount);
    }

    // EXEC[UTE] [@status =] proc [arg | @name = arg [OUTPUT]], ...
    void Exec(List<Tok> t, Dictionary<string, object?> vars, int tok)
    {
        int i = Next(t, 0);
        string? statusVar = null;
        if (t[i].S.StartsWith('@') && Next(t, i) is var e and >= 0 && t[e].S == "=") { statusVar = t[i].S[1..]; i = Next(t, e); }
        int j = i;
        while (j < t.Count && t[j].K != TokKind.Ws && t[j].S != ",") j++;
        var parts = TSql.NameParts(t.GetRange(i, j - i));
        if (parts[^1].StartsWith("sp_tablecollations", StringComparison.OrdinalIgnoreCase))
        {
            var lit = t.First(x => x.K == TokKind.Str).S;
            TableCollations(lit[(lit.IndexOf('\'') + 1)..^1].Replace("''", "'"), tok);
            return;
        }
        var info = ProcInfo(parts[^1]);
        var args = new List<object?>();
        var call = new List<(string?, string)>();
        var outs = new List<(string Param, string Var)>();
        foreach (var item in TSql.Commas(t.GetRange(j, t.Count - j)))
        {
            var s = TSql.Sig(item);
            if (s.Count == 0) continue;
            string? pn = null;
            var val = item;
            if (s.Count > 2 && s[0].S.StartsWith('@') && s[1].S == "=") { pn = s[0].S[1..].ToLowerInvariant(); val = item.Skip(item.IndexOf(s[1]) + 1).ToList(); }
            var vs = TSql.Sig(val);
            if (vs[^1].U is "OUTPUT" or "OUT")
            {
                if (pn != null && vs.Count == 2 && vs[0].S.StartsWith('@')) outs.Add((pn, vs[0].S[1..]));
                if (pn != null && info != null && !info.Value.Inputs.Contains(pn)) continue;   // output only: not an argument
                val = val.Take(val.LastIndexOf(vs[^1])).ToList();
                vs.RemoveAt(vs.Count - 1);
            }
            if (vs.Count == 1 && vs[0].Is("DEFAULT")) continue;
            bool num = vs[^1].K == TokKind.Num && !vs[^1].U.StartsWith("0X");
            // A bare number goes as an untyped literal, so PostgreSQL fits it to the parameter's type.
            string expr = num && vs.Count == 1 ? $"'{vs[0].S}'" : num && vs.Count == 2 && vs[0].S == "-" ? $"'-{vs[1].S}'" : Rewrite(val, vars, args);
            call.Add((pn, expr));
        }
        var (set, row) = CallProc(parts, call, args);
        if (set != null) { Send(set, tok, "SELECT"); return; }
        foreach (var (pn, v) in outs)
            if (row.TryGetValue(pn, out var x)) vars[v] = x;
        if (statusVar != null) vars[statusVar] = Status(row);
        w.Done(tok, 1, 0, 0);
    }

    // Calls a procedure (a PostgreSQL function). One that returns a set answers a result set;
    // otherwise its single row gives the output parameters and the return status.
    (Result? Set, Dictionary<string, object?> Row) CallProc(List<string> parts, List<(string? Name, string Expr)> call, List<object?> args)
    {
        var info = ProcInfo(parts[^1]);
        string name = string.Join(".", parts.Skip(Math.Max(0, parts.Count - 2)).Where(x => x != "").Select(TSql.Ident));
        var r = Pg($"SELECT * FROM {name}({string.Join(", ", call.Select(c => c.Name == null ? c.Expr : $"\"{c.Name}\" => {c.Expr}"))})", args);
        var row = new Dictionary<string, object?>(StringComparer.OrdinalIgnoreCase);
        if (info is not { RetSet: false }) return (r, row);
        for (int i = 0; r.Rows.Count > 0 && i < r.Cols!.Count; i++) row[r.Cols[i].Name] = r.Rows[0][i];
        return (null, row);
    }

    static int Status(Dictionary<string, object?> row) =>
        (row.TryGetValue("return_value", out var v) || row.TryGetValue("returnvalue", out v)) && v != null ? Convert.ToInt32(v, Tds.Inv) : 0;

    // Whether a function returns a set, and the names of its input arguments; null if there is none of that name.
    (bool RetSet, HashSet<string> Inputs)? ProcInfo(string name)
    {
        if (procs.TryGetValue(name, out var info)) return info;
        using var cmd = new NpgsqlCommand(@"SELECT p.proretset, array(SELECT lower(a.n) FROM unnest(coalesce(p.proargnames, '{}'),
              coalesce(p.proargmodes::text[], array_fill('i'::text, ARRAY[cardinality(coalesce(p.proargnames, '{}'))]))) a(n, m)
              WHERE a.m IN ('i', 'b', 'v'))
            FROM pg_proc p WHERE lower(p.proname) = lower($1) ORDER BY pg_function_is_visible(p.oid) DESC LIMIT 1", pg);
        cmd.Parameters.Add(new NpgsqlParameter { Value = name });
        using var r = cmd.ExecuteReader();
        if (!r.Read()) return null;
        return procs[name] = (r.GetBoolean(0), new HashSet<string>(r.GetFieldValue<string[]>(1)));
    }

    // sp_tablecollations_100 (asked by SqlBulkCopy): colid, name, tds_collation, collation_name of each column.
    void TableCollations(string table, int tok)
    {
        var parts = TSql.NameParts(TSql.Sig(TSql.Lex(table))).Where(x => x != "").Select(TSql.Ident);
        var r = Guard(() => Query($"SELECT * FROM {string.Join(".", parts)}", [], true, false));
        var cols = new List<Col>
        {
            new(Tds.IntN, 4) { Name = "colid" }, new(Tds.NVarChar, 256) { Name = "name" },
            new(Tds.BigVarBin, 5) { Name = "tds_collation" }, new(Tds.NVarChar, 256) { Name = "collation_name" },
        };
        w.ColMetadata(cols);
        for (int i = 0; i < r.Cols!.Count; i++)
        {
            bool s = Tds.IsString(r.Cols[i].Type);
            // Every string column is reported with the same fixed collation, whatever the
            // PostgreSQL column actually uses.
            w.Row(cols, [i + 1, Spell(r.Cols[i].Name), s ? Tds.Collation : null, s ? "SQL_Latin1_General_CP1_CI_AS" : null]);
        }
        w.Done(tok, 0x11, 0xC1, r.Cols.Count);
    }

    // Writes a statement's result set (if any) and its DONE token.
    void Send(Result r, int tok, string kw)
    {
        if (r.Cols != null)
        {
            foreach (var c in r.Cols) c.Name = Spell(c.Name);
            w.ColMetadata(r.Cols);
            foreach (var row in r.Rows) w.Row(r.Cols, row);
            rowCount = r.Rows.Count;
            w.Done(tok, noCount ? 1 : 0x11, 0xC1, rowCount);
            return;
        }
        int cmd = kw switch { "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0 };
        rowCount = Math.Max(r.Affected, 0);
        w.Done(tok, cmd != 0 && !noCount ? 0x11 : 1, cmd, rowCount);
    }

    // PostgreSQL folds unquoted names to lower case: give back the spelling the SQL text used.
    string Spell(string n)
    {
        if (n != n.ToLowerInvariant()) return n;
        if (local.TryGetValue(n, out var s) || Spelling.TryGetValue(n, out s)) return s;
        if (harvested) return n;
        // Once per connection: learn the spellings of the function bodies and of the DDL that
        // Database/Create.sql keeps in table tds_ddl (for "SELECT *", as SqlBulkCopy asks).
        harvested = true;
        string src = Guard(() => Query(@"SELECT coalesce(string_agg(prosrc, ' '), '') FROM pg_proc
            WHERE pronamespace NOT IN ('pg_catalog'::regnamespace, 'information_schema'::regnamespace)", [], false, false)).Rows[0][0] + " ";
        if (Guard(() => Query("SELECT to_regclass('tds_ddl') IS NOT NULL", [], false, false)).Rows[0][0] is true)
            src += Guard(() => Query("SELECT coalesce(string_agg(sql, ' '), '') FROM tds_ddl", [], false, false)).Rows[0][0];
        foreach (var kv in TSql.Spellings(TSql.Lex(src))) Spelling.TryAdd(kv.Key, kv.Value);
        return Spelling.TryGetValue(n, out s) ? s : n;
    }

    Result Pg(string sql, List<object?> args) => Guard(() => Query(sql, args, fmtOnly, false), () => Query(sql, args, fmtOnly, true));

    // Inside a transaction a failed statement is rolled back alone (as SQL Server does), so the transaction stays usable.
    // retry runs when PostgreSQL cannot infer an untyped parameter's type (then they go as text).
    TR Guard<TR>(Func<TR> f, Func<TR>? retry = null)
    {
        if (inTx) Raw("SAVEPOINT tds_stmt");
        try
        {
            var r = f();
            if (inTx) Raw("RELEASE SAVEPOINT tds_stmt");
            return r;
        }
        catch (PostgresException e)
        {
            if (inTx) Raw("ROLLBACK TO SAVEPOINT tds_stmt; RELEASE SAVEPOINT tds_stmt");
            if (e.SqlState == "42P18" && retry != null) return Guard(retry);
            throw;
        }
    }

    Result Query(string sql, List<object?> args, bool schemaOnly, bool asText)
    {
        using var cmd = new NpgsqlCommand(sql, pg);
        foreach (var a in args)
            cmd.Parameters.Add(new NpgsqlParameter { NpgsqlDbType = asText ? NpgsqlDbType.Text : NpgsqlDbType.Unknown, Value = a == null ? DBNull.Value : Tds.Str(a) });
        using var rd = cmd.ExecuteReader(schemaOnly ? CommandBehavior.SchemaOnly : CommandBehavior.Default);
        var r = new Result();
        if (rd.FieldCount > 0)
        {
            while (rd.Read())
            {
                var row = new object?[rd.FieldCount];
                for (int i = 0; i < row.Length; i++) row[i] = rd.IsDBNull(i) ? null : rd.GetValue(i);
                r.Rows.Add(row);
            }
            r.Cols = Enumerable.Range(0, rd.FieldCount)
                .Select(i => ColFor(rd.GetName(i), rd.GetDataTypeName(i), r.Rows.Select(x => x[i]).OfType<object>().ToList(), schemaOnly)).ToList();
        }
        rd.Close();
        r.Affected = rd.RecordsAffected;
        return r;
    }

    // The TDS type of a PostgreSQL result column (Npgsql's type name, e.g. "numeric(10, 2)").
    static Col ColFor(string name, string type, List<object> vals, bool schemaOnly)
    {
        int open = type.IndexOf('(');
        string b = open < 0 ? type : type[..open];
        int[] a = open < 0 ? [] : type[(open + 1)..type.IndexOf(')')].Split(',').Select(int.Parse).ToArray();
        bool big = schemaOnly || vals.Any(v => v is byte[] x ? x.Length > 8000 : Tds.Str(v).Length > 4000);
        var c = b switch
        {
            "smallint" => new Col(Tds.IntN, 2),
            "integer" => new Col(Tds.IntN, 4),
            "bigint" => new Col(Tds.IntN, 8),
            "boolean" => new Col(Tds.BitN, 1),
            "real" => new Col(Tds.FltN, 4),
            "double precision" => new Col(Tds.FltN, 8),
            "money" => new Col(Tds.MoneyN, 8),
            "uuid" => new Col(Tds.Guid, 16),
            "date" => new Col(Tds.DateN),
            "numeric" => a.Length > 0 ? new Col(Tds.DecimalN, 0, Math.Min(a[0], 38), a.Length > 1 ? a[1] : 0)
                : new Col(Tds.DecimalN, 0, 38, vals.Count > 0 ? vals.Max(v => Tds.Scale((decimal)v)) : 10),
            "bytea" => new Col(Tds.BigVarBin, big ? 0xFFFF : 8000),
            _ when b.StartsWith("timestamp") => new Col(Tds.DateTimN, 8),
            _ when b.StartsWith("time") => new Col(Tds.TimeN, 0, 0, 7),
            _ => new Col(Tds.NVarChar, b.StartsWith("character") && a.Length > 0 && a[0] <= 4000 ? a[0] * 2 : big ? 0xFFFF : 8000),
        };
        c.Name = name == "?column?" ? "" : name;
        return c;
    }

    void Raw(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, pg);
        cmd.ExecuteNonQuery();
    }

    void Fail(Exception e, string proc)
    {
        int num = 3621;   // "The statement has been terminated.": SQL Server's number for an error with none closer
        string msg = e.Message;
        if (e is PostgresException pe)
        {
            msg = pe.MessageText;
            num = pe.SqlState switch { "23505" => 2627, "23503" or "23514" => 547, "23502" => 515, "P0001" => 50000, _ => num };
            var m = Regex.Match(msg, @"^(\d{1,9}):\s*(.*)$", RegexOptions.Singleline);
            if (pe.SqlState == "P0001" && m.Success) { num = int.Parse(m.Groups[1].Value); msg = m.Groups[2].Value; }
        }
        else if (e is TdsError te) num = te.Number;
        else Console.Error.WriteLine(e);
        // Every error goes out at level 16, whereas SQL Server uses other levels for some numbers,
        // such as 14 for a duplicate key (2627).
        w.Message(0xAA, num, 16, msg, proc);
    }

    void Rpc(byte[] d)
    {
        var r = new Rd(d, BitConverter.ToInt32(d, 0));
        while (!r.End)
        {
            int len = r.U16();
            string name = len == 0xFFFF ? "" : r.Str(len);
            int id = len == 0xFFFF ? r.U16() : 0;
            r.U16();   // option flags
            var ps = new List<Param>();
            while (!r.End && r.Peek() != 0xFF)
            {
                string pn = r.BVarChar();
                int st = r.U8();
                var c = r.TypeInfo();
                ps.Add(new Param(pn, st, c, r.Value(c)));
            }
            if (!r.End) r.U8();   // batch separator
            OneRpc(name, id, ps, !r.End);
        }
    }

    void OneRpc(string name, int id, List<Param> ps, bool more)
    {
        if (id == 0)
            id = name.ToLowerInvariant() switch { "sp_executesql" => 10, "sp_prepare" => 11, "sp_execute" => 12, "sp_prepexec" => 13, "sp_unprepare" => 15, _ => 0 };
        var vars = new Dictionary<string, object?>(StringComparer.OrdinalIgnoreCase);
        var keys = ps.Select(p => p.Name.TrimStart('@')).ToList();
        int first = 0, handle = 0, status = 0;
        bool ok = true;
        try
        {
            string? sql = null, decl = "";
            switch (id)
            {
                case 10: sql = (string)ps[0].Value!; decl = ps.Count > 1 ? ps[1].Value as string ?? "" : ""; first = 2; break;
                case 11 or 13:
                    handle = nextHandle++;
                    sql = (string)ps[2].Value!;
                    decl = ps[1].Value as string ?? "";
                    prepared[handle] = (sql, decl);
                    first = 3;
                    if (id == 11) sql = null;
                    break;
                case 12: (sql, decl) = prepared[Convert.ToInt32(ps[0].Value)]; first = 1; break;
                case 15: prepared.Remove(Convert.ToInt32(ps[0].Value)); break;
                case 0:
                    {
                        local = new();
                        var parts = TSql.NameParts(TSql.Lex(name));
                        var info = ProcInfo(parts[^1]);
                        var call = new List<(string?, string)>();
                        var args = new List<object?>();
                        for (int i = 0; i < ps.Count; i++)
                        {
                            string k = keys[i].ToLowerInvariant();
                            vars[k] = ps[i].Value;
                            // A default, or an output-only parameter (not an argument of the function), is not passed.
                            if ((ps[i].Status & 2) != 0 || ps[i].ByRef && info != null && !info.Value.Inputs.Contains(k)) continue;
                            args.Add(ps[i].Value);
                            call.Add((k, "$" + args.Count));
                        }
                        var (set, row) = CallProc(parts, call, args);
                        if (set != null) Send(set, 0xFF, "SELECT");
                        status = Status(row);
                        foreach (var kv in row) if (vars.ContainsKey(kv.Key)) vars[kv.Key] = kv.Value;
                        break;
                    }
                // Any other procedure id, such as those of the server cursor procedures, is
                // refused here, though SQL Server runs them.
                default: throw new TdsError(50000, $"RPC procedure id {id} is not supported.");
            }
            if (sql != null)
            {
                var declared = Regex.Matches(decl, @"@([\w@#$]+)").Select(m => m.Groups[1].Value).ToList();
                for (int i = first; i < ps.Count; i++)
                {
                    if (keys[i] == "" && i - first < declared.Count) keys[i] = declared[i - first];
                    vars[keys[i]] = ps[i].Value;
                }
                ok = RunText(sql, vars, 0xFF, "");
            }
        }
        catch (Exception e) { Fail(e, id == 0 ? name : ""); ok = false; }
        if (ok)
        {
            w.ReturnStatus(status);
            if (handle != 0) w.ReturnValue(0, ps[0].Name, ps[0].Col, handle);
            for (int i = first; i < ps.Count; i++)
                if (ps[i].ByRef) w.ReturnValue(i, ps[i].Name, ps[i].Col, vars.GetValueOrDefault(keys[i]));
        }
        w.Done(0xFE, (more ? 1 : 0) | (ok ? 0 : 2), 0, 0);
    }

    void TxRequest(byte[] d)
    {
        var r = new Rd(d, BitConverter.ToInt32(d, 0));
        try
        {
            switch (r.U16())
            {
                case 5: Begin(r.U8()); break;
                case 7: Commit(); break;
                case 8: Rollback(r.BVarByteStr()); break;
                case 9: Save(r.BVarByteStr()); break;
                default: throw new TdsError(50000, "This transaction manager request is not supported.");
            }
            w.Done(0xFD, 0, 0, 0);
        }
        catch (Exception e) { Fail(e, ""); w.Done(0xFD, 2, 0, 0); }
    }

    void Begin(int isolation)
    {
        // A nested BEGIN does nothing, because there is no transaction count, so the first COMMIT
        // ends the whole transaction. In SQL Server an inner COMMIT only lowers @@TRANCOUNT.
        if (inTx) return;
        Raw("BEGIN ISOLATION LEVEL " + isolation switch { 1 => "READ UNCOMMITTED", 3 or 5 => "REPEATABLE READ", 4 => "SERIALIZABLE", _ => "READ COMMITTED" });
        inTx = true;
        savepoints.Clear();
        w.EnvChange(8, BitConverter.GetBytes(++txDesc), []);
    }

    void Commit()
    {
        if (!inTx) throw new TdsError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        Raw("COMMIT");
        inTx = false;
        w.EnvChange(9, [], BitConverter.GetBytes(txDesc));
    }

    void Rollback(string name)
    {
        if (!inTx) throw new TdsError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (savepoints.Contains(name)) { Raw($"ROLLBACK TO SAVEPOINT {Quote(name)}"); return; }
        // Any name that is not a savepoint of this transaction, misspelt ones included, rolls back
        // everything, whereas SQL Server refuses a name that matches neither the transaction nor a
        // savepoint.
        Raw("ROLLBACK");
        inTx = false;
        w.EnvChange(10, [], BitConverter.GetBytes(txDesc));
    }

    void Save(string name)
    {
        if (!inTx) throw new TdsError(628, "Cannot issue SAVE TRANSACTION when there is no active transaction.");
        Raw($"SAVEPOINT {Quote(name)}");
        savepoints.Add(name);
    }

    static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

    // BULK LOAD (after "insert bulk <table> (...)"): COLMETADATA, ROW tokens, DONE. All rows or none are inserted.
    void BulkLoad(byte[] d)
    {
        var r = new Rd(d);
        int n = 0;
        bool own = !inTx;
        try
        {
            if (r.U8() != 0x81) throw new TdsError(4804, "Bulk load data came without column metadata.");
            var cols = new List<Col>();
            for (int i = r.U16(); i > 0; i--)
            {
                r.I32(); r.U16();
                var c = r.TypeInfo();
                c.Name = r.BVarChar();
                cols.Add(c);
            }
            string sql = $"INSERT INTO {bulkTable} ({string.Join(", ", cols.Select(c => TSql.Ident(c.Name)))}) VALUES ({string.Join(", ", cols.Select((c, i) => "$" + (i + 1)))})";
            if (own) Raw("BEGIN");
            try
            {
                Guard(() => { while (r.U8() == 0xD1) { Query(sql, cols.Select(c => r.Value(c)).ToList(), false, false); n++; } return n; });
                if (own) Raw("COMMIT");
            }
            catch { if (own) Raw("ROLLBACK"); throw; }
            w.Done(0xFD, 0x10, 0, n);
        }
        catch (Exception e) { Fail(e, ""); w.Done(0xFD, 2, 0, 0); }
    }
}
