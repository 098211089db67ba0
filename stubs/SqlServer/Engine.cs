// Stand-in for SQL Server: runs T-SQL statements one by one: control of flow, variables, procedures and
// the statements themselves, rewritten and handed to PostgreSQL.
using System.Text;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn;

partial class Session
{
    void RunBatch(string sql, Ctx ctx, TdsWriter w)
    {
        sql = Translator.Pre(sql);
        Exec(new Parser(sql).ParseAll(), ctx, w, sql);
    }

    string src = "";

    void Exec(List<Stmt> stmts, Ctx ctx, TdsWriter w, string source = null)
    {
        var saved = src; if (source != null) src = source;
        try { foreach (var s in stmts) Exec(s, ctx, w); }
        finally { src = saved; }
    }

    void Exec(Stmt s, Ctx ctx, TdsWriter w)
    {
        switch (s)
        {
            case BlockStmt b: foreach (var x in b.Body) Exec(x, ctx, w); break;
            case IfStmt i:
                if (Cond(i.Cond, ctx)) Exec(i.Then, ctx, w);
                else if (i.Else != null) Exec(i.Else, ctx, w);
                break;
            case WhileStmt wh:
                while (Cond(wh.Cond, ctx))
                {
                    try { Exec(wh.Body, ctx, w); }
                    catch (BreakSignal br) { if (!br.Continue) break; }
                }
                break;
            case TryStmt t:
                try { Exec(t.Try, ctx, w); }
                catch (Exception e) when (t.Catch != null && e is TSqlError or PostgresException) { Exec(t.Catch, ctx, w); }
                break;
            case SimpleStmt ss: Simple(ss, ctx, w); break;
        }
    }

    void Simple(SimpleStmt s, Ctx ctx, TdsWriter w)
    {
        var t = s.T; string head = s.Head;
        Tok At(int i) => i < t.Count ? t[i] : null;
        switch (head)
        {
            case "SET":
                if (At(1)?.K == TK.Var)
                {
                    var name = t[1].V[1..].ToLowerInvariant();
                    if (!ctx.Vars.TryGetValue(name, out var v)) throw new TSqlError($"Must declare the scalar variable \"{t[1].V}\".", 137);
                    var op = t[2].V; var expr = t.GetRange(3, t.Count - 3);
                    if (op != "=") { expr.Insert(0, new Tok(TK.Op, op[..1], 0, 0)); expr.Insert(0, t[1]); }
                    v.Value = Eval(expr, ctx);
                }
                if (At(1).Is("NOCOUNT") && At(2) != null) noCount = At(2).Is("ON");
                return; // other SET options (ANSI_NULLS, IDENTITY_INSERT, ...) change nothing here
            case "DECLARE": Declare(t, ctx); return;
            case "PRINT": w.Message(false, 0, 0, Convert.ToString(Eval(t.GetRange(1, t.Count - 1), ctx))); return;
            case "RETURN": throw new ReturnSignal(t.Count > 1 ? Convert.ToInt32(Eval(t.GetRange(1, t.Count - 1), ctx)) : 0);
            case "BREAK": throw new BreakSignal();
            case "CONTINUE": throw new BreakSignal { Continue = true };
            case "USE":
                {
                    var name = t[1].V; var found = FindDatabase(name) ?? throw new TSqlError($"Database '{name}' does not exist. Make sure that the name is entered correctly.", 911);
                    var old = db; Connect(found);
                    w.EnvChange(1, found, old); w.Message(false, 5701, 0, $"Changed database context to '{found}'.");
                    return;
                }
            case "BEGIN": Begin(w); return;
            case "COMMIT": Commit(w); return;
            case "ROLLBACK": Rollback(w); return;
            // SAVE TRANSACTION does nothing in this stub, so no savepoint is made. In SQL Server
            // it marks a savepoint that a ROLLBACK TRANSACTION naming it returns to.
            case "SAVE": return;
            case "GRANT": case "DENY": case "REVOKE": return; // no SQL Server logins or roles behind the stand-in
            case "RAISERROR": case "THROW":
                {
                    int open = t.Count > 1 && t[1].IsOp("(") ? 1 : 0;
                    var args = open == 1 ? Translator.SplitArgs(t, 1, LastClose(t)) : SplitTop(t.GetRange(1, t.Count - 1));
                    if (head == "THROW") throw new TSqlError(Convert.ToString(Eval(args[1], ctx)), Convert.ToInt32(Eval(args[0], ctx)));
                    // The first RAISERROR argument is always evaluated as the message text. SQL
                    // Server takes an integer there as a message number to look up in
                    // sys.messages, while here the number itself becomes the text.
                    var msg = Convert.ToString(Eval(args[0], ctx));
                    if (args.Count > 3) msg = Format(msg, args.Skip(3).Select(a => Eval(a, ctx)).ToList());
                    int sev = args.Count > 1 ? Convert.ToInt32(Eval(args[1], ctx)) : 16;
                    if (sev > 10) throw new TSqlError(msg);
                    w.Message(false, 50000, (byte)sev, msg); return;
                }
            case "EXEC": case "EXECUTE": ExecStatement(t, ctx, w); return;
            case "CREATE": case "ALTER": case "DROP":
                if (Ddl(s, ctx, w)) return;
                break;
            case "TRUNCATE":
                RunSql(NewTranslator().Translate(t) + " RESTART IDENTITY", ctx, w, 0); return;
            case "SELECT":
                if (At(1)?.K == TK.Var && At(2) != null && At(2).IsOp("=")) { AssignSelect(t, ctx, w); return; }
                break;
        }
        int cmd = head switch { "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, "WITH" => 0xC1, _ => 0 };
        var tr = NewTranslator();
        RunSql(tr.Translate(t), ctx, w, cmd, tr);
        if (cmd == 0) CatalogChanged();
    }

    static int LastClose(List<Tok> t) { for (int i = t.Count - 1; i >= 0; i--) if (t[i].IsOp(")")) return i; return t.Count; }

    static List<List<Tok>> SplitTop(List<Tok> t)
    {
        var r = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
        foreach (var x in t)
        {
            if (x.IsOp("(")) d++; else if (x.IsOp(")")) d--;
            if (d == 0 && x.IsOp(",")) { r.Add(cur); cur = new(); continue; }
            cur.Add(x);
        }
        if (cur.Count > 0) r.Add(cur);
        return r;
    }

    static string Format(string msg, List<object> args)
    {
        int k = 0;
        // Only the substitution is done here: flags, width and precision are dropped. So '%5d'
        // with 42 gives '42', where SQL Server pads it to '   42'.
        return System.Text.RegularExpressions.Regex.Replace(msg, @"%[-+ 0#]*\d*(\.\d+)?[disuxXo]", m => k < args.Count ? Convert.ToString(args[k++]) : m.Value);
    }

    void Declare(List<Tok> t, Ctx ctx)
    {
        foreach (var part in SplitTop(t.GetRange(1, t.Count - 1)))
        {
            if (part.Count < 2 || part[0].K != TK.Var) throw new TSqlError("The stand-in serves DECLARE of scalar variables only.", 102);
            int i = 1; if (part[i].Is("AS")) i++;
            if (part[i].Is("CURSOR") || part[i].Is("TABLE")) throw new TSqlError("The stand-in serves DECLARE of scalar variables only.", 102);
            var type = new StringBuilder(); int eq = part.FindIndex(x => x.IsOp("="));
            for (int j = i; j < (eq < 0 ? part.Count : eq); j++) type.Append(part[j].V);
            // A second DECLARE of the same name replaces the variable here. SQL Server rejects it
            // with error 134, saying the variable name has already been declared.
            ctx.Vars[part[0].V[1..].ToLowerInvariant()] = new Var(type.ToString(), eq < 0 ? DBNull.Value : Eval(part.GetRange(eq + 1, part.Count - eq - 1), ctx));
        }
    }

    /// <summary>CREATE/ALTER/DROP of databases, procedures and views; false for the rest (handed on as SQL).</summary>
    bool Ddl(SimpleStmt s, Ctx ctx, TdsWriter w)
    {
        var t = s.T; int k = 1;
        if (t.Count > 3 && t[1].Is("OR") && t[2].Is("ALTER")) k = 3;
        var what = t.Count > k ? t[k].U : "";
        string verb = k == 3 ? "CREATE OR ALTER" : s.Head;
        if (what == "DATABASE")
        {
            if (tx != null) throw new TSqlError($"{verb} DATABASE statement not allowed within multi-statement transaction.", 226);
            var name = t[k + 1].V;
            // ALTER DATABASE is accepted and does nothing in this stub, whereas SQL Server applies
            // the options or the new name it is given.
            if (verb == "ALTER") return true;
            using (var c = new NpgsqlConnection(PgBase + ";Database=postgres"))
            {
                c.Open();
                if (verb == "DROP")
                {
                    var found = FindDatabase(name) ?? throw new TSqlError($"Cannot drop the database '{name}', because it does not exist or you do not have permission.", 3701);
                    // WITH (FORCE) ends the other sessions on the database, so the drop goes ahead
                    // even while it is in use. SQL Server refuses to drop a database that is in
                    // use, with error 3702.
                    new NpgsqlCommand($"DROP DATABASE {Translator.Quote(found)} WITH (FORCE)", c).ExecuteNonQuery();
                    NpgsqlConnection.ClearAllPools();
                }
                else
                {
                    if (FindDatabase(name) != null) throw new TSqlError($"Database '{name}' already exists. Choose a different database name.", 1801);
                    new NpgsqlCommand($"CREATE DATABASE {Translator.Quote(name)}", c).ExecuteNonQuery();
                }
                Catalogs.Clear();
            }
            w.Done(ctx.InProc ? (byte)0xFF : (byte)0xFD, 0, 0, 0);
            return true;
        }
        if (what is "PROC" or "PROCEDURE")
        {
            if (verb == "DROP")
            {
                int i = k + 1; bool ifExists = false;
                if (t.Count > i + 1 && t[i].Is("IF") && t[i + 1].Is("EXISTS")) { ifExists = true; i += 2; }
                foreach (var n in SplitTop(t.GetRange(i, t.Count - i)))
                {
                    var name = n[^1].V;
                    if (PgCount("DELETE FROM public.tsql_procedures WHERE lower(name) = lower(@n)", name) == 0 && !ifExists)
                        throw new TSqlError($"Cannot drop the procedure '{name}', because it does not exist or you do not have permission.", 3701);
                }
            }
            else
            {
                var (name, def) = (ProcName(string.Join(".", ObjName(t, k + 1).Where(x => !x.IsOp(".")).Select(x => x.V))), src.Substring(s.Start, s.End - s.Start));
                bool exists = PgCount("SELECT 1 FROM public.tsql_procedures WHERE lower(name) = lower(@n)", name) > 0;
                if (verb == "CREATE" && exists) throw new TSqlError($"There is already an object named '{name}' in the database.", 2714);
                if (verb == "ALTER" && !exists) throw new TSqlError($"Cannot alter '{name}' because it does not exist.", 208);
                ParseProc(def);
                using var cmd = new NpgsqlCommand("INSERT INTO public.tsql_procedures (name, definition) VALUES (@n, @d) ON CONFLICT (name) DO UPDATE SET definition = excluded.definition", pg, tx);
                cmd.Parameters.AddWithValue("n", name); cmd.Parameters.AddWithValue("d", def);
                cmd.ExecuteNonQuery();
                PgCount("DELETE FROM public.tsql_procedures WHERE lower(name) = lower(@n) AND name <> @n", name);
            }
            CatalogChanged();
            return true;
        }
        if (what == "VIEW")
        {
            var tr = NewTranslator();
            if (verb == "DROP")
            {
                RunSql(tr.Translate(t), ctx, w, 0);
                foreach (var n in SplitTop(t.GetRange(k + 1, t.Count - k - 1))) PgCount("DELETE FROM public.tsql_views WHERE name = lower(@n)", n[^1].V);
            }
            else
            {
                var def = src.Substring(s.Start, s.End - s.Start);
                var name = ViewName(t);
                var body = new List<Tok>(t); body.RemoveRange(0, k); body.Insert(0, new Tok(TK.Word, "CREATE", 0, 0));
                if (verb != "CREATE") Pg($"DROP VIEW IF EXISTS {tr.Translate(name)}");
                RunSql(NewTranslator().Translate(body), ctx, w, 0);
                using var cmd = new NpgsqlCommand("INSERT INTO public.tsql_views (name, definition) VALUES (lower(@n), @d) ON CONFLICT (name) DO UPDATE SET definition = excluded.definition", pg, tx);
                cmd.Parameters.AddWithValue("n", name[^1].V); cmd.Parameters.AddWithValue("d", def);
                cmd.ExecuteNonQuery();
            }
            CatalogChanged();
            return true;
        }
        if (what is "FUNCTION" or "TRIGGER") throw new TSqlError($"The stand-in does not serve {verb} {what}.", 102);
        if (verb == "ALTER" && what == "TABLE" && t.Count > 3)
        {
            // ALTER TABLE t CHECK/NOCHECK CONSTRAINT: PostgreSQL always checks.
            int i = 2 + ObjName(t, 2).Count;
            // NOCHECK CONSTRAINT is accepted, but the constraint stays enforced. In SQL Server,
            // rows written after NOCHECK are no longer checked against it.
            if (i < t.Count && (t[i].Is("CHECK") || t[i].Is("NOCHECK")) && i + 1 < t.Count && t[i + 1].Is("CONSTRAINT")) return true;
            // ADD CONSTRAINT name DEFAULT (x) FOR col -> ALTER COLUMN col SET DEFAULT x
            int forAt = t.FindIndex(x => x.Is("FOR"));
            if (i + 3 < t.Count && t[i].Is("ADD") && t[i + 1].Is("CONSTRAINT") && t[i + 3].Is("DEFAULT") && forAt > 0)
            {
                var tr = NewTranslator();
                var table = tr.Translate(ObjName(t, 2));
                var col = tr.Translate(t.GetRange(forAt + 1, 1));
                var expr = tr.Translate(t.GetRange(i + 4, forAt - i - 4));
                RunSql($"ALTER TABLE {table} ALTER COLUMN {col} SET DEFAULT {expr}", ctx, w, 0);
                CatalogChanged();
                return true;
            }
            // ALTER COLUMN c type [NULL|NOT NULL] -> TYPE ... plus SET/DROP NOT NULL
            if (i + 3 < t.Count && t[i].Is("ALTER") && t[i + 1].Is("COLUMN"))
            {
                var tr = NewTranslator();
                var table = tr.Translate(ObjName(t, 2)); var col = tr.Translate(t.GetRange(i + 2, 1));
                var rest = t.GetRange(i + 3, t.Count - i - 3);
                bool notNull = rest.Count >= 2 && rest[^2].Is("NOT") && rest[^1].Is("NULL"), isNull = !notNull && rest[^1].Is("NULL");
                if (notNull) rest.RemoveRange(rest.Count - 2, 2); else if (isNull) rest.RemoveAt(rest.Count - 1);
                rest.Insert(0, new Tok(TK.Var, "@x", 0, 0));
                var type = tr.Translate(rest)[3..];
                var collate = type.StartsWith("varchar") || type.StartsWith("char") || type == "text" ? " COLLATE tsql_ci" : "";
                RunSql($"ALTER TABLE {table} ALTER COLUMN {col} TYPE {type}{collate} USING {col}::{type}" +
                    (notNull ? $", ALTER COLUMN {col} SET NOT NULL" : isNull ? $", ALTER COLUMN {col} DROP NOT NULL" : ""), ctx, w, 0);
                CatalogChanged();
                return true;
            }
        }
        return false;
    }

    static List<Tok> ObjName(List<Tok> t, int i)
    {
        int j = i;
        while (j < t.Count && (t[j].K == TK.Ident || (t[j].K == TK.Word && !t[j].Is("AS") && !t[j].Is("WITH") && !t[j].Is("ADD") && !t[j].Is("ALTER") && !t[j].Is("CHECK") && !t[j].Is("NOCHECK") && !t[j].Is("DROP") && !t[j].Is("WITH")) || t[j].IsOp(".")))
        {
            j++;
            if (j < t.Count && !t[j].IsOp(".") && !t[j - 1].IsOp(".")) break;
        }
        return t.GetRange(i, j - i);
    }

    long PgCount(string sql, string name)
    {
        using var cmd = new NpgsqlCommand(sql, pg, tx);
        cmd.Parameters.AddWithValue("n", name);
        if (sql.StartsWith("SELECT")) return cmd.ExecuteScalar() == null ? 0 : 1;
        return cmd.ExecuteNonQuery();
    }

    void ExecStatement(List<Tok> t, Ctx ctx, TdsWriter w)
    {
        int i = 1;
        if (i < t.Count && t[i].IsOp("("))
        {
            var sql = Convert.ToString(Eval(t.GetRange(2, LastClose(t) - 2), ctx));
            RunBatch(sql, new Ctx { InProc = ctx.InProc }, w);
            return;
        }
        string retVar = null;
        if (i + 1 < t.Count && t[i].K == TK.Var && t[i + 1].IsOp("=")) { retVar = t[i].V[1..].ToLowerInvariant(); i += 2; }
        var nameToks = new List<Tok>();
        while (i < t.Count && (t[i].K is TK.Word or TK.Ident || t[i].IsOp("."))) { nameToks.Add(t[i]); i++; if (i < t.Count && !t[i].IsOp(".") && !t[i - 1].IsOp(".")) break; }
        var args = new List<Arg>();
        foreach (var part in SplitTop(t.GetRange(i, t.Count - i)))
        {
            var p = new List<Tok>(part); var a = new Arg();
            if (p.Count > 0 && (p[^1].Is("OUTPUT") || p[^1].Is("OUT"))) { a.Output = true; p.RemoveAt(p.Count - 1); }
            if (p.Count > 2 && p[0].K == TK.Var && p[1].IsOp("=")) { a.Name = p[0].V[1..].ToLowerInvariant(); p.RemoveRange(0, 2); }
            if (p.Count == 1 && p[0].K == TK.Var && ctx.Vars.TryGetValue(p[0].V[1..].ToLowerInvariant(), out var v))
            { a.Type = v.Type; a.Value = v.Value; a.Target = p[0].V[1..].ToLowerInvariant(); }
            else if (p.Count == 1 && p[0].Is("DEFAULT")) a.Default = true;
            else { a.Value = Eval(p, ctx); a.Type = TypeOfValue(a.Value); }
            args.Add(a);
        }
        int r = CallProc(string.Join(".", nameToks.Where(x => !x.IsOp(".")).Select(x => x.V)), args, ctx, w, false);
        if (retVar != null && ctx.Vars.TryGetValue(retVar, out var rv)) rv.Value = r;
    }

    static string TypeOfValue(object v) => v switch
    {
        int => "int", long => "bigint", short => "smallint", byte => "tinyint", bool => "bit", decimal => "decimal", double => "float",
        float => "real", DateTime => "datetime2", Guid => "uniqueidentifier", byte[] => "varbinary", _ => "nvarchar"
    };

    void AssignSelect(List<Tok> t, Ctx ctx, TdsWriter w)
    {
        // SELECT @a = x, @b = y FROM ... : the last row's values go to the variables.
        int from = t.Count, d = 0;
        for (int i = 1; i < t.Count; i++)
        {
            if (t[i].IsOp("(")) d++; else if (t[i].IsOp(")")) d--;
            else if (d == 0 && (t[i].Is("FROM") || t[i].Is("WHERE") || t[i].Is("ORDER") || t[i].Is("GROUP"))) { from = i; break; }
        }
        var targets = new List<string>(); var q = new List<Tok> { t[0] };
        foreach (var item in SplitTop(t.GetRange(1, from - 1)))
        {
            targets.Add(item[0].V[1..].ToLowerInvariant());
            if (q.Count > 1) q.Add(new Tok(TK.Op, ",", 0, 0));
            q.AddRange(item.Skip(2));
        }
        q.AddRange(t.Skip(from));
        var tr = NewTranslator();
        var row = Query(tr.Translate(q), ctx, tr, out long n);
        if (row != null) for (int i = 0; i < targets.Count; i++) if (ctx.Vars.TryGetValue(targets[i], out var v)) v.Value = row[i];
        rowCount = n;
    }

    bool Cond(List<Tok> cond, Ctx ctx)
    {
        var q = new List<Tok> { new(TK.Word, "SELECT", 0, 0), new(TK.Word, "CASE", 0, 0), new(TK.Word, "WHEN", 0, 0), new(TK.Op, "(", 0, 0) };
        q.AddRange(cond);
        q.AddRange(new[] { new Tok(TK.Op, ")", 0, 0), new(TK.Word, "THEN", 0, 0), new(TK.Num, "1", 0, 0), new(TK.Word, "ELSE", 0, 0), new(TK.Num, "0", 0, 0), new(TK.Word, "END", 0, 0) });
        return Convert.ToInt32(Eval(q, ctx, true)) == 1;
    }

    object Eval(List<Tok> expr, Ctx ctx, bool isQuery = false)
    {
        if (expr.Count == 1)
        {
            var x = expr[0];
            if (x.K == TK.Str) return x.V;
            if (x.K == TK.Num && int.TryParse(x.V, out var n)) return n;
            if (x.Is("NULL")) return DBNull.Value;
            if (x.K == TK.Var && !x.V.StartsWith("@@"))
                return ctx.Vars.TryGetValue(x.V[1..].ToLowerInvariant(), out var v) ? v.Value : throw new TSqlError($"Must declare the scalar variable \"{x.V}\".", 137);
        }
        if (expr.Count == 2 && expr[0].IsOp("-") && expr[1].K == TK.Num && int.TryParse(expr[1].V, out var neg)) return -neg;
        var q = isQuery ? expr : new List<Tok>(expr);
        if (!isQuery) q.Insert(0, new Tok(TK.Word, "SELECT", 0, 0));
        var tr = NewTranslator();
        var row = Query(tr.Translate(q), ctx, tr, out _);
        return row == null ? DBNull.Value : row[0];
    }

    /// <summary>Runs a query and returns its last row (null when none).</summary>
    object[] Query(string sql, Ctx ctx, Translator tr, out long rows)
    {
        using var cmd = Command(sql, ctx, tr);
        using var r = cmd.ExecuteReader();
        object[] last = null; rows = 0;
        while (r.Read()) { last = new object[r.FieldCount]; r.GetValues(last); rows++; }
        return last;
    }

    static readonly bool Trace = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") == "1";

    NpgsqlCommand Command(string sql, Ctx ctx, Translator tr)
    {
        if (Trace) Console.WriteLine($"[{db}] {sql}");
        var cmd = new NpgsqlCommand(sql, pg, tx);
        if (tr != null)
            foreach (var name in tr.UsedVars)
            {
                if (!ctx.Vars.TryGetValue(name, out var v)) throw new TSqlError($"Must declare the scalar variable \"@{name}\".", 137);
                cmd.Parameters.Add(Param(name, v));
            }
        return cmd;
    }

    static NpgsqlParameter Param(string name, Var v)
    {
        var p = new NpgsqlParameter { ParameterName = name };
        object val = v.Value ?? DBNull.Value; bool nul = val is DBNull;
        switch (BaseType(v.Type ?? ""))
        {
            case "int": case "integer": p.NpgsqlDbType = NpgsqlDbType.Integer; if (!nul) val = Convert.ToInt32(val); break;
            case "bigint": p.NpgsqlDbType = NpgsqlDbType.Bigint; if (!nul) val = Convert.ToInt64(val); break;
            case "smallint": case "tinyint": p.NpgsqlDbType = NpgsqlDbType.Smallint; if (!nul) val = Convert.ToInt16(val); break;
            case "bit": p.NpgsqlDbType = NpgsqlDbType.Boolean; if (!nul) val = val is string s ? s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase) : Convert.ToBoolean(val); break;
            case "decimal": case "numeric": case "money": case "smallmoney": p.NpgsqlDbType = NpgsqlDbType.Numeric; if (!nul) val = Convert.ToDecimal(val); break;
            case "float": p.NpgsqlDbType = NpgsqlDbType.Double; if (!nul) val = Convert.ToDouble(val); break;
            case "real": p.NpgsqlDbType = NpgsqlDbType.Real; if (!nul) val = Convert.ToSingle(val); break;
            case "date": p.NpgsqlDbType = NpgsqlDbType.Date; if (!nul) val = DateTime.SpecifyKind(Convert.ToDateTime(val).Date, DateTimeKind.Unspecified); break;
            case "datetime": case "datetime2": case "smalldatetime":
                p.NpgsqlDbType = NpgsqlDbType.Timestamp; if (!nul) val = DateTime.SpecifyKind(val is DateTimeOffset o ? o.UtcDateTime : Convert.ToDateTime(val), DateTimeKind.Unspecified); break;
            case "datetimeoffset": p.NpgsqlDbType = NpgsqlDbType.TimestampTz; if (!nul) val = val is DateTimeOffset o2 ? o2.UtcDateTime : DateTime.SpecifyKind(Convert.ToDateTime(val), DateTimeKind.Utc); break;
            case "time": p.NpgsqlDbType = NpgsqlDbType.Time; break;
            case "uniqueidentifier": p.NpgsqlDbType = NpgsqlDbType.Uuid; if (!nul && val is string gs) val = Guid.Parse(gs); break;
            case "varbinary": case "binary": case "image": p.NpgsqlDbType = NpgsqlDbType.Bytea; break;
            case "xml": p.NpgsqlDbType = NpgsqlDbType.Xml; if (!nul) val = Convert.ToString(val); break;
            default: p.NpgsqlDbType = NpgsqlDbType.Text; if (!nul) val = TdsWriter.Text(val); break;
        }
        p.Value = val;
        return p;
    }

    /// <summary>Runs one rewritten statement and sends its rows (if any) and a DONE with the true count.</summary>
    void RunSql(string sql, Ctx ctx, TdsWriter w, int curCmd, Translator tr = null)
    {
        var tiny = Cat().TinyInts; // before the reader holds the connection
        var results = new List<(List<TdsColumn> Cols, List<int> Derived, List<object[]> Rows)>();
        int fields, affected;
        using (var cmd = Command(sql, ctx, tr))
        using (var r = cmd.ExecuteReader())
        {
            do
            {
                if (r.FieldCount == 0) continue;
                var derived = new List<int>(); var rows = new List<object[]>();
                results.Add((Columns(r, tiny, derived), derived, rows));
                while (r.Read()) { var vals = new object[r.FieldCount]; r.GetValues(vals); rows.Add(vals); }
            } while (r.NextResult());
            fields = r.FieldCount; affected = r.RecordsAffected;
        }
        // A smallint no table column gives (of a UNION, CAST, subquery) may be a tinyint: PostgreSQL keeps
        // its declared type though its wire names the base type, so the query's own types are asked for.
        if (results.Count == 1 && results[0].Derived.Count > 0 && sql.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase))
        {
            var (cols, derived, _) = results[0];
            var types = Query($"SELECT {string.Join(", ", derived.Select(i => $"pg_typeof(p.c{i})::text"))} FROM (SELECT) o LEFT JOIN (SELECT * FROM ({sql}) q LIMIT 0) "
                + $"p({string.Join(", ", cols.Select((_, i) => "c" + i))}) ON true", ctx, tr, out _);
            for (int k = 0; k < derived.Count; k++) if ((string)types[k] == "tsql_tinyint") cols[derived[k]].Kind = Kind.Int1;
        }
        long count = 0;
        foreach (var (cols, _, rows) in results) { w.ColMetadata(cols); foreach (var vals in rows) w.Row(cols, vals); count += rows.Count; }
        if (fields == 0 || curCmd != 0xC1) count = Math.Max(0, affected);
        rowCount = count;
        w.Done(ctx.InProc ? (byte)0xFF : (byte)0xFD, noCount ? 0 : 0x10, curCmd, count);
    }

    static List<TdsColumn> Columns(NpgsqlDataReader r, HashSet<(uint, int)> tiny, List<int> derived)
    {
        var cols = new List<TdsColumn>();
        System.Collections.ObjectModel.ReadOnlyCollection<Npgsql.Schema.NpgsqlDbColumn> schema = null;
        for (int i = 0; i < r.FieldCount; i++)
        {
            string type = r.GetDataTypeName(i);
            type = System.Text.RegularExpressions.Regex.Replace(type, @"\(\d+(, *\d+)?\)", "");
            if (type is "smallint" or "numeric") schema ??= r.GetColumnSchema();
            byte scale = 0;
            if (type == "numeric") scale = (byte)Math.Min(schema[i].NumericScale ?? 10, 28);
            if (type == "smallint" && schema[i].TableOID != 0 && tiny.Contains((schema[i].TableOID, schema[i].ColumnAttributeNumber ?? 0))) type = "tsql_tinyint";
            else if (type == "smallint" && schema[i].TableOID == 0) derived.Add(i);
            // A PostgreSQL type not listed here, such as time or xml, reaches the client as an
            // nvarchar column, and timestamps with or without time zone both arrive as datetime2.
            // SQL Server sends time, xml, datetime and datetimeoffset columns as those types, the
            // last with its offset.
            var kind = type switch
            {
                "integer" => Kind.Int4, "bigint" => Kind.Int8, "smallint" => Kind.Int2, "tsql_tinyint" => Kind.Int1, "boolean" => Kind.Bit,
                "double precision" => Kind.Float8, "real" => Kind.Float4, "numeric" => Kind.Decimal, "oid" => Kind.Int8,
                "timestamp without time zone" or "timestamp with time zone" => Kind.DateTime2, "date" => Kind.Date,
                "uuid" => Kind.Guid, "bytea" => Kind.VarBinary, _ => Kind.NVarChar
            };
            cols.Add(new TdsColumn(r.GetName(i) == "?column?" ? "" : r.GetName(i), kind, scale));
        }
        return cols;
    }
}
