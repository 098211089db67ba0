// Stand-in for SQL Server: T-SQL tokens, statements and their rewriting into PostgreSQL.
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

/// <summary>
/// Splits a T-SQL batch into tokens, groups them into simple statements and into BEGIN/END, IF,
/// WHILE and TRY/CATCH blocks, then rewrites one simple statement's tokens into PostgreSQL text.
/// Whole forms such as TOP, APPLY and CONVERT are reshaped first, and then each token is mapped to
/// its PostgreSQL spelling. Variables are left for the caller to bind.
/// </summary>
enum TK { Word, Ident, Str, Num, Var, Op }

class Tok
{
    public TK K; public string V; public int Pos, End;
    public string U => K == TK.Word ? V.ToUpperInvariant() : null;
    public bool Is(string word) => K == TK.Word && string.Equals(V, word, StringComparison.OrdinalIgnoreCase);
    public bool IsOp(string op) => K == TK.Op && V == op;
    public Tok(TK k, string v, int pos, int end) { K = k; V = v; Pos = pos; End = end; }
    public override string ToString() => V;
}

static class Lexer
{
    public static List<Tok> Tokens(string s)
    {
        var r = new List<Tok>(); int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i]; int st = i;
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*')
            {
                int depth = 0;
                while (i < n)
                {
                    if (s[i] == '/' && i + 1 < n && s[i + 1] == '*') { depth++; i += 2; }
                    else if (s[i] == '*' && i + 1 < n && s[i + 1] == '/') { depth--; i += 2; if (depth == 0) break; }
                    else i++;
                }
                continue;
            }
            if (c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : '"'; var sb = new StringBuilder(); i++;
                while (i < n) { if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                r.Add(new Tok(TK.Ident, sb.ToString(), st, i)); continue;
            }
            if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\''))
            {
                if (c != '\'') i++;
                var sb = new StringBuilder(); i++;
                while (i < n) { if (s[i] == '\'') { if (i + 1 < n && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                r.Add(new Tok(TK.Str, sb.ToString(), st, i)); continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X')) { i += 2; while (i < n && Uri.IsHexDigit(s[i])) i++; }
                else
                {
                    while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+')) { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                }
                r.Add(new Tok(TK.Num, s[st..i], st, i)); continue;
            }
            if (c == '@')
            {
                i++; if (i < n && s[i] == '@') i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '$' || s[i] == '@')) i++;
                r.Add(new Tok(TK.Var, s[st..i], st, i)); continue;
            }
            if (char.IsLetter(c) || c == '_' || c == '#')
            {
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '$' || s[i] == '@')) i++;
                r.Add(new Tok(TK.Word, s[st..i], st, i)); continue;
            }
            string two = i + 1 < n ? s.Substring(i, 2) : "";
            if (two is "<>" or "!=" or "<=" or ">=" or "+=" or "-=" or "*=" or "/=" or "!<" or "!>" or "::") { r.Add(new Tok(TK.Op, two, st, i + 2)); i += 2; continue; }
            r.Add(new Tok(TK.Op, c.ToString(), st, i + 1)); i++;
        }
        return r;
    }
}

abstract class Stmt { }
class SimpleStmt : Stmt
{
    public List<Tok> T; public int Start, End;
    public string Head => T.Count > 0 && T[0].K == TK.Word ? T[0].U : "";
}
class BlockStmt : Stmt { public List<Stmt> Body = new(); }
class IfStmt : Stmt { public List<Tok> Cond; public Stmt Then, Else; }
class WhileStmt : Stmt { public List<Tok> Cond; public Stmt Body; }
class TryStmt : Stmt { public BlockStmt Try, Catch; }

/// <summary>Splits a batch into statements and control-of-flow blocks.</summary>
class Parser
{
    readonly List<Tok> t; int p; readonly string src;
    public Parser(string source) { src = source; t = Lexer.Tokens(source); }
    public Parser(string source, List<Tok> toks) { src = source; t = toks; }

    static readonly HashSet<string> Starts = new(StringComparer.OrdinalIgnoreCase) {
        "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE", "EXEC", "EXECUTE", "PRINT", "RETURN", "IF", "WHILE",
        "BEGIN", "CREATE", "ALTER", "DROP", "GRANT", "DENY", "REVOKE", "TRUNCATE", "USE", "COMMIT", "ROLLBACK",
        "RAISERROR", "THROW", "BREAK", "CONTINUE", "GOTO", "MERGE", "SAVE" };

    Tok Peek(int k = 0) => p + k < t.Count ? t[p + k] : null;

    public List<Stmt> ParseAll()
    {
        var r = new List<Stmt>();
        while (true) { SkipSemis(); if (p >= t.Count) break; r.Add(Statement()); }
        return r;
    }

    void SkipSemis() { while (p < t.Count && t[p].IsOp(";")) p++; }

    Stmt Statement()
    {
        SkipSemis();
        var a = Peek();
        if (a == null) return new BlockStmt();
        if (a.Is("BEGIN"))
        {
            var b = Peek(1);
            if (b != null && (b.Is("TRAN") || b.Is("TRANSACTION") || b.Is("DISTRIBUTED"))) return Simple();
            if (b != null && b.Is("TRY"))
            {
                p += 2; var tr = new TryStmt { Try = BlockUntil("TRY") };
                if (Peek() != null && Peek().Is("BEGIN") && Peek(1) != null && Peek(1).Is("CATCH")) { p += 2; tr.Catch = BlockUntil("CATCH"); }
                return tr;
            }
            p++; return BlockUntil(null);
        }
        if (a.Is("IF") || a.Is("WHILE"))
        {
            p++; var cond = Expr();
            var then = Statement();
            if (a.Is("WHILE")) return new WhileStmt { Cond = cond, Body = then };
            SkipSemis();
            Stmt els = null;
            if (Peek() != null && Peek().Is("ELSE")) { p++; els = Statement(); }
            return new IfStmt { Cond = cond, Then = then, Else = els };
        }
        if ((a.Is("CREATE") || a.Is("ALTER")) && Peek(1) != null)
        {
            int k = 1; if (Peek(1).Is("OR") && Peek(2) != null && Peek(2).Is("ALTER")) k = 3;
            var w = Peek(k);
            if (w != null && (w.Is("PROC") || w.Is("PROCEDURE") || w.Is("VIEW") || w.Is("FUNCTION") || w.Is("TRIGGER")))
            {
                var s = new SimpleStmt { T = t.GetRange(p, t.Count - p), Start = t[p].Pos, End = t[^1].End };
                p = t.Count; return s;
            }
        }
        return Simple();
    }

    BlockStmt BlockUntil(string endWord)
    {
        var b = new BlockStmt();
        while (true)
        {
            SkipSemis();
            var x = Peek();
            if (x == null) throw new TSqlError("Incorrect syntax: missing END.", 102);
            if (x.Is("END")) { p++; if (endWord != null && Peek() != null && Peek().Is(endWord)) p++; return b; }
            b.Body.Add(Statement());
        }
    }

    /// <summary>A condition: tokens up to the first statement keyword outside parentheses.</summary>
    List<Tok> Expr()
    {
        int depth = 0, cases = 0; var r = new List<Tok>();
        while (p < t.Count)
        {
            var x = t[p];
            if (depth == 0 && cases == 0 && x.K == TK.Word && Starts.Contains(x.V)) break;
            if (x.IsOp("(")) depth++; else if (x.IsOp(")")) depth--;
            else if (x.Is("CASE")) cases++; else if (x.Is("END") && cases > 0) cases--;
            r.Add(x); p++;
        }
        return r;
    }

    SimpleStmt Simple()
    {
        int st = p; var head = t[p].U ?? ""; p++;
        int depth = 0, cases = 0; bool seenMain = false, seenSet = false, cursor = false;
        while (p < t.Count)
        {
            var x = t[p]; var prev = t[p - 1];
            if (x.IsOp("(")) depth++;
            else if (x.IsOp(")")) depth--;
            else if (depth == 0 && x.IsOp(";")) break;
            else if (x.Is("CASE")) cases++;
            else if (x.Is("END")) { if (cases > 0) cases--; else if (depth == 0) break; }
            else if (depth == 0 && cases == 0 && x.Is("ELSE")) break;
            else if (x.Is("CURSOR")) cursor = true;
            else if (depth == 0 && head == "INSERT" && x.Is("VALUES")) seenMain = true;
            else if (depth == 0 && cases == 0 && x.K == TK.Word && Starts.Contains(x.V) && !Continues(head, x, prev, ref seenMain, ref seenSet, cursor)) break;
            p++;
        }
        return new SimpleStmt { T = t.GetRange(st, p - st), Start = t[st].Pos, End = t[p - 1].End };
    }

    static bool Continues(string head, Tok x, Tok prev, ref bool seenMain, ref bool seenSet, bool cursor)
    {
        string w = x.U, pv = prev.K == TK.Word ? prev.U : prev.V;
        if (pv is "UNION" or "ALL" or "EXCEPT" or "INTERSECT" or "(") return true;
        switch (w)
        {
            case "SELECT":
                if (head == "INSERT" && !seenMain) { seenMain = true; return true; }
                if (head == "WITH" && !seenMain) { seenMain = true; return true; }
                if (head == "DECLARE" && cursor) return true;
                return false;
            case "INSERT": case "UPDATE": case "DELETE":
                if (pv is "ON" or "FOR" or "INSTEAD" or "AFTER" or ",") return true;
                if (head == "WITH" && !seenMain) { seenMain = true; return true; }
                if (head == "GRANT" || head == "DENY" || head == "REVOKE") return true;
                return false;
            case "SET":
                if (head == "UPDATE" && !seenSet) { seenSet = true; return true; }
                if (pv is "DELETE" or "UPDATE") return true;
                return head == "ALTER";
            case "DROP": return head == "ALTER";
            case "EXEC": case "EXECUTE":
                if (head is "GRANT" or "DENY" or "REVOKE") return true;
                if (head == "INSERT" && !seenMain) { seenMain = true; return true; }
                return false;
            case "IF": return pv is "TABLE" or "VIEW" or "PROCEDURE" or "PROC" or "INDEX" or "EXISTS" or "DATABASE";
            case "CREATE": case "ALTER": case "GRANT": return false;
        }
        return false;
    }
}

/// <summary>Names in a database, by lower-case name, as PostgreSQL keeps them: identifiers take the catalog's case.</summary>
class Catalog
{
    public Dictionary<string, string> Names = new();
    public HashSet<string> SystemNames = new();
    public HashSet<(uint, int)> TinyInts = new();
    public string Case(string name) => Names.TryGetValue(name.ToLowerInvariant(), out var n) ? n : name;
}

/// <summary>Rewrites one T-SQL statement into PostgreSQL text. Variables stay @name (bound by the caller).</summary>
class Translator
{
    public Catalog Catalog; public long RowCount; public int TranCount;
    public HashSet<string> UsedVars = new();

    static readonly HashSet<string> Keywords = new(StringComparer.OrdinalIgnoreCase) {
        "ADD","ALL","ALTER","AND","ANY","AS","ASC","AUTHORIZATION","BEGIN","BETWEEN","BREAK","BY","CASCADE","CASE","CHECK",
        "CLOSE","COALESCE","COLUMN","COMMIT","CONSTRAINT","CONTINUE","CREATE","CROSS","CURRENT","CURRENT_DATE",
        "CURRENT_TIME","CURRENT_TIMESTAMP","CURRENT_USER","CURSOR","DATABASE","DEALLOCATE","DECLARE","DEFAULT","DELETE","DENY",
        "DESC","DISTINCT","DROP","ELSE","END","ESCAPE","EXCEPT","EXEC","EXECUTE","EXISTS","FETCH","FOR","FOREIGN",
        "FROM","FULL","FUNCTION","GRANT","GROUP","HAVING","IF","IN","INDEX","INNER","INSERT","INTERSECT","INTO","IS","JOIN","KEY",
        "LEFT","LIKE","NOT","NULL","NULLIF","OF","OFF","ON","OPEN","OPTION","OR","ORDER","OUTER","OVER","PERCENT","PRIMARY",
        "PROC","PROCEDURE","REFERENCES","RETURN","REVOKE","RIGHT","ROLLBACK","SCHEMA","SELECT","SET","SOME","TABLE","THEN","TO",
        "TOP","TRAN","TRANSACTION","TRIGGER","TRUNCATE","UNION","UNIQUE","UPDATE","USE","VALUES","VIEW","WHEN","WHERE","WHILE","WITH",
        "CAST","CONVERT","NO","ONLY","ROWS","NEXT","OFFSET","FIRST","PARTITION","NOCHECK","APPLY" };

    static readonly HashSet<string> Types = new(StringComparer.OrdinalIgnoreCase) {
        "int","integer","bigint","smallint","tinyint","bit","nvarchar","varchar","nchar","char","character","ntext","text","datetime",
        "datetime2","smalldatetime","date","time","datetimeoffset","uniqueidentifier","decimal","numeric","money","smallmoney",
        "float","real","image","varbinary","binary","sysname","xml","sql_variant","timestamp","rowversion" };

    /// <summary>
    /// USER_NAME is mapped to the same call as SUSER_NAME here, while in SQL Server USER_NAME gives
    /// the database user name rather than the login name.
    /// </summary>
    static readonly Dictionary<string, string> Functions = new(StringComparer.OrdinalIgnoreCase) {
        ["ISNULL"] = "COALESCE", ["SUM"] = "tsql_sum", ["LEN"] = "len", ["GETDATE"] = "getdate", ["NEWID"] = "newid", ["SUBSTRING"] = "substr",
        ["CEILING"] = "ceil", ["USER_NAME"] = "suser_sname", ["SUSER_NAME"] = "suser_sname", ["SYSTEM_USER"] = "suser_sname" };

    /// <summary>T-SQL type name (lower case, no size) to PostgreSQL; size and "(max)" are handled by the caller.</summary>
    public static string PgType(string t, List<string> args)
    {
        string a = args.Count > 0 ? "(" + string.Join(",", args) + ")" : "";
        bool max = args.Count == 1 && args[0].Equals("max", StringComparison.OrdinalIgnoreCase);
        switch (t.ToLowerInvariant())
        {
            case "int": case "integer": return "integer";
            case "bigint": return "bigint";
            case "smallint": return "smallint";
            case "tinyint": return "tsql_tinyint";
            case "bit": return "boolean";
            // A varchar or nvarchar with no length becomes varchar(1) in every position, including
            // CAST and CONVERT. SQL Server defaults to a length of 30 there and to 1 only in
            // declarations.
            case "nvarchar": case "varchar": return max || args.Count == 0 ? (args.Count == 0 ? "varchar(1)" : "text") : "varchar" + a;
            case "nchar": case "char": case "character": return "char" + a;
            case "ntext": case "text": case "sql_variant": return "text";
            case "sysname": return "varchar(128)";
            case "datetime": return "timestamp(3)";
            case "smalldatetime": return "timestamp(0)";
            // A datetime2 of precision 7, which is SQL Server's default of 100 ns steps, falls
            // back here to a timestamp of microseconds.
            case "datetime2": return "timestamp" + (args.Count == 1 && int.Parse(args[0]) <= 6 ? a : "");
            case "date": return "date";
            case "time": return "time";
            case "datetimeoffset": return "timestamptz";
            case "uniqueidentifier": return "uuid";
            case "decimal": case "numeric": return "numeric" + (args.Count > 0 ? a : "(18,0)");
            case "money": return "numeric(19,4)";
            case "smallmoney": return "numeric(10,4)";
            case "float": return "double precision";
            case "real": return "real";
            // SQL Server fills timestamp and rowversion columns itself on every insert and update.
            // Mapped to bytea, they get no value of their own here.
            case "image": case "varbinary": case "binary": case "timestamp": case "rowversion": return "bytea";
            case "xml": return "xml";
        }
        return t;
    }

    public static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

    /// <summary>Structural rewrites on the raw text (forms that are easier matched whole).</summary>
    public static string Pre(string sql)
    {
        // A row's columns as name/value pairs: FOR XML RAW + nodes('row/@*') -> json_each_text (NULL columns left out, as FOR XML does).
        return Regex.Replace(sql,
            @"SELECT\s+(\w+)\.(\w+)\.value\('local-name\(\.\)',\s*'[^']*'\)\s+as\s+(\[?\w+\]?)\s*,\s*\1\.\2\.value\('\.',\s*'[^']*'\)\s+as\s+(\[?\w+\]?)\s+FROM\s+\(SELECT\s+\(SELECT\s+(\w+)\.\*\s+FOR\s+XML\s+RAW,\s*TYPE\)\s+as\s+(\w+)\s+(FROM.*?)\)\s*(\w+)\s+CROSS\s+APPLY\s+\8\.\6\.nodes\('row/@\*'\)\s+AS\s+\1\(\2\)",
            "SELECT xml_attr.xml_attr_name AS $3, xml_attr.xml_attr_value AS $4 FROM (SELECT to_json($5) AS $6 $7) $8 CROSS APPLY json_each_text($8.$6) AS xml_attr(xml_attr_name, xml_attr_value) WHERE xml_attr.xml_attr_value IS NOT NULL",
            RegexOptions.IgnoreCase | RegexOptions.Singleline);
    }

    public string Translate(List<Tok> input)
    {
        var t = new List<Tok>(input);
        string head = t.Count > 0 ? t[0].U ?? "" : "";
        bool ddl = (head == "CREATE" || head == "ALTER") && t.Count > 1 && t[1].Is("TABLE");
        Structural(t, ddl);
        // INSERT [INTO] and DELETE [FROM]: PostgreSQL needs the keyword.
        if (head == "INSERT" && t.Count > 1 && !t[1].Is("INTO")) t.Insert(1, W("INTO"));
        if (head == "CREATE" && ddl && t.Count > 2 && t[2].V.StartsWith("#")) t.Insert(1, Op("TEMP"));
        if (head == "WITH" && !t[1].Is("RECURSIVE")) t.Insert(1, Op("RECURSIVE"));
        if (head == "DELETE" && t.Count > 1 && !t[1].Is("FROM") && !t.Skip(2).Any(x => x.Is("FROM"))) t.Insert(1, W("FROM"));
        var sb = new StringBuilder();
        var castDepth = new Stack<int>(); int depth = 0, likeDepth = -1;
        // Statements on the system views name their columns in lower case.
        bool system = t.Where((x, k) => k + 1 < t.Count && t[k + 1].IsOp(".") && (x.V.Equals("sys", StringComparison.OrdinalIgnoreCase) || x.V.Equals("information_schema", StringComparison.OrdinalIgnoreCase))).Any()
            || t.Any(x => x.K is TK.Word or TK.Ident && x.V.ToLowerInvariant() is "sysobjects" or "syscolumns" or "sysdatabases");
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i]; Tok prev = i > 0 ? t[i - 1] : null, next = i + 1 < t.Count ? t[i + 1] : null;
            string o;
            switch (x.K)
            {
                case TK.Str: o = "'" + x.V.Replace("'", "''") + "'"; break;
                case TK.Num: o = x.V.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? "'\\x" + x.V[2..] + "'::bytea" : x.V; break;
                case TK.Var: o = Var(x.V); break;
                case TK.Op:
                    if (x.V == "(") depth++;
                    if (x.V == ")") { if (castDepth.Count > 0 && castDepth.Peek() == depth) castDepth.Pop(); depth--; }
                    o = x.V == "!<" ? ">=" : x.V == "!>" ? "<=" : x.V; break;
                default:
                    {
                        bool typePos = Types.Contains(x.V) && IsTypePosition(t, i, ddl, castDepth.Count > 0 && castDepth.Peek() == depth);
                        if (typePos)
                        {
                            bool column = ddl && !(prev != null && prev.Is("AS"));
                            o = TypeAt(t, ref i);
                            if (column && (o.StartsWith("varchar") || o.StartsWith("char") || o == "text")) o += " COLLATE tsql_ci";
                            break;
                        }
                        if (x.K == TK.Word && next != null && next.IsOp("(") && !TableBefore(prev) && !(prev != null && prev.IsOp(".")))
                        {
                            if (x.Is("CAST")) castDepth.Push(depth + 1);
                            o = Functions.TryGetValue(x.V, out var f) ? f : Keywords.Contains(x.V) ? x.U : x.V;
                            break;
                        }
                        if (x.K == TK.Word && x.V.StartsWith("#")) { o = Quote(x.V); break; }
                        if (x.K == TK.Word && Keywords.Contains(x.V) && !(prev != null && prev.IsOp(".")))
                        {
                            // LIKE ignores case; the pattern's explicit collation lets it run on columns of tsql_ci.
                            if (x.Is("LIKE")) { o = "ILIKE"; likeDepth = depth; } else o = x.U;
                            break;
                        }
                        if (x.K == TK.Word && x.V.Equals("SYSTEM_USER", StringComparison.OrdinalIgnoreCase)) { o = "suser_sname()"; break; }
                        bool qualified = prev != null && prev.IsOp(".");
                        string schemaName = qualified && i >= 2 ? t[i - 2].V.ToLowerInvariant() : null;
                        // An alias (after AS) is named as written, as the result columns SQL Server returns.
                        o = Quote(schemaName is "information_schema" or "sys" || (system && Catalog.SystemNames.Contains(x.V.ToLowerInvariant())) ? x.V.ToLowerInvariant()
                            : prev != null && prev.Is("AS") ? x.V : Catalog.Case(x.V));
                        break;
                    }
            }
            if (sb.Length > 0) sb.Append(' ');
            sb.Append(o);
            if (likeDepth >= 0 && !x.Is("LIKE") && depth == likeDepth && (next == null || next.IsOp(",") || next.IsOp(")") || next.IsOp(";") || (next.K == TK.Op && char.IsLetter(next.V[0]))
                || (next.K == TK.Word && Keywords.Contains(next.V) && !(i + 2 < t.Count && t[i + 2].IsOp("(")))))
            { sb.Append(" COLLATE \"C\""); likeDepth = -1; }
        }
        return sb.ToString();
    }

    static bool TableBefore(Tok prev) =>
        prev != null && prev.K == TK.Op && prev.V is "RECURSIVE" or "LATERAL" || prev != null && prev.K == TK.Word && prev.U is "INTO" or "INSERT" or "TABLE" or "REFERENCES" or "JOIN" or "FROM" or "UPDATE" or "VIEW" or "ON" or "AS" or "WITH" or "LATERAL" or "EXISTS";

    bool IsTypePosition(List<Tok> t, int i, bool ddl, bool inCastAs)
    {
        var prev = i > 0 ? t[i - 1] : null; if (prev == null) return false;
        if (prev.K == TK.Var) return true;
        if (inCastAs && prev.Is("AS")) return true;
        if (prev.Is("TYPE")) return true;
        if (!ddl) return false;
        var pp = i > 1 ? t[i - 2] : null;
        bool prevIsName = prev.K == TK.Ident || (prev.K == TK.Word && !Keywords.Contains(prev.V));
        return prevIsName && pp != null && (pp.IsOp("(") || pp.IsOp(",") || pp.Is("ADD") || pp.Is("COLUMN"));
    }

    static string TypeAt(List<Tok> t, ref int i)
    {
        string name = t[i].V; var args = new List<string>();
        if (i + 1 < t.Count && t[i + 1].IsOp("("))
        {
            int j = i + 2;
            while (j < t.Count && !t[j].IsOp(")")) { if (!t[j].IsOp(",")) args.Add(t[j].V); j++; }
            i = j;
        }
        // The size of float is discarded, so float(1) to float(24) still become double precision
        // here, where SQL Server stores them as a 4-byte real.
        if (name.Equals("float", StringComparison.OrdinalIgnoreCase) || name.Equals("varbinary", StringComparison.OrdinalIgnoreCase) || name.Equals("binary", StringComparison.OrdinalIgnoreCase)) args.Clear();
        return PgType(name, args);
    }

    string Var(string v)
    {
        switch (v.ToUpperInvariant())
        {
            case "@@ROWCOUNT": return RowCount.ToString();
            case "@@IDENTITY": return "scope_identity()";
            // @@ERROR is always 0 here, while SQL Server gives the error number of the previous
            // statement.
            case "@@ERROR": return "0";
            case "@@TRANCOUNT": return TranCount.ToString();
            case "@@SPID": return "pg_backend_pid()";
            // @@VERSION returns PostgreSQL's version string here, not a SQL Server one.
            case "@@VERSION": return "version()";
            // @@SERVERNAME is a fixed literal here, while SQL Server returns the name of the local
            // server.
            case "@@SERVERNAME": return "'SQLSTANDIN'";
            // @@FETCH_STATUS is always -1 here, while SQL Server gives 0 after a FETCH that
            // returned a row.
            case "@@FETCH_STATUS": return "-1";
        }
        var name = v[1..].ToLowerInvariant();
        UsedVars.Add(name);
        return "@" + name;
    }

    static int Match(List<Tok> t, int open)
    {
        int d = 0;
        for (int j = open; j < t.Count; j++) { if (t[j].IsOp("(")) d++; else if (t[j].IsOp(")")) { d--; if (d == 0) return j; } }
        return t.Count - 1;
    }

    static Tok W(string s) => new(TK.Word, s, 0, 0);
    static Tok Op(string s) => new(TK.Op, s, 0, 0);

    /// <summary>Rewrites whole forms: names with a database part, TOP, APPLY, CONVERT, date functions, COUNT, DDL options.</summary>
    void Structural(List<Tok> t, bool ddl)
    {
        if (ddl) t.RemoveAll(x => x.Is("CLUSTERED") || x.Is("NONCLUSTERED"));
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i];
            // db.schema.name and db..name: PostgreSQL names one database per connection.
            if ((x.K == TK.Word || x.K == TK.Ident) && i + 3 < t.Count && t[i + 1].IsOp(".") && (i == 0 || !t[i - 1].IsOp(".")))
            {
                if (t[i + 2].IsOp(".") && (t[i + 3].K is TK.Word or TK.Ident)) { t.RemoveRange(i, 3); x = t[i]; }
                else if ((t[i + 2].K is TK.Word or TK.Ident) && i + 4 < t.Count && t[i + 3].IsOp(".") && (t[i + 4].K is TK.Word or TK.Ident)) { t.RemoveRange(i, 2); x = t[i]; }
            }
            // An explicit COLLATE clause and its name are dropped, so a comparison here does not
            // follow the named collation as it would in SQL Server.
            if (x.Is("COLLATE") && i + 1 < t.Count) { t.RemoveRange(i, 2); i--; continue; }
            if (x.Is("ORDER") && i + 1 < t.Count && t[i + 1].Is("BY")) { NullsAsSqlServer(t, i + 2); continue; }
            if (x.Is("TOP") && i > 0)
            {
                int j = i + 1; List<Tok> n;
                if (j < t.Count && t[j].IsOp("(")) { int m = Match(t, j); n = t.GetRange(j, m - j + 1); j = m + 1; }
                else { n = new List<Tok> { t[j] }; j++; }
                // With PERCENT, TOP is removed and no LIMIT is added, so every row comes back. SQL
                // Server returns only that share of the rows.
                bool percent = j < t.Count && t[j].Is("PERCENT"); if (percent) j++;
                // WITH TIES is dropped, so rows that tie with the last one are cut off at n here,
                // while SQL Server returns them too.
                if (j + 1 < t.Count && t[j].Is("WITH") && t[j + 1].Is("TIES")) j += 2;
                t.RemoveRange(i, j - i);
                if (!percent)
                {
                    int d = 0, k = i;
                    for (; k < t.Count; k++)
                    {
                        if (t[k].IsOp("(")) d++;
                        else if (t[k].IsOp(")")) { if (d == 0) break; d--; }
                        else if (d == 0 && (t[k].Is("UNION") || t[k].Is("EXCEPT") || t[k].Is("INTERSECT") || t[k].IsOp(";"))) break;
                    }
                    var lim = new List<Tok> { Op("LIMIT") }; lim.AddRange(n);
                    t.InsertRange(k, lim);
                }
                i--; continue;
            }
            if ((x.Is("CROSS") || x.Is("OUTER")) && i + 1 < t.Count && t[i + 1].Is("APPLY"))
            {
                bool outer = x.Is("OUTER");
                t[i] = Op(outer ? "LEFT JOIN" : "CROSS JOIN"); t[i + 1] = Op("LATERAL");
                if (outer && i + 2 < t.Count)
                {
                    int m = t[i + 2].IsOp("(") ? Match(t, i + 2) : (i + 3 < t.Count && t[i + 3].IsOp("(") ? Match(t, i + 3) : i + 2);
                    int k = m + 1;
                    if (k < t.Count && t[k].Is("AS")) k++;
                    if (k < t.Count && (t[k].K == TK.Ident || (t[k].K == TK.Word && !Keywords.Contains(t[k].V)))) k++;
                    if (k < t.Count && t[k].IsOp("(")) k = Match(t, k) + 1;
                    t.InsertRange(k, new[] { Op("ON TRUE") });
                }
                continue;
            }
            if (x.Is("CONVERT") && i + 1 < t.Count && t[i + 1].IsOp("("))
            {
                int m = Match(t, i + 1); var args = SplitArgs(t, i + 1, m);
                if (args.Count >= 2)
                {
                    var r = new List<Tok> { W("CAST"), Op("(") }; r.AddRange(args[1]); r.Add(W("AS")); r.AddRange(args[0]); r.Add(Op(")"));
                    t.RemoveRange(i, m - i + 1); t.InsertRange(i, r);
                }
                continue;
            }
            if ((x.Is("DATEADD") || x.Is("DATEDIFF") || x.Is("DATEPART") || x.Is("DATENAME")) && i + 2 < t.Count && t[i + 1].IsOp("(") && t[i + 2].K == TK.Word)
            { t[i + 2] = new Tok(TK.Str, t[i + 2].V.ToLowerInvariant(), 0, 0); continue; }
            if (x.Is("REPLACE") && i + 1 < t.Count && t[i + 1].IsOp("(") && (i == 0 || !t[i - 1].IsOp(".")))
            { t.Insert(Arg1End(t, i + 1), Op(") COLLATE \"C\"")); t.Insert(i + 2, Op("( ")); continue; }
            if (x.Is("COUNT") && i + 1 < t.Count && t[i + 1].IsOp("(") && (i == 0 || !t[i - 1].IsOp(".")))
            {
                int m = Match(t, i + 1);
                t.Insert(m + 1, Op(")")); t.Insert(m + 1, W("integer")); t.Insert(m + 1, W("AS"));
                t.Insert(i, Op("(")); t.Insert(i, W("CAST"));
                i += 2; continue;
            }
            if (x.Is("WITH") && i + 2 < t.Count && t[i + 1].IsOp("(") && (ddl || t[i + 2].Is("NOLOCK") || t[i + 2].Is("READUNCOMMITTED") || t[i + 2].Is("ROWLOCK") || t[i + 2].Is("UPDLOCK") || t[i + 2].Is("HOLDLOCK") || t[i + 2].Is("PAD_INDEX")))
            { int m = Match(t, i + 1); t.RemoveRange(i, m - i + 1); i--; continue; }
            if (!ddl) continue;
            if ((x.Is("ON") || x.Is("TEXTIMAGE_ON")) && i + 1 < t.Count && t[i + 1].V.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) && t[i + 1].K == TK.Ident)
            { t.RemoveRange(i, 2); i--; continue; }
            if (x.Is("WITH") && i + 1 < t.Count && (t[i + 1].Is("CHECK") || t[i + 1].Is("NOCHECK"))) { t.RemoveRange(i, 2); i--; continue; }
            if (x.Is("NOT") && i + 2 < t.Count && t[i + 1].Is("FOR") && t[i + 2].Is("REPLICATION")) { t.RemoveRange(i, 3); i--; continue; }
            if (x.Is("IDENTITY"))
            {
                string seed = "1", inc = "1"; int len = 1;
                if (i + 1 < t.Count && t[i + 1].IsOp("(")) { int m = Match(t, i + 1); var a = SplitArgs(t, i + 1, m); if (a.Count == 2) { seed = a[0][0].V; inc = a[1][0].V; } len = m - i + 1; }
                t.RemoveRange(i, len);
                // GENERATED BY DEFAULT accepts explicit values for the column in an INSERT. SQL
                // Server rejects such values unless IDENTITY_INSERT is ON for the table.
                t.InsertRange(i, new[] { Op($"GENERATED BY DEFAULT AS IDENTITY (START WITH {seed} INCREMENT BY {inc})") });
                continue;
            }
            if ((x.Is("KEY") || x.Is("UNIQUE")) && i + 1 < t.Count && t[i + 1].IsOp("("))
            {
                int m = Match(t, i + 1);
                for (int k = m - 1; k > i + 1; k--) if (t[k].Is("ASC") || t[k].Is("DESC")) t.RemoveAt(k);
            }
        }
    }

    /// <summary>SQL Server sorts NULL below every value: NULLS FIRST ascending, NULLS LAST descending.</summary>
    static void NullsAsSqlServer(List<Tok> t, int k)
    {
        int d = 0;
        for (; k <= t.Count; k++)
        {
            var x = k < t.Count ? t[k] : null;
            bool end = x == null || (d == 0 && (x.IsOp(")") || x.IsOp(";") || x.IsOp("LIMIT") || x.Is("OFFSET") || x.Is("FOR") || x.Is("UNION") || x.Is("EXCEPT") || x.Is("INTERSECT") || x.Is("OPTION")));
            if (end || (d == 0 && x.IsOp(",")))
            {
                t.Insert(k, Op(t[k - 1].Is("DESC") ? "NULLS LAST" : "NULLS FIRST")); k++;
                if (end) return;
                continue;
            }
            if (x.IsOp("(")) d++; else if (x.IsOp(")")) d--;
        }
    }

    static int Arg1End(List<Tok> t, int open)
    {
        int d = 0;
        for (int j = open; j < t.Count; j++)
        {
            if (t[j].IsOp("(")) d++; else if (t[j].IsOp(")")) { d--; if (d == 0) return j; }
            else if (d == 1 && t[j].IsOp(",")) return j;
        }
        return t.Count;
    }

    public static List<List<Tok>> SplitArgs(List<Tok> t, int open, int close)
    {
        var r = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
        for (int j = open + 1; j < close; j++)
        {
            var x = t[j];
            if (x.IsOp("(")) d++; else if (x.IsOp(")")) d--;
            if (d == 0 && x.IsOp(",")) { r.Add(cur); cur = new List<Tok>(); continue; }
            cur.Add(x);
        }
        if (cur.Count > 0 || r.Count > 0) r.Add(cur);
        return r;
    }
}
