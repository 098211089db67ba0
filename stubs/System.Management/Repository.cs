// Stands in for the WMI service (and the SCCM SMS Provider behind it): an in-process repository of class
// definitions and instances held as property bags, WQL SELECT, Get/Put/Delete and method calls (see
// SmsMethods.cs). The state is loaded once per process from the seed file named by the environment
// variable SELRAVIK_WMI_SEED or the appSetting "WmiSeedFile", else sccm-site.json beside this assembly.
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;

namespace System.Management
{
    internal sealed class WmiClass
    {
        public string Name, Super;
        public string[] Keys = new string[0], Lazy = new string[0], Props = new string[0];
        public Dictionary<string, string> Auto = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>One object's values, case-insensitive by name, in the order they were first set.</summary>
    internal sealed class WmiBag
    {
        public string ClassName;
        public bool IsClass;
        public WmiNamespace Ns;
        readonly List<string> _order = new List<string>();
        readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public WmiBag(string className) { ClassName = className ?? ""; }

        public IEnumerable<string> Names()
        {
            foreach (var s in new[] { "__CLASS", "__GENUS", "__SUPERCLASS", "__RELPATH", "__PATH", "__NAMESPACE", "__SERVER" }) yield return s;
            foreach (var n in _order) yield return n;
        }
        public string Canonical(string name) { var i = _order.FindIndex(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)); return i < 0 ? name : _order[i]; }
        public bool Contains(string name) { return _values.ContainsKey(name); }

        public object Get(string name)
        {
            switch (name.ToUpperInvariant())
            {
                case "__CLASS": return ClassName;
                case "__GENUS": return IsClass ? 1 : 2;
                case "__SUPERCLASS": var c = WmiRepository.Class(ClassName); return c == null ? null : c.Super;
                case "__RELPATH": return RelPath();
                case "__PATH": return Ns == null || RelPath() == null ? null : @"\\" + Ns.Server + @"\" + Ns.Path + ":" + RelPath();
                case "__NAMESPACE": return Ns == null ? null : Ns.Path;
                case "__SERVER": return Ns == null ? null : Ns.Server;
            }
            object v; return _values.TryGetValue(name, out v) ? v : null;
        }

        public void Set(string name, object value)
        {
            if (!_values.ContainsKey(name)) _order.Add(name);
            _values[name] = WmiRepository.Normalize(value);
        }
        public void Remove(string name) { if (_values.Remove(name)) _order.RemoveAll(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)); }

        public string RelPath()
        {
            if (IsClass) return ClassName;
            var cls = WmiRepository.ClassChain(ClassName, c => c.Keys.Length > 0);
            if (cls == null) return null;
            if (cls.Keys.Any(k => Get(k) == null)) return null;
            return ClassName + "." + string.Join(",", cls.Keys.Select(k => { var v = Get(k); return k + "=" + (v is string ? "\"" + ((string)v).Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"" : Convert.ToString(v, CultureInfo.InvariantCulture)); }));
        }

        public WmiBag Copy(IEnumerable<string> skip = null)
        {
            var b = new WmiBag(ClassName) { IsClass = IsClass, Ns = Ns };
            var s = new HashSet<string>(skip ?? new string[0], StringComparer.OrdinalIgnoreCase);
            foreach (var n in _order) if (!s.Contains(n)) b.Set(n, WmiRepository.DeepCopy(_values[n]));
            return b;
        }
        public IEnumerable<string> ValueNames { get { return _order; } }
    }

    internal static class WmiRepository
    {
        static readonly object Sync = new object();
        static Dictionary<string, WmiClass> _classes;
        static Dictionary<string, WmiNamespace> _namespaces;
        static HashSet<string> _servers;

        public const string SeedVariable = "SELRAVIK_WMI_SEED";

        static void Load()
        {
            if (_classes != null) return;
            var file = Environment.GetEnvironmentVariable(SeedVariable);
            if (string.IsNullOrEmpty(file)) file = System.Configuration.ConfigurationManager.AppSettings["WmiSeedFile"];
            if (string.IsNullOrEmpty(file)) file = Path.Combine(Path.GetDirectoryName(typeof(WmiRepository).Assembly.Location), "sccm-site.json");
            if (!File.Exists(file)) throw new FileNotFoundException("WMI seed file not found (set " + SeedVariable + ")", file);
            var seed = (Dictionary<string, object>)new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(File.ReadAllText(file));
            var classes = new Dictionary<string, WmiClass>(StringComparer.OrdinalIgnoreCase);
            foreach (var kv in (Dictionary<string, object>)seed["classes"])
            {
                var d = (Dictionary<string, object>)kv.Value;
                Func<string, string[]> list = k => d.ContainsKey(k) ? ((string)d[k]).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()).ToArray() : new string[0];
                var c = new WmiClass { Name = kv.Key, Super = d.ContainsKey("super") ? (string)d["super"] : null, Keys = list("keys"), Lazy = list("lazy"), Props = list("props") };
                foreach (var a in list("auto")) { var p = a.Split('='); c.Auto[p[0]] = p[1]; }
                classes[kv.Key] = c;
            }
            // Put and Delete later change only these in-memory tables, and nothing is ever written
            // back to the seed file. A WMI repository keeps its changes, but every change made
            // through this stub is lost when the process ends, and the next process starts again
            // from the seed.
            _classes = classes;
            _servers = new HashSet<string>(((object[])seed["servers"]).Cast<string>(), StringComparer.OrdinalIgnoreCase) { ".", "localhost", "127.0.0.1" };
            var nss = new Dictionary<string, WmiNamespace>(StringComparer.OrdinalIgnoreCase);
            foreach (var kv in (Dictionary<string, object>)seed["namespaces"])
            {
                var ns = new WmiNamespace(kv.Key);
                foreach (var ci in (Dictionary<string, object>)kv.Value)
                    foreach (Dictionary<string, object> o in (object[])ci.Value) ns.Add(FromJson(ci.Key, o, ns));
                nss[kv.Key] = ns;
            }
            _namespaces = nss;
        }

        static WmiBag FromJson(string className, Dictionary<string, object> o, WmiNamespace ns)
        {
            var b = new WmiBag(o.ContainsKey("__CLASS") ? (string)o["__CLASS"] : className) { Ns = ns };
            foreach (var kv in o) if (kv.Key != "__CLASS") b.Set(kv.Key, FromJsonValue(kv.Value, ns));
            return b;
        }
        static object FromJsonValue(object v, WmiNamespace ns)
        {
            if (v is Dictionary<string, object>) return new ManagementBaseObject(FromJson(null, (Dictionary<string, object>)v, ns));
            if (v is object[]) return ((object[])v).Select(x => FromJsonValue(x, ns)).ToArray();
            return v;
        }

        public static WmiClass Class(string name)
        {
            lock (Sync) { Load(); WmiClass c; return name != null && _classes.TryGetValue(name, out c) ? c : null; }
        }
        public static bool IsA(string className, string ancestor)
        {
            for (var c = className; c != null; c = Class(c) == null ? null : Class(c).Super)
                if (string.Equals(c, ancestor, StringComparison.OrdinalIgnoreCase)) return true;
            return false;
        }
        public static WmiClass ClassChain(string className, Func<WmiClass, bool> has)
        {
            for (var c = Class(className); c != null; c = Class(c.Super)) if (has(c)) return c;
            return null;
        }

        public static WmiNamespace Open(string server, string path)
        {
            lock (Sync)
            {
                Load();
                if (!_servers.Contains(server ?? ".")) throw new COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", unchecked((int)0x800706BA));
                WmiNamespace ns;
                var name = (path ?? "").Trim('\\');
                if (!_namespaces.TryGetValue(@"\\" + server + @"\" + name, out ns) && !_namespaces.TryGetValue(name, out ns))
                    throw Error(ManagementStatus.InvalidNamespace, "Invalid namespace " + path);
                ns.Server = server == "." ? Environment.MachineName : server;
                return ns;
            }
        }

        public static ManagementException Error(ManagementStatus code, string description, string operation = null)
        {
            var info = new WmiBag("SMS_ExtendedStatus");
            info.Set("Description", description);
            info.Set("ErrorCode", unchecked((uint)code));
            info.Set("Operation", operation);
            info.Set("ProviderName", "SMS Provider");
            info.Set("StatusCode", unchecked((uint)code));
            return new ManagementException(code, description, new ManagementBaseObject(info));
        }

        /// <summary>Stores values as WMI hands them back: integers as UInt32 (signed only when negative), dates as DMTF strings.</summary>
        public static object Normalize(object v)
        {
            if (v == null || v is string || v is bool || v is ManagementBaseObject || v is uint || v is ulong || v is byte || v is double || v is float) return v;
            if (v is Enum) v = Convert.ToInt64(v, CultureInfo.InvariantCulture);
            // Unlike WMI, which types each value by the CIM type declared for its property, this
            // picks the type from the value alone. A sint32 property comes back as Int32 from WMI
            // even when positive, and a uint64 as UInt64. Here 5 becomes UInt32 and -5 becomes
            // Int32 whatever the property is, and only numbers beyond the 32-bit ranges become
            // UInt64 or Int64.
            if (v is int || v is long || v is short || v is sbyte || v is ushort || v is decimal)
            {
                var d = Convert.ToDecimal(v, CultureInfo.InvariantCulture);
                if (d != decimal.Truncate(d)) return (double)d;
                if (d >= 0 && d <= uint.MaxValue) return (uint)d;
                if (d >= int.MinValue && d < 0) return (int)d;
                return d > 0 ? (object)(ulong)d : (long)d;
            }
            if (v is DateTime) return ManagementDateTimeConverter.ToDmtfDateTime((DateTime)v);
            if (v is byte[]) return ((byte[])v).Clone();
            if (v is IEnumerable)
            {
                var items = ((IEnumerable)v).Cast<object>().Select(Normalize).ToList();
                if (items.Count > 0 && items.All(x => x is string)) return items.Cast<string>().ToArray();
                if (items.Count > 0 && items.All(x => x is uint)) return items.Cast<uint>().ToArray();
                if (items.Count > 0 && items.All(x => x is bool)) return items.Cast<bool>().ToArray();
                if (items.Count > 0 && items.All(x => x is ManagementBaseObject)) return items.Cast<ManagementBaseObject>().ToArray();
                return items.ToArray();
            }
            return v;
        }

        public static object DeepCopy(object v)
        {
            if (v is ManagementBaseObject) { var m = (ManagementBaseObject)v; var b = m.Bag.Copy(); b.IsClass = false; return new ManagementBaseObject(b); }
            if (v is Array) { var a = (Array)((Array)v).Clone(); for (int i = 0; i < a.Length; i++) a.SetValue(DeepCopy(a.GetValue(i)), i); return a; }
            return v;
        }
    }

    internal sealed class WmiNamespace
    {
        public readonly string Path;
        public string Server = ".";
        readonly List<WmiBag> _instances = new List<WmiBag>();
        public WmiNamespace(string path) { Path = path; }

        /// <summary>The site code of a root\sms\site_XXX namespace.</summary>
        public string SiteCode { get { var i = Path.LastIndexOf("site_", StringComparison.OrdinalIgnoreCase); return i < 0 ? null : Path.Substring(i + 5).ToUpperInvariant(); } }
        public object Sync { get { return _instances; } }

        internal void Add(WmiBag b) { b.Ns = this; _instances.Add(b); }

        public IEnumerable<WmiBag> Instances(string className)
        {
            lock (_instances) return _instances.Where(b => WmiRepository.IsA(b.ClassName, className)).ToList();
        }

        WmiClass RequireClass(string name)
        {
            var c = WmiRepository.Class(name);
            if (c == null) throw WmiRepository.Error(ManagementStatus.InvalidClass, "Invalid class " + name);
            return c;
        }

        public WmiBag ClassObject(string name)
        {
            var c = RequireClass(name);
            var b = new WmiBag(c.Name) { IsClass = true, Ns = this };
            foreach (var p in AllProps(c)) b.Set(p, null);
            return b;
        }
        public WmiBag NewInstance(string name) { var b = ClassObject(name); b.IsClass = false; return b; }

        static IEnumerable<string> AllProps(WmiClass c)
        {
            var chain = new List<WmiClass>();
            for (var x = c; x != null; x = WmiRepository.Class(x.Super)) chain.Insert(0, x);
            return chain.SelectMany(x => x.Keys.Concat(x.Props)).Distinct(StringComparer.OrdinalIgnoreCase);
        }
        static string[] Keys(string className) { var c = WmiRepository.ClassChain(className, x => x.Keys.Length > 0); return c == null ? new string[0] : c.Keys; }
        static string[] Lazy(string className)
        {
            var l = new List<string>();
            for (var c = WmiRepository.Class(className); c != null; c = WmiRepository.Class(c.Super)) l.AddRange(c.Lazy);
            return l.ToArray();
        }

        /// <summary>Parses Class.Key1="a",Key2=5 (or Class=@) into the class name and key values.</summary>
        public static KeyValuePair<string, Dictionary<string, string>> ParsePath(string relPath)
        {
            var keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var colon = relPath.IndexOf(':');
            if (relPath.StartsWith(@"\\") && colon > 0) relPath = relPath.Substring(colon + 1);
            var dot = relPath.IndexOf('.'); var eq = relPath.IndexOf('=');
            if (dot < 0 || (eq >= 0 && eq < dot)) return new KeyValuePair<string, Dictionary<string, string>>(eq < 0 ? relPath : relPath.Substring(0, eq), keys);
            var cls = relPath.Substring(0, dot);
            var rest = relPath.Substring(dot + 1);
            int i = 0;
            while (i < rest.Length)
            {
                var e = rest.IndexOf('=', i);
                if (e < 0) throw WmiRepository.Error(ManagementStatus.InvalidObject, "Invalid object path " + relPath);
                var name = rest.Substring(i, e - i).Trim();
                i = e + 1;
                var sb = new StringBuilder();
                if (i < rest.Length && (rest[i] == '"' || rest[i] == '\''))
                {
                    var q = rest[i++];
                    while (i < rest.Length && rest[i] != q) { if (rest[i] == '\\' && i + 1 < rest.Length) i++; sb.Append(rest[i++]); }
                    i++;
                }
                else while (i < rest.Length && rest[i] != ',') sb.Append(rest[i++]);
                keys[name] = sb.ToString().Trim();
                while (i < rest.Length && (rest[i] == ',' || rest[i] == ' ')) i++;
            }
            return new KeyValuePair<string, Dictionary<string, string>>(cls, keys);
        }

        WmiBag Find(string className, Dictionary<string, string> keys)
        {
            var classKeys = Keys(className);
            if (classKeys.Length == 0 || classKeys.Any(k => !keys.ContainsKey(k)) || keys.Keys.Any(k => !classKeys.Contains(k, StringComparer.OrdinalIgnoreCase)))
                throw WmiRepository.Error(ManagementStatus.InvalidObject, "Invalid object path: keys of " + className + " are " + string.Join(",", classKeys));
            lock (_instances)
                return _instances.FirstOrDefault(b => WmiRepository.IsA(b.ClassName, className) && classKeys.All(k => Wql.SameKey(b.Get(k), keys[k])));
        }

        public WmiBag GetInstance(string relPath)
        {
            var p = ParsePath(relPath);
            RequireClass(p.Key);
            var b = Find(p.Key, p.Value);
            if (b == null) throw WmiRepository.Error(ManagementStatus.NotFound, "Not found: " + relPath);
            lock (_instances) return b.Copy();
        }

        public string Put(WmiBag bag)
        {
            var cls = RequireClass(bag.ClassName);
            lock (_instances)
            {
                var keys = Keys(bag.ClassName);
                if (keys.Length == 0) throw WmiRepository.Error(ManagementStatus.InvalidObject, "Class " + bag.ClassName + " has no keys");
                WmiBag existing = null;
                if (keys.All(k => bag.Get(k) != null && !(bag.Get(k) is string && (string)bag.Get(k) == "")))
                    existing = Find(bag.ClassName, keys.ToDictionary(k => k, k => Convert.ToString(bag.Get(k), CultureInfo.InvariantCulture), StringComparer.OrdinalIgnoreCase));
                if (existing == null)
                {
                    foreach (var k in keys)
                    {
                        var v = bag.Get(k);
                        if (v != null && !(v is string && (string)v == "")) continue;
                        var a = WmiRepository.ClassChain(bag.ClassName, c => c.Auto.ContainsKey(k));
                        if (a == null) throw WmiRepository.Error(ManagementStatus.InvalidParameter, "Key " + k + " of " + bag.ClassName + " not set");
                        bag.Set(k, NextKey(a.Name, k, a.Auto[k]));
                    }
                    var stored = bag.Copy(); stored.IsClass = false; stored.Ns = this;
                    SmsMethods.OnCreate(this, stored);
                    _instances.Add(stored);
                    foreach (var n in stored.ValueNames.ToList()) bag.Set(n, WmiRepository.DeepCopy(stored.Get(n)));
                }
                else
                {
                    var lazy = Lazy(bag.ClassName);
                    foreach (var n in bag.ValueNames)
                        if (bag.Get(n) != null || !lazy.Contains(n, StringComparer.OrdinalIgnoreCase)) existing.Set(n, WmiRepository.DeepCopy(bag.Get(n)));
                }
                bag.Ns = this;
                return bag.RelPath();
            }
        }

        /// <summary>Next free key: "site" gives the site code and five hex digits (PS100012), "int" the next number.</summary>
        object NextKey(string className, string key, string kind)
        {
            var used = Instances(className).Select(b => Convert.ToString(b.Get(key), CultureInfo.InvariantCulture) ?? "").ToList();
            if (kind == "int") return (uint)(used.Select(u => { long n; return long.TryParse(u, out n) ? n : 0; }).DefaultIfEmpty(0).Max() + 1);
            var prefix = kind == "site" ? SiteCode : kind;
            var next = used.Where(u => u.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).Select(u => { int n; return int.TryParse(u.Substring(prefix.Length), NumberStyles.HexNumber, null, out n) ? n : 0; }).DefaultIfEmpty(0).Max() + 1;
            return prefix + next.ToString("X5");
        }

        public void Delete(WmiBag bag)
        {
            lock (_instances)
            {
                var p = ParsePath(bag.RelPath() ?? bag.ClassName);
                var b = Find(p.Key, p.Value);
                if (b == null) throw WmiRepository.Error(ManagementStatus.NotFound, "Not found: " + bag.RelPath());
                SmsMethods.OnDelete(this, b);
                _instances.Remove(b);
            }
        }
        internal void Remove(WmiBag stored) { lock (_instances) _instances.Remove(stored); }
        internal WmiBag Stored(WmiBag bag)
        {
            var p = ParsePath(bag.RelPath() ?? bag.ClassName);
            var b = Find(p.Key, p.Value);
            if (b == null) throw WmiRepository.Error(ManagementStatus.NotFound, "Not found: " + bag.RelPath());
            return b;
        }

        public List<WmiBag> Query(string wql)
        {
            var q = Wql.Parse(wql);
            RequireClass(q.From);
            lock (_instances)
            {
                var rows = q.Run(this).ToList();
                var lazy = Lazy(q.From);
                return rows.Select(b => q.Columns == null ? b.Copy(lazy) : Project(b, q.Columns)).ToList();
            }
        }
        static WmiBag Project(WmiBag b, IEnumerable<string> columns)
        {
            var r = new WmiBag(b.ClassName) { Ns = b.Ns };
            foreach (var c in Keys(b.ClassName).Concat(columns).Distinct(StringComparer.OrdinalIgnoreCase)) r.Set(b.Canonical(c), WmiRepository.DeepCopy(b.Get(c)));
            return r;
        }

        public WmiBag MethodParameters(string className, string method)
        {
            var m = SmsMethods.Find(className, method);
            var b = new WmiBag("__PARAMETERS");
            foreach (var p in m.InParams) b.Set(p, null);
            return b;
        }

        public WmiBag Invoke(WmiBag target, string className, string method, WmiBag inParams, ManagementScope scope)
        {
            var m = SmsMethods.Find(className, method);
            var call = new SmsCall { Ns = this, ClassName = className, In = inParams ?? new WmiBag("__PARAMETERS"), Out = new WmiBag("__PARAMETERS"), Scope = scope };
            lock (_instances)
            {
                if (target != null) call.Target = Stored(target);
                call.Out.Set("ReturnValue", 0u);
                m.Body(call);
            }
            return call.Out;
        }
    }

    /// <summary>WQL SELECT: columns, FROM, WHERE (=, &lt;&gt;, &lt;, &gt;, &lt;=, &gt;=, LIKE, IS [NOT] NULL, ISA, [NOT] IN (list or SELECT), AND/OR/NOT), ORDER BY.</summary>
    internal sealed class Wql
    {
        public string From;
        public List<string> Columns;
        Func<WmiBag, WmiNamespace, bool> _where = (b, n) => true;
        readonly List<KeyValuePair<string, bool>> _order = new List<KeyValuePair<string, bool>>();
        List<string> _t; int _p;

        public static Wql Parse(string text)
        {
            var q = new Wql { _t = Tokens(text ?? "") };
            q.ParseSelect();
            if (q._p < q._t.Count) throw Invalid(text);
            return q;
        }
        static ManagementException Invalid(string text) { return WmiRepository.Error(ManagementStatus.InvalidQuery, "Invalid query: " + text); }

        static List<string> Tokens(string s)
        {
            var r = new List<string>(); int i = 0;
            while (i < s.Length)
            {
                var c = s[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '\'' || c == '"')
                {
                    var sb = new StringBuilder("'"); i++;
                    while (i < s.Length && s[i] != c) { if (s[i] == '\\' && i + 1 < s.Length) i++; sb.Append(s[i++]); }
                    if (i >= s.Length) throw Invalid(s);
                    i++; r.Add(sb.ToString()); continue;
                }
                if ("<>!=".IndexOf(c) >= 0)
                {
                    var two = i + 1 < s.Length ? s.Substring(i, 2) : "";
                    if (two == "<>" || two == "<=" || two == ">=" || two == "!=") { r.Add(two == "!=" ? "<>" : two); i += 2; } else { r.Add(c.ToString()); i++; }
                    continue;
                }
                if ("(),*".IndexOf(c) >= 0) { r.Add(c.ToString()); i++; continue; }
                var st = i;
                while (i < s.Length && !char.IsWhiteSpace(s[i]) && "'\"<>!=(),*".IndexOf(s[i]) < 0) i++;
                r.Add(s.Substring(st, i - st));
            }
            return r;
        }

        string Peek { get { return _p < _t.Count ? _t[_p] : null; } }
        bool Is(string w) { return Peek != null && string.Equals(Peek, w, StringComparison.OrdinalIgnoreCase); }
        bool Take(string w) { if (!Is(w)) return false; _p++; return true; }
        string Next() { if (_p >= _t.Count) throw Invalid(string.Join(" ", _t)); return _t[_p++]; }
        void Expect(string w) { if (!Take(w)) throw Invalid(string.Join(" ", _t)); }
        static string Column(string name) { var i = name.LastIndexOf('.'); return i < 0 ? name : name.Substring(i + 1); }

        void ParseSelect()
        {
            Expect("SELECT");
            if (!Take("*"))
            {
                Columns = new List<string>();
                do Columns.Add(Column(Next())); while (Take(","));
            }
            Expect("FROM");
            From = Next();
            // Any JOIN, INNER, LEFT or AS after the class name gives InvalidQuery here. The
            // ConfigMgr SMS Provider's extended WQL accepts joins such as SMS_R_System INNER JOIN
            // SMS_G_System_... ON ..., so queries of that form that the provider answers will fail
            // against this stub.
            if (Is("JOIN") || Is("INNER") || Is("LEFT") || Is("AS")) throw Invalid("JOIN is not supported: " + string.Join(" ", _t));
            if (Take("WHERE")) _where = Or();
            if (Take("ORDER"))
            {
                Expect("BY");
                do { var c = Column(Next()); var desc = Take("DESC"); if (!desc) Take("ASC"); _order.Add(new KeyValuePair<string, bool>(c, desc)); } while (Take(","));
            }
        }

        Func<WmiBag, WmiNamespace, bool> Or()
        {
            var l = And();
            while (Take("OR")) { var a = l; var b = And(); l = (x, n) => a(x, n) || b(x, n); }
            return l;
        }
        Func<WmiBag, WmiNamespace, bool> And()
        {
            var l = Not();
            while (Take("AND")) { var a = l; var b = Not(); l = (x, n) => a(x, n) && b(x, n); }
            return l;
        }
        Func<WmiBag, WmiNamespace, bool> Not()
        {
            if (Take("NOT")) { var a = Not(); return (x, n) => !a(x, n); }
            if (Take("(")) { var e = Or(); Expect(")"); return e; }
            return Predicate();
        }

        object Literal()
        {
            var t = Next();
            if (t.StartsWith("'")) return t.Substring(1);
            if (string.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase)) return false;
            if (string.Equals(t, "NULL", StringComparison.OrdinalIgnoreCase)) return null;
            decimal d;
            if (decimal.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
            throw Invalid(string.Join(" ", _t));
        }

        Func<WmiBag, WmiNamespace, bool> Predicate()
        {
            var prop = Column(Next());
            if (Take("IS"))
            {
                var not = Take("NOT"); Expect("NULL");
                return (x, n) => (x.Get(prop) == null) != not;
            }
            if (Take("ISA")) { var cls = (string)Literal(); return (x, n) => { var v = x.Get(prop); var cn = v is ManagementBaseObject ? ((ManagementBaseObject)v).Bag.ClassName : v as string; return cn != null && WmiRepository.IsA(cn, cls); }; }
            var negate = Take("NOT");
            if (Take("IN"))
            {
                Expect("(");
                Func<WmiNamespace, List<object>> values;
                if (Is("SELECT"))
                {
                    var sub = new Wql { _t = _t, _p = _p };
                    sub.ParseSelect();
                    _p = sub._p;
                    if (sub.Columns == null || sub.Columns.Count != 1) throw Invalid("A subquery selects one column");
                    values = n => sub.Run(n).Select(b => b.Get(sub.Columns[0])).ToList();
                }
                else
                {
                    var list = new List<object>();
                    do list.Add(Literal()); while (Take(","));
                    values = n => list;
                }
                Expect(")");
                return (x, n) => { var v = x.Get(prop); var hit = values(n).Any(o => Compare(v, o) == 0); return hit != negate; };
            }
            if (negate && Take("LIKE")) { var pat = Like((string)Literal()); return (x, n) => !Any(x.Get(prop), v => v != null && pat.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture))); }
            if (negate) throw Invalid(string.Join(" ", _t));
            if (Take("LIKE")) { var pat = Like((string)Literal()); return (x, n) => Any(x.Get(prop), v => v != null && pat.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture))); }
            var op = Next();
            var lit = Literal();
            switch (op)
            {
                case "=": return (x, n) => Any(x.Get(prop), v => Compare(v, lit) == 0);
                case "<>": return (x, n) => !Any(x.Get(prop), v => Compare(v, lit) == 0) && x.Get(prop) != null;
                case "<": return (x, n) => Any(x.Get(prop), v => Compare(v, lit) < 0);
                case ">": return (x, n) => Any(x.Get(prop), v => Compare(v, lit) > 0);
                case "<=": return (x, n) => Any(x.Get(prop), v => Compare(v, lit) <= 0);
                case ">=": return (x, n) => Any(x.Get(prop), v => Compare(v, lit) >= 0);
            }
            throw Invalid(string.Join(" ", _t));
        }

        /// <summary>Array properties match when any element matches.</summary>
        static bool Any(object v, Func<object, bool> test)
        {
            if (v is Array && !(v is byte[])) return ((Array)v).Cast<object>().Any(test);
            return test(v);
        }

        static Regex Like(string pattern)
        {
            var sb = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                var c = pattern[i];
                if (c == '%') sb.Append(".*");
                else if (c == '_') sb.Append('.');
                else if (c == '[') { var e = pattern.IndexOf(']', i); if (e < 0) { sb.Append(@"\["); continue; } var set = pattern.Substring(i + 1, e - i - 1); sb.Append('[').Append(set.StartsWith("^") ? "^" + set.Substring(1).Replace("\\", "\\\\") : set.Replace("\\", "\\\\")).Append(']'); i = e; }
                else sb.Append(Regex.Escape(c.ToString()));
            }
            return new Regex(sb.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }

        static bool IsNumber(object v) { return v is uint || v is int || v is long || v is ulong || v is decimal || v is double || v is byte || v is float; }

        /// <summary>WMI compares strings without regard to case, numbers by value, booleans with TRUE/FALSE or 1/0.</summary>
        public static int? Compare(object a, object b)
        {
            if (a == null || b == null) return null;
            if (a is bool || b is bool)
            {
                Func<object, bool?> tb = o => o is bool ? (bool)o : IsNumber(o) ? Convert.ToDecimal(o) != 0 : o is string && (string.Equals((string)o, "TRUE", StringComparison.OrdinalIgnoreCase) || (string)o == "1") ? true : o is string && (string.Equals((string)o, "FALSE", StringComparison.OrdinalIgnoreCase) || (string)o == "0") ? (bool?)false : null;
                var x = tb(a); var y = tb(b);
                return x == null || y == null ? null : (int?)x.Value.CompareTo(y.Value);
            }
            if (IsNumber(a) || IsNumber(b))
            {
                decimal x, y;
                if (decimal.TryParse(Convert.ToString(a, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out x) &&
                    decimal.TryParse(Convert.ToString(b, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out y)) return x.CompareTo(y);
                return null;
            }
            if (a is ManagementBaseObject || b is ManagementBaseObject) return null;
            return string.Compare(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
        }
        public static bool SameKey(object stored, string key) { return Compare(stored, key) == 0; }

        public IEnumerable<WmiBag> Run(WmiNamespace ns)
        {
            IEnumerable<WmiBag> rows = ns.Instances(From).Where(b => _where(b, ns));
            IOrderedEnumerable<WmiBag> sorted = null;
            foreach (var o in _order)
            {
                var col = o.Key;
                Comparison<object> cmp = (x, y) => x == null ? (y == null ? 0 : -1) : y == null ? 1 : Compare(x, y) ?? 0;
                var comparer = Comparer<object>.Create(cmp);
                sorted = sorted == null ? (o.Value ? rows.OrderByDescending(b => b.Get(col), comparer) : rows.OrderBy(b => b.Get(col), comparer))
                                        : (o.Value ? sorted.ThenByDescending(b => b.Get(col), comparer) : sorted.ThenBy(b => b.Get(col), comparer));
            }
            return sorted ?? rows;
        }
    }
}
