// Stand-in for SQL Server: one client session. Logs in, then runs batches, RPC calls and transaction
// requests by handing each statement, rewritten, to PostgreSQL (one PostgreSQL database per SQL Server database).
using System.Collections.Concurrent;
using System.Text;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn;

/// <summary>
/// Serves one TDS connection from PostgreSQL. PRELOGIN answers that encryption is not supported and
/// echoes the client's MARS choice. LOGIN7 only picks the database and packet size. Batches, RPC
/// and transaction requests run under a lock on state shared by all MARS sessions of the
/// connection. Unlike SQL Server, no credentials are checked and no TLS is offered, so any login
/// naming an existing database succeeds.
/// </summary>
class Var { public string Type; public object Value; public Var(string type, object value) { Type = type; Value = value; } }

class Ctx
{
    public Dictionary<string, Var> Vars = new();
    public bool InProc;
}

class ReturnSignal : Exception { public int Value; public ReturnSignal(int v) { Value = v; } }
class BreakSignal : Exception { public bool Continue; }

class Arg { public string Name, Sent; public string Type; public object Value; public bool Output, Default; public string Target; }

partial class Session
{
    public static string PgBase;
    static readonly ConcurrentDictionary<string, Catalog> Catalogs = new();

    readonly TdsStream io;
    /// <summary>What the sessions of one client connection share (all of MARS's sessions): the PostgreSQL
    /// connection, its database and transaction. Their requests run one at a time.</summary>
    class Shared { public NpgsqlConnection Pg; public NpgsqlTransaction Tx; public string Db, LoginDb; public int TranCount; public long TxId; }
    readonly Shared c = new(); readonly bool owner = true;
    NpgsqlConnection pg { get => c.Pg; set => c.Pg = value; }
    NpgsqlTransaction tx { get => c.Tx; set => c.Tx = value; }
    string db { get => c.Db; set => c.Db = value; }
    string loginDb { get => c.LoginDb; set => c.LoginDb = value; }
    int tranCount { get => c.TranCount; set => c.TranCount = value; }
    long txId { get => c.TxId; set => c.TxId = value; }
    long rowCount; bool noCount;

    readonly Stream net; bool mars;
    public Session(Stream s) { net = s; io = new TdsStream(s); }
    /// <summary>A MARS session: no login of its own, the connection of the session that logged in.</summary>
    public Session(Stream s, Session login) : this(s) { io.PacketSize = login.io.PacketSize; c = login.c; owner = false; }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, data) = io.Read();
                if (data == null) return;
                if (io.ResetConnection) lock (c) Reset();
                var w = new TdsWriter();
                switch (type)
                {
                    case 0x12:
                        mars = WantsMars(data);
                        io.Write(0x04, PreLogin(mars));
                        continue;
                    case 0x10: Login(data, w); break;
                    case 0x01:
                        Request(w, () =>
                        {
                            var r = new TdsReader(data); r.SkipAllHeaders();
                            try { RunBatch(r.Chars((data.Length - r.P) / 2), new Ctx(), w); } catch (ReturnSignal) { }
                        }, false);
                        break;
                    case 0x03: Request(w, () => Rpc(data, w), true); break;
                    case 0x0E: Request(w, () => TransactionRequest(data, w), false); break;
                    // The attention is acknowledged with DONE status 0x20 and nothing is
                    // cancelled, because each request has already run to its end before the next
                    // packet is read.
                    case 0x06: w.Done(0xFD, 0x20, 0, 0); break;
                    default: w.Message(true, 50000, 16, $"The stand-in does not serve TDS message type 0x{type:X2}."); w.Done(0xFD, 0x02, 0, 0); break;
                }
                if (!w.HasDone) w.Done(0xFD, 0, 0, 0);
                io.Write(0x04, w.ToArray());
                // With MARS the client multiplexes its sessions once logged in.
                if (type == 0x10 && mars && loginDb != null) { new Mux(net, this).Run(); return; }
            }
        }
        finally { if (owner) { tx?.Dispose(); pg?.Dispose(); } }
    }

    void Request(TdsWriter w, Action body, bool rpc)
    {
        try { lock (c) body(); }
        catch (Exception e) when (e is not IOException)
        {
            var (num, msg) = ErrorOf(e);
            if (Trace) Console.WriteLine($"error {num}: {msg}");
            // Every error goes to the client with severity 16, and PostgreSQL states with no entry
            // in ErrorOf become 50000, whereas SQL Server reports each error with its own severity
            // and number.
            w.Message(true, num, 16, msg);
            w.Done((byte)(rpc ? 0xFE : 0xFD), 0x02, 0, 0);
        }
    }

    static (int, string) ErrorOf(Exception e)
    {
        if (e is TSqlError t) return (t.Number, t.Message);
        if (e is BreakSignal) return (135, "Cannot use a BREAK statement outside the scope of a WHILE statement.");
        if (e is PostgresException p)
        {
            int num = p.SqlState switch
            {
                "23505" => 2627, "23503" => 547, "23502" => 515, "42P01" => 208, "42703" => 207, "42P07" => 2714,
                "42601" => 102, "22P02" => 245, "22001" => 8152, "42883" => 195, "3D000" => 911, "25P02" => 3930, _ => 50000
            };
            return (num, p.MessageText + (p.Detail != null ? " " + p.Detail : ""));
        }
        return (50000, e.Message);
    }

    /// <summary>
    /// A reset only rolls back an open transaction, clears NOCOUNT and returns to the login
    /// database, whereas SQL Server's connection reset also drops temporary tables and restores the
    /// other session settings.
    /// </summary>
    void Reset()
    {
        if (tx != null) { tx.Rollback(); tx.Dispose(); tx = null; tranCount = 0; }
        noCount = false;
        if (db != loginDb) Connect(loginDb);
    }

    // ---- login ----

    static bool WantsMars(byte[] data)
    {
        for (int i = 0; i + 4 < data.Length && data[i] != 0xFF; i += 5)
            if (data[i] == 4) { int off = (data[i + 1] << 8) | data[i + 2]; return off < data.Length && data[off] == 1; }
        return false;
    }

    static byte[] PreLogin(bool mars)
    {
        // VERSION, ENCRYPTION = not supported, INSTOPT, THREADID, MARS as the client asked.
        var opts = new (byte tok, byte[] val)[] { (0, new byte[] { 10, 50, 0x17, 0x70, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, new byte[0]), (4, new byte[] { (byte)(mars ? 1 : 0) }) };
        var ms = new MemoryStream(); int off = opts.Length * 5 + 1;
        foreach (var (tok, val) in opts) { ms.WriteByte(tok); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off); ms.WriteByte(0); ms.WriteByte((byte)val.Length); off += val.Length; }
        ms.WriteByte(0xFF);
        foreach (var (_, val) in opts) ms.Write(val);
        return ms.ToArray();
    }

    void Login(byte[] data, TdsWriter w)
    {
        int packetSize = BitConverter.ToInt32(data, 8);
        string Field(int at) { int off = BitConverter.ToUInt16(data, at), len = BitConverter.ToUInt16(data, at + 2); return Encoding.Unicode.GetString(data, off, len * 2); }
        string wanted = Field(68);
        if (string.IsNullOrEmpty(wanted)) wanted = "master";
        var found = FindDatabase(wanted);
        if (found == null)
        {
            w.Message(true, 4060, 11, $"Cannot open database \"{wanted}\" requested by the login. The login failed.");
            w.Done(0xFD, 0x02, 0, 0);
            return;
        }
        Connect(found); loginDb = found;
        io.PacketSize = packetSize is >= 512 and <= 32767 ? packetSize : 4096;
        w.EnvChange(1, found, "master");
        w.Message(false, 5701, 0, $"Changed database context to '{found}'.");
        // Collation and language are fixed values whatever the client sent, where SQL Server
        // reports the database's collation and the login's language.
        w.EnvChangeBytes(7, new byte[] { 0x09, 0x04, 0xd0, 0x00, 0x34 }, new byte[0]);
        w.EnvChange(2, "us_english", "");
        w.EnvChange(4, io.PacketSize.ToString(), "4096");
        w.LoginAck();
        w.Done(0xFD, 0, 0, 0);
    }

    static string FindDatabase(string name)
    {
        using var c = new NpgsqlConnection(PgBase + ";Database=postgres");
        c.Open();
        using var cmd = new NpgsqlCommand("SELECT datname FROM pg_database WHERE lower(datname) = lower(@n) AND NOT datistemplate ORDER BY datname = @n DESC LIMIT 1", c);
        cmd.Parameters.AddWithValue("n", name);
        return cmd.ExecuteScalar() as string;
    }

    void Connect(string name)
    {
        if (tx != null) throw new TSqlError("USE is not allowed inside a transaction.", 226);
        var c = new NpgsqlConnection($"{PgBase};Database={name};Search Path=dbo,public;Timezone=UTC;Include Error Detail=true");
        c.Open();
        pg?.Dispose(); pg = c; db = name;
    }

    Catalog Cat() => Catalogs.GetOrAdd(db, _ => LoadCatalog());

    Catalog LoadCatalog()
    {
        var cat = new Catalog();
        using var cmd = new NpgsqlCommand(@"
            SELECT c.relname::text, 0 FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace WHERE n.nspname = 'dbo' AND c.relname NOT IN ('sysobjects', 'syscolumns', 'sysdatabases')
            UNION ALL SELECT a.attname::text, 0 FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
              WHERE n.nspname = 'dbo' AND c.relname NOT IN ('sysobjects', 'syscolumns', 'sysdatabases') AND a.attnum > 0 AND NOT a.attisdropped
            UNION ALL SELECT k.conname::text, 0 FROM pg_constraint k JOIN pg_namespace n ON n.oid = k.connamespace WHERE n.nspname = 'dbo'
            UNION ALL SELECT nspname::text, 1 FROM pg_namespace
            UNION ALL SELECT a.attname::text, 2 FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
              WHERE (n.nspname IN ('sys', 'information_schema') OR c.relname IN ('sysobjects', 'syscolumns', 'sysdatabases')) AND a.attnum > 0
            ORDER BY 2", pg, tx);
        using var r = cmd.ExecuteReader();
        while (r.Read())
        {
            if (r.GetInt32(1) == 2) cat.SystemNames.Add(r.GetString(0));
            else cat.Names.TryAdd(r.GetString(0).ToLowerInvariant(), r.GetString(0));
        }
        r.Close();
        using var tiny = new NpgsqlCommand("SELECT a.attrelid::int8, a.attnum::int FROM pg_attribute a JOIN pg_type t ON t.oid = a.atttypid WHERE t.typname = 'tsql_tinyint'", pg, tx);
        using var tr = tiny.ExecuteReader();
        while (tr.Read()) cat.TinyInts.Add(((uint)tr.GetInt64(0), tr.GetInt32(1)));
        return cat;
    }

    void CatalogChanged() => Catalogs.TryRemove(db, out _);

    // ---- transactions ----

    void TransactionRequest(byte[] data, TdsWriter w)
    {
        var r = new TdsReader(data); r.SkipAllHeaders();
        int type = r.U16();
        switch (type)
        {
            case 5: Begin(w); break;
            case 7: Commit(w); break;
            case 8: Rollback(w); break;
            // Types 0 and 6, getting the DTC address and promoting the transaction, end with a
            // bare DONE, where SQL Server returns the address or a promote token.
            case 0: case 6: break;
            default: throw new TSqlError($"The stand-in does not serve transaction request {type}.");
        }
        w.Done(0xFD, 0, 0, 0);
    }

    byte[] TxDescriptor() => BitConverter.GetBytes(txId);

    void Begin(TdsWriter w)
    {
        tranCount++;
        if (tx != null) return;
        tx = pg.BeginTransaction(); txId++;
        w.EnvChangeBytes(8, TxDescriptor(), new byte[0]);
    }

    void Commit(TdsWriter w)
    {
        if (tx == null) throw new TSqlError("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3902);
        if (--tranCount > 0) return;
        try { tx.Commit(); } finally { tx.Dispose(); tx = null; w.EnvChangeBytes(9, new byte[0], TxDescriptor()); }
    }

    void Rollback(TdsWriter w)
    {
        if (tx == null) throw new TSqlError("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3903);
        tranCount = 0;
        try { tx.Rollback(); } finally { tx.Dispose(); tx = null; w.EnvChangeBytes(10, new byte[0], TxDescriptor()); }
    }

    // ---- RPC ----

    void Rpc(byte[] data, TdsWriter w)
    {
        var r = new TdsReader(data); r.SkipAllHeaders();
        while (r.More)
        {
            int nameLen = r.U16(); string name;
            if (nameLen == 0xFFFF)
            {
                int id = r.U16();
                // Only procedure id 10 is served, where SQL Server also accepts the other
                // well-known ids, such as those of sp_prepare, sp_execute and the cursor
                // procedures.
                name = id switch { 10 => "sp_executesql", _ => throw new TSqlError($"The stand-in does not serve procedure id {id}.", 2812) };
            }
            else name = r.Chars(nameLen);
            r.U16();
            var args = new List<Arg>();
            while (r.More && r.B[r.P] != 0x80 && r.B[r.P] != 0xFF)
            {
                string pname = r.BVarChar(); byte status = r.U8();
                (string type, object value) = (null, null);
                try { (type, value) = TdsParams.Read(r); }
                catch (ArgumentException) { if (Trace) Console.WriteLine($"unread RPC {name}: {Convert.ToHexString(data)}"); throw; }
                args.Add(new Arg { Name = pname.Length > 0 ? pname[1..].ToLowerInvariant() : null, Sent = pname, Type = type, Value = value, Output = (status & 1) != 0 });
            }
            int status2 = CallProc(name, args, new Ctx(), w, true);
            w.ReturnStatus(status2);
            for (int i = 0; i < args.Count; i++)
                if (args[i].Output) w.ReturnValue(i, args[i].Sent, new TdsColumn(args[i].Name, KindOf(args[i].Type), 4), args[i].Value);
            w.Done(0xFE, 0, 0, 0);
            if (r.More) r.U8();
        }
    }

    static Kind KindOf(string type) => BaseType(type) switch
    {
        "int" or "integer" => Kind.Int4, "bigint" => Kind.Int8, "smallint" => Kind.Int2, "tinyint" => Kind.Int1, "bit" => Kind.Bit,
        "float" => Kind.Float8, "real" => Kind.Float4, "decimal" or "numeric" or "money" or "smallmoney" => Kind.Decimal,
        "datetime" or "datetime2" or "smalldatetime" or "datetimeoffset" => Kind.DateTime2, "date" => Kind.Date,
        "uniqueidentifier" => Kind.Guid, "varbinary" or "binary" or "image" => Kind.VarBinary, _ => Kind.NVarChar
    };

    static string BaseType(string type) { int k = type.IndexOf('('); return (k < 0 ? type : type[..k]).Trim().ToLowerInvariant(); }

    static string ProcName(string name)
    {
        var toks = Lexer.Tokens(name).Where(t => !t.IsOp(".")).ToList();
        return toks.Count == 0 ? name : toks[^1].V;
    }

    /// <summary>Runs a procedure (system or stored as T-SQL text) and returns its RETURN value.</summary>
    int CallProc(string fullName, List<Arg> args, Ctx caller, TdsWriter w, bool rpc)
    {
        string name = ProcName(fullName);
        switch (name.ToLowerInvariant())
        {
            case "sp_executesql": return ExecuteSql(args, caller, w);
            case "sp_databases":
                RunSql("SELECT name AS \"DATABASE_NAME\", 0 AS \"DATABASE_SIZE\", CAST(NULL AS varchar(254)) AS \"REMARKS\" FROM dbo.sysdatabases ORDER BY name", new Ctx { InProc = true }, w, 0xC1);
                return 0;
            case "sp_refreshview": RefreshView(Convert.ToString(args[0].Value)); return 0;
        }
        string def;
        using (var cmd = new NpgsqlCommand("SELECT definition FROM public.tsql_procedures WHERE lower(name) = lower(@n)", pg, tx))
        {
            cmd.Parameters.AddWithValue("n", name);
            def = cmd.ExecuteScalar() as string;
        }
        if (def == null) throw new TSqlError($"Could not find stored procedure '{fullName}'.", 2812);
        var (pars, body) = ParseProc(def);
        var ctx = new Ctx { InProc = true };
        int pos = 0;
        foreach (var a in args)
        {
            var p = a.Name != null ? pars.FirstOrDefault(x => x.Name == a.Name) : pos < pars.Count ? pars[pos] : null;
            pos++;
            if (a.Default) continue;
            if (p == null) throw new TSqlError($"@{a.Name} is not a parameter for procedure {name}.", 8145);
            ctx.Vars[p.Name] = new Var(p.Type, a.Value);
        }
        foreach (var p in pars.Where(p => !ctx.Vars.ContainsKey(p.Name)))
        {
            if (p.Default == null) throw new TSqlError($"Procedure or function '{name}' expects parameter '@{p.Name}', which was not supplied.", 201);
            ctx.Vars[p.Name] = new Var(p.Type, Eval(p.Default, new Ctx()));
        }
        int result = 0; bool outerNoCount = noCount;
        try { Exec(new Parser(def, body).ParseAll(), ctx, w); }
        catch (ReturnSignal s) { result = s.Value; }
        finally { noCount = outerNoCount; }
        foreach (var a in args.Where(a => a.Output))
        {
            var p = a.Name != null ? pars.First(x => x.Name == a.Name) : pars[args.IndexOf(a)];
            a.Value = ctx.Vars[p.Name].Value;
            if (!rpc && a.Target != null && caller.Vars.TryGetValue(a.Target, out var v)) v.Value = a.Value;
        }
        return result;
    }

    class ProcParam { public string Name, Type; public List<Tok> Default; }

    static (List<ProcParam>, List<Tok>) ParseProc(string def)
    {
        var t = Lexer.Tokens(def);
        int i = t.FindIndex(x => x.Is("PROC") || x.Is("PROCEDURE")) + 1;
        while (i < t.Count && (t[i].K is TK.Word or TK.Ident || t[i].IsOp(".")) && !t[i].Is("AS")) i++;
        if (i < t.Count && t[i].IsOp(";")) i += 2;
        var pars = new List<ProcParam>();
        int depth = 0; ProcParam cur = null; var typeToks = new List<Tok>(); bool inDefault = false;
        void Finish() { if (cur != null) { cur.Type ??= string.Join("", typeToks.Select(x => x.V)); pars.Add(cur); } cur = null; typeToks.Clear(); inDefault = false; }
        for (; i < t.Count; i++)
        {
            var x = t[i];
            if (depth == 0 && x.Is("AS")) { Finish(); i++; break; }
            if (x.IsOp("(")) { depth++; if (cur == null) continue; }
            else if (x.IsOp(")")) { depth--; if (depth < 0) { depth = 0; continue; } }
            if (x.Is("WITH") && depth == 0) { Finish(); while (i + 1 < t.Count && !t[i + 1].Is("AS")) i++; continue; }
            if (x.K == TK.Var && cur == null) { cur = new ProcParam { Name = x.V[1..].ToLowerInvariant() }; continue; }
            if (cur == null) continue;
            if (depth == 0 && x.IsOp(",")) { Finish(); continue; }
            if (x.IsOp("=") && depth == 0) { cur.Type = string.Join("", typeToks.Select(y => y.V)); inDefault = true; cur.Default = new(); continue; }
            if (x.Is("OUTPUT") || x.Is("OUT") || x.Is("READONLY") || x.Is("VARYING")) continue;
            if (inDefault) cur.Default.Add(x); else typeToks.Add(x);
        }
        return (pars, t.GetRange(i, t.Count - i));
    }

    int ExecuteSql(List<Arg> args, Ctx caller, TdsWriter w)
    {
        if (args.Count == 0) throw new TSqlError("Procedure expects parameter '@statement'.", 201);
        string stmt = Convert.ToString(args[0].Value);
        var ctx = new Ctx { InProc = true };
        var declared = new List<(string name, string type, bool output)>();
        if (args.Count > 1 && args[1].Value is string decl && decl.Length > 0)
        {
            var t = Lexer.Tokens(decl);
            for (int i = 0; i < t.Count; i++)
            {
                if (t[i].K != TK.Var) continue;
                var sb = new StringBuilder(); int j = i + 1, d = 0;
                for (; j < t.Count && !(d == 0 && t[j].IsOp(",")); j++)
                {
                    if (t[j].IsOp("(")) d++; else if (t[j].IsOp(")")) d--;
                    if (t[j].Is("OUTPUT") || t[j].Is("OUT")) continue;
                    sb.Append(t[j].V);
                }
                declared.Add((t[i].V[1..].ToLowerInvariant(), sb.ToString(), t.Skip(i).Take(j - i).Any(x => x.Is("OUTPUT") || x.Is("OUT"))));
                i = j;
            }
        }
        for (int k = 0; k < declared.Count; k++)
        {
            var (n, type, _) = declared[k];
            var a = args.Skip(2).FirstOrDefault(x => x.Name == n) ?? (2 + k < args.Count && args[2 + k].Name == null ? args[2 + k] : null);
            // A passed value keeps its own type unless that type is nvarchar or varchar, where SQL
            // Server converts each value to the type declared in the parameter list.
            ctx.Vars[n] = new Var(a != null && a.Type != "nvarchar" && a.Type != "varchar" ? a.Type : type, a?.Value ?? DBNull.Value);
        }
        int result = 0; bool outerNoCount = noCount;
        try { RunBatch(stmt, ctx, w); }
        catch (ReturnSignal s) { result = s.Value; }
        finally { noCount = outerNoCount; }
        foreach (var a in args.Skip(2).Where(a => a.Output && a.Name != null && ctx.Vars.ContainsKey(a.Name)))
        {
            a.Value = ctx.Vars[a.Name].Value;
            if (a.Target != null && caller.Vars.TryGetValue(a.Target, out var v)) v.Value = a.Value;
        }
        return result;
    }

    void RefreshView(string name)
    {
        string def;
        using (var cmd = new NpgsqlCommand("SELECT definition FROM public.tsql_views WHERE name = lower(@n)", pg, tx))
        {
            cmd.Parameters.AddWithValue("n", ProcName(name));
            def = cmd.ExecuteScalar() as string;
        }
        if (def == null) throw new TSqlError($"'{name}' is not a view in this database.", 15165);
        var tr = NewTranslator();
        var vt = Lexer.Tokens(def);
        var nameToks = ViewName(vt);
        Pg($"DROP VIEW IF EXISTS {tr.Translate(nameToks)}");
        Pg(NewTranslator().Translate(vt));
        CatalogChanged();
    }

    static List<Tok> ViewName(List<Tok> t)
    {
        int i = t.FindIndex(x => x.Is("VIEW")) + 1, j = i;
        while (j < t.Count && (t[j].K is TK.Word or TK.Ident || t[j].IsOp(".")) && !t[j].Is("AS") && !t[j].Is("WITH")) j++;
        return t.GetRange(i, j - i);
    }

    void Pg(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, pg, tx);
        cmd.ExecuteNonQuery();
    }

    Translator NewTranslator() => new() { Catalog = Cat(), RowCount = rowCount, TranCount = tranCount };
}
