// Stands in for System.Management (WMI) of the .NET Framework: the types and members the project calls,
// with net48's shapes, answered by the in-process repository in Repository.cs (no WMI service exists here).
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace System.Management
{
    /// <summary>
    /// Objects here are views over property bags held by the in-process repository. A
    /// ManagementScope opens its namespace on first use, and a ManagementObject loads, stores,
    /// deletes or invokes its bag through that namespace by path. A ManagementObjectSearcher passes
    /// the query string to the namespace and wraps each returned bag with its scope.
    /// </summary>
    public enum AuthenticationLevel { Default = 0, None = 1, Connect = 2, Call = 3, Packet = 4, PacketIntegrity = 5, PacketPrivacy = 6, Unchanged = -1 }
    public enum TextFormat { Mof = 0, CimDtd20 = 1, WmiDtd20 = 2 }
    public enum ManagementStatus
    {
        NoError = 0, Failed = -2147217407, NotFound = -2147217406, InvalidParameter = -2147217400, InvalidClass = -2147217392,
        InvalidNamespace = -2147217394, InvalidQuery = -2147217385, InvalidMethod = -2147217363, InvalidObject = -2147217361,
        AlreadyExists = -2147217383, NotSupported = -2147217396, InvalidMethodParameters = -2147217362
    }

    public class ManagementNamedValueCollection : IEnumerable
    {
        readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public void Add(string name, object value) { _values[name] = value; }
        public object this[string name] { get { object v; return _values.TryGetValue(name, out v) ? v : null; } }
        public int Count { get { return _values.Count; } }
        public IEnumerator GetEnumerator() { return _values.Keys.GetEnumerator(); }
    }

    public abstract class ManagementOptions : ICloneable
    {
        public static readonly TimeSpan InfiniteTimeout = TimeSpan.MaxValue;
        public ManagementNamedValueCollection Context { get; set; }
        public TimeSpan Timeout { get; set; } = InfiniteTimeout;
        public virtual object Clone() { return MemberwiseClone(); }
    }

    public class ObjectGetOptions : ManagementOptions
    {
        public ObjectGetOptions() { }
        public ObjectGetOptions(ManagementNamedValueCollection context) { Context = context; }
    }

    public class EnumerationOptions : ManagementOptions
    {
        public bool Rewindable { get; set; } = true;
        public bool ReturnImmediately { get; set; } = true;
        public bool EnsureLocatable { get; set; }
        public int BlockSize { get; set; } = 1;
    }

    public class InvokeMethodOptions : ManagementOptions
    {
        public InvokeMethodOptions() { }
        public InvokeMethodOptions(ManagementNamedValueCollection context, TimeSpan timeout) { Context = context; Timeout = timeout; }
    }

    public class ConnectionOptions : ManagementOptions
    {
        public AuthenticationLevel Authentication { get; set; } = AuthenticationLevel.Unchanged;
        public string Username { get; set; }
        public string Password { get; set; }
    }

    public abstract class ManagementQuery : ICloneable
    {
        public virtual string QueryString { get; set; }
        /// <summary>
        /// The setter ignores its value, so QueryLanguage stays WQL; in System.Management, a
        /// language that is set is kept.
        /// </summary>
        public virtual string QueryLanguage { get { return "WQL"; } set { } }
        public abstract object Clone();
    }

    public class ObjectQuery : ManagementQuery
    {
        public ObjectQuery() { }
        public ObjectQuery(string query) { QueryString = query; }
        public override object Clone() { return new ObjectQuery(QueryString); }
        public override string ToString() { return QueryString; }
    }

    /// <summary>\\server\namespace:Class.Key=value, as WMI writes object paths.</summary>
    public class ManagementPath : ICloneable
    {
        string _server = ".", _namespace = "", _relative = "";
        public ManagementPath() { }
        public ManagementPath(string path) { Path = path; }
        public string Server { get { return _server; } set { _server = string.IsNullOrEmpty(value) ? "." : value; } }
        public string NamespacePath
        {
            get { return _namespace; }
            set
            {
                var v = value ?? "";
                if (v.StartsWith(@"\\")) { var i = v.IndexOf('\\', 2); _server = v.Substring(2, i < 0 ? v.Length - 2 : i - 2); v = i < 0 ? "" : v.Substring(i + 1); }
                _namespace = v;
            }
        }
        public string RelativePath { get { return _relative; } set { _relative = value ?? ""; } }
        public string ClassName
        {
            get { var i = _relative.IndexOf('.'); var e = _relative.IndexOf('='); return i < 0 ? (e < 0 ? _relative : _relative.Substring(0, e)) : _relative.Substring(0, i); }
            set { _relative = value; }
        }
        public bool IsClass { get { return _relative.Length > 0 && _relative.IndexOf('.') < 0 && _relative.IndexOf('=') < 0; } }
        public bool IsInstance { get { return _relative.IndexOf('=') > 0; } }
        public string Path
        {
            get
            {
                var sb = new StringBuilder();
                if (_namespace.Length > 0) sb.Append(@"\\").Append(_server).Append('\\').Append(_namespace);
                if (_relative.Length > 0) { if (sb.Length > 0) sb.Append(':'); sb.Append(_relative); }
                return sb.ToString();
            }
            set
            {
                var v = value ?? "";
                var colon = v.IndexOf(':');
                if (v.StartsWith(@"\\") || (colon > 0 && v.IndexOf('=') > colon) || (colon > 0 && v.IndexOf('=') < 0))
                {
                    NamespacePath = colon > 0 ? v.Substring(0, colon) : v;
                    _relative = colon > 0 ? v.Substring(colon + 1) : "";
                }
                else _relative = v;
            }
        }
        public object Clone() { return MemberwiseClone(); }
        public override string ToString() { return Path; }
    }

    public class ManagementScope : ICloneable
    {
        /// <summary>
        /// In System.Management, the default scope is \\.\root\cimv2; here it starts with an empty
        /// namespace path.
        /// </summary>
        public ManagementScope() : this(new ManagementPath(), new ConnectionOptions()) { }
        public ManagementScope(string path) : this(new ManagementPath(path), new ConnectionOptions()) { }
        public ManagementScope(ManagementPath path, ConnectionOptions options) { Path = path ?? new ManagementPath(); Options = options ?? new ConnectionOptions(); }
        public ManagementPath Path { get; set; }
        public ConnectionOptions Options { get; set; }
        public bool IsConnected { get; private set; }
        internal WmiNamespace Namespace { get; private set; }

        public void Connect()
        {
            // Options, including Username and Password, are not used here, whereas
            // System.Management uses them when it connects.
            Namespace = WmiRepository.Open(Path.Server, Path.NamespacePath);
            IsConnected = true;
        }
        internal WmiNamespace Ensure() { if (!IsConnected) Connect(); return Namespace; }
        public object Clone() { return new ManagementScope((ManagementPath)Path.Clone(), Options); }
    }

    public class PropertyData
    {
        readonly ManagementBaseObject _owner;
        internal PropertyData(ManagementBaseObject owner, string name) { _owner = owner; Name = name; }
        public string Name { get; private set; }
        public object Value { get { return _owner.Read(Name); } set { _owner[Name] = value; } }
        public bool IsArray { get { var v = Value; return v is Array && !(v is string); } }
        /// <summary>
        /// IsLocal is always true and Origin is the owner's class here, whereas System.Management
        /// reports whether and where an inherited property was declared.
        /// </summary>
        public bool IsLocal { get { return true; } }
        public string Origin { get { return _owner.ClassName; } }
    }

    public class PropertyDataCollection : ICollection, IEnumerable
    {
        readonly ManagementBaseObject _owner;
        readonly bool _system;
        internal PropertyDataCollection(ManagementBaseObject owner, bool system) { _owner = owner; _system = system; }
        IEnumerable<string> Names { get { return _owner.PropertyNames.Where(n => n.StartsWith("__") == _system); } }
        public virtual PropertyData this[string propertyName]
        {
            get
            {
                if (propertyName == null) throw new ArgumentNullException("propertyName");
                return new PropertyData(_owner, _owner.CanonicalName(propertyName));
            }
        }
        public int Count { get { return Names.Count(); } }
        public bool IsSynchronized { get { return false; } }
        public object SyncRoot { get { return this; } }
        public void CopyTo(Array array, int index) { foreach (var p in this) array.SetValue(p, index++); }
        public PropertyDataEnumerator GetEnumerator() { return new PropertyDataEnumerator(Names.Select(n => new PropertyData(_owner, n)).ToList()); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public class PropertyDataEnumerator : IEnumerator
        {
            readonly List<PropertyData> _items; int _i = -1;
            internal PropertyDataEnumerator(List<PropertyData> items) { _items = items; }
            public PropertyData Current { get { return _items[_i]; } }
            object IEnumerator.Current { get { return Current; } }
            public bool MoveNext() { return ++_i < _items.Count; }
            public void Reset() { _i = -1; }
        }
    }

    /// <summary>A class, instance or parameter object: a property bag named by its __CLASS.</summary>
    public class ManagementBaseObject : Component, ICloneable
    {
        internal WmiBag Bag;
        internal ManagementBaseObject(WmiBag bag) { Bag = bag; }

        internal string ClassName { get { return Bag.ClassName; } }
        internal IEnumerable<string> PropertyNames { get { return Bag.Names(); } }
        internal string CanonicalName(string name) { return Bag.Canonical(name); }
        internal object Read(string name) { return Bag.Get(name); }

        public object this[string propertyName]
        {
            get { return GetPropertyValue(propertyName); }
            set { SetPropertyValue(propertyName, value); }
        }
        public object GetPropertyValue(string propertyName)
        {
            if (propertyName == null) throw new ArgumentNullException("propertyName");
            return Bag.Get(propertyName);
        }
        public void SetPropertyValue(string propertyName, object propertyValue)
        {
            if (propertyName == null) throw new ArgumentNullException("propertyName");
            if (propertyName.StartsWith("__")) throw WmiRepository.Error(ManagementStatus.Failed, "System properties are read-only");
            Bag.Set(propertyName, propertyValue);
        }
        public virtual PropertyDataCollection Properties { get { return new PropertyDataCollection(this, false); } }
        public virtual PropertyDataCollection SystemProperties { get { return new PropertyDataCollection(this, true); } }
        public virtual ManagementPath ClassPath { get { return new ManagementPath(Bag.ClassName); } }

        public virtual object Clone()
        {
            var copy = (ManagementBaseObject)MemberwiseClone();
            copy.Bag = Bag.Copy();
            return copy;
        }

        /// <summary>
        /// The format is ignored and the text is always MOF-like, whereas System.Management gives
        /// XML for the two DTD formats.
        /// </summary>
        public string GetText(TextFormat format)
        {
            var sb = new StringBuilder();
            sb.Append(Bag.IsClass ? "class " : "instance of ").Append(ClassName).AppendLine().AppendLine("{");
            foreach (var n in Bag.Names().Where(n => !n.StartsWith("__")))
                sb.Append("\t").Append(n).Append(" = ").Append(Mof(Bag.Get(n))).AppendLine(";");
            return sb.Append("};").ToString();
        }
        static string Mof(object v)
        {
            if (v == null) return "NULL";
            if (v is string) return "\"" + ((string)v).Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
            if (v is bool) return (bool)v ? "TRUE" : "FALSE";
            if (v is ManagementBaseObject) return ((ManagementBaseObject)v).GetText(TextFormat.Mof);
            if (v is Array) return "{" + string.Join(", ", ((Array)v).Cast<object>().Select(Mof)) + "}";
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }
        public new void Dispose() { base.Dispose(); }
        public override string ToString() { return Bag.RelPath() ?? ClassName; }
    }

    public class ManagementObject : ManagementBaseObject
    {
        ManagementScope _scope;
        ManagementPath _path;
        bool _bound;

        internal ManagementObject(WmiBag bag, ManagementScope scope) : base(bag) { _scope = scope; _bound = true; _path = new ManagementPath(bag.RelPath() ?? bag.ClassName); }
        public ManagementObject() : base(new WmiBag("")) { _path = new ManagementPath(); }
        public ManagementObject(string path) : this(null, new ManagementPath(path), null) { }
        public ManagementObject(ManagementPath path) : this(null, path, null) { }
        public ManagementObject(ManagementScope scope, ManagementPath path, ObjectGetOptions options) : base(new WmiBag(path == null ? "" : path.ClassName))
        {
            _path = path ?? new ManagementPath();
            _scope = scope ?? new ManagementScope(new ManagementPath { NamespacePath = _path.NamespacePath, Server = _path.Server }, null);
        }

        public virtual ManagementScope Scope { get { return _scope; } set { _scope = value; } }
        public virtual ManagementPath Path
        {
            get { var p = (ManagementPath)_path.Clone(); if (_scope != null) { p.Server = _scope.Path.Server; p.NamespacePath = _scope.Path.NamespacePath; } return p; }
            set { _path = value; _bound = false; }
        }
        internal WmiNamespace Ns { get { if (_scope == null) throw WmiRepository.Error(ManagementStatus.InvalidNamespace, "No scope"); return _scope.Ensure(); } }

        /// <summary>Binds the object to its path (and fills lazy properties).</summary>
        public void Get()
        {
            if (_path.IsClass || _path.RelativePath.Length == 0 && Bag.IsClass) Bag = Ns.ClassObject(_path.ClassName.Length > 0 ? _path.ClassName : ClassName);
            else Bag = Ns.GetInstance(_path.RelativePath.Length > 0 ? _path.RelativePath : Bag.RelPath());
            _bound = true;
        }
        internal void EnsureBound() { if (!_bound) Get(); }

        public ManagementPath Put()
        {
            var rel = Ns.Put(Bag);
            _path = new ManagementPath(rel);
            _bound = true;
            return Path;
        }
        /// <summary>
        /// The options are ignored here.
        /// </summary>
        public ManagementPath Put(PutOptions options) { return Put(); }

        public void Delete()
        {
            EnsureBound();
            Ns.Delete(Bag);
        }

        public ManagementBaseObject GetMethodParameters(string methodName)
        {
            EnsureBound();
            return new ManagementBaseObject(Ns.MethodParameters(ClassName, methodName));
        }

        public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
        {
            EnsureBound();
            // The options are ignored here, whereas System.Management applies their timeout and
            // context.
            return new ManagementBaseObject(Ns.Invoke(this is ManagementClass ? null : Bag, ClassName, methodName, inParameters == null ? null : inParameters.Bag, _scope));
        }

        public override object Clone() { var c = (ManagementObject)base.Clone(); c._path = (ManagementPath)_path.Clone(); return c; }
        public override string ToString() { return _path.Path; }
    }

    public class ManagementClass : ManagementObject
    {
        public ManagementClass() : this(null, new ManagementPath(), null) { }
        public ManagementClass(string path) : this(null, new ManagementPath(path), null) { }
        public ManagementClass(ManagementPath path) : this(null, path, null) { }
        public ManagementClass(ManagementScope scope, ManagementPath path, ObjectGetOptions options) : base(scope, path, options) { Bag.IsClass = true; }

        public ManagementObject CreateInstance()
        {
            EnsureBound();
            return new ManagementObject(Ns.NewInstance(ClassName), Scope);
        }
        public override ManagementPath ClassPath { get { var p = Path; p.RelativePath = ClassName; return p; } }
    }

    public class PutOptions : ManagementOptions { }

    public class ManagementObjectSearcher : Component
    {
        /// <summary>
        /// Scope, Query and Options stay null here, so Get throws until they are set;
        /// System.Management fills in a default scope, query and options.
        /// </summary>
        public ManagementObjectSearcher() { }
        public ManagementObjectSearcher(string queryString) : this(new ManagementScope(@"root\cimv2"), new ObjectQuery(queryString), null) { }
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query) : this(scope, query, null) { }
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query, EnumerationOptions options)
        {
            Scope = scope; Query = query; Options = options ?? new EnumerationOptions();
        }
        public ManagementScope Scope { get; set; }
        public ObjectQuery Query { get; set; }
        public EnumerationOptions Options { get; set; }

        public ManagementObjectCollection Get()
        {
            var ns = Scope.Ensure();
            // Options are ignored: the whole result list is built at once, whatever
            // ReturnImmediately, Rewindable or BlockSize say.
            return new ManagementObjectCollection(ns.Query(Query.QueryString).Select(b => new ManagementObject(b, Scope)).ToList());
        }
    }

    public class ManagementObjectCollection : ICollection, IEnumerable, IDisposable
    {
        readonly List<ManagementObject> _items;
        internal ManagementObjectCollection(List<ManagementObject> items) { _items = items; }
        public int Count { get { return _items.Count; } }
        public bool IsSynchronized { get { return false; } }
        public object SyncRoot { get { return this; } }
        public void CopyTo(Array array, int index) { foreach (var o in _items) array.SetValue(o, index++); }
        public void CopyTo(ManagementBaseObject[] objectCollection, int index) { CopyTo((Array)objectCollection, index); }
        /// <summary>
        /// Nothing is released here, unlike System.Management, whose Dispose frees the underlying
        /// COM objects.
        /// </summary>
        public void Dispose() { }
        public ManagementObjectEnumerator GetEnumerator() { return new ManagementObjectEnumerator(_items); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public class ManagementObjectEnumerator : IEnumerator, IDisposable
        {
            readonly List<ManagementObject> _items; int _i = -1;
            internal ManagementObjectEnumerator(List<ManagementObject> items) { _items = items; }
            public ManagementBaseObject Current { get { return _items[_i]; } }
            object IEnumerator.Current { get { return Current; } }
            public bool MoveNext() { return ++_i < _items.Count; }
            public void Reset() { _i = -1; }
            public void Dispose() { }
        }
    }

    [Serializable]
    public class ManagementException : SystemException
    {
        [NonSerialized] readonly ManagementBaseObject _info;
        readonly ManagementStatus _code;
        public ManagementException() : this("Generic failure") { }
        public ManagementException(string message) : this(message, null) { }
        public ManagementException(string message, Exception innerException) : base(message, innerException) { _code = ManagementStatus.Failed; }
        internal ManagementException(ManagementStatus code, string message, ManagementBaseObject info) : base(message) { _code = code; _info = info; HResult = (int)code; }
        public ManagementBaseObject ErrorInformation { get { return _info; } }
        public ManagementStatus ErrorCode { get { return _code; } }
    }

    /// <summary>DMTF datetime strings (yyyymmddHHMMSS.mmmmmmsUUU), as WMI stores dates.</summary>
    public sealed class ManagementDateTimeConverter
    {
        ManagementDateTimeConverter() { }

        public static DateTime ToDateTime(string dmtfDate)
        {
            if (dmtfDate == null) throw new ArgumentOutOfRangeException("dmtfDate");
            if (dmtfDate.Length != 25) throw new ArgumentOutOfRangeException("dmtfDate");
            Func<int, int, int, int> part = (start, len, dflt) =>
            {
                var s = dmtfDate.Substring(start, len);
                if (s.Trim('*').Length == 0) return dflt;
                int v; if (!int.TryParse(s, NumberStyles.None, CultureInfo.InvariantCulture, out v)) throw new ArgumentOutOfRangeException("dmtfDate");
                return v;
            };
            int year = part(0, 4, DateTime.MinValue.Year), month = part(4, 2, 1), day = part(6, 2, 1), hour = part(8, 2, 0), minute = part(10, 2, 0), second = part(12, 2, 0);
            if (dmtfDate[14] != '.') throw new ArgumentOutOfRangeException("dmtfDate");
            int micro = part(15, 6, 0);
            var sign = dmtfDate[21];
            if (sign != '+' && sign != '-') throw new ArgumentOutOfRangeException("dmtfDate");
            int offset = part(22, 3, 0);
            var dt = new DateTime(year, month, day, hour, minute, second, 0).AddTicks(micro * 10L);
            // The stored time is local to the given UTC offset; the result is in this machine's local time.
            var utc = dt.AddMinutes(sign == '-' ? offset : -offset);
            return DateTime.SpecifyKind(utc, DateTimeKind.Utc).ToLocalTime();
        }

        public static string ToDmtfDateTime(DateTime date)
        {
            var offset = date.Kind == DateTimeKind.Utc ? TimeSpan.Zero : TimeZone.CurrentTimeZone.GetUtcOffset(date);
            var minutes = (long)offset.TotalMinutes;
            var micro = (date.Ticks % TimeSpan.TicksPerSecond) / 10;
            return date.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) + "." + micro.ToString("D6", CultureInfo.InvariantCulture)
                + (minutes < 0 ? "-" : "+") + Math.Abs(minutes).ToString("D3", CultureInfo.InvariantCulture);
        }

        public static TimeSpan ToTimeSpan(string dmtfTimespan)
        {
            if (dmtfTimespan == null || dmtfTimespan.Length != 25 || !dmtfTimespan.EndsWith(":000")) throw new ArgumentOutOfRangeException("dmtfTimespan");
            var inv = CultureInfo.InvariantCulture;
            return new TimeSpan(int.Parse(dmtfTimespan.Substring(0, 8), inv), int.Parse(dmtfTimespan.Substring(8, 2), inv), int.Parse(dmtfTimespan.Substring(10, 2), inv), int.Parse(dmtfTimespan.Substring(12, 2), inv))
                + TimeSpan.FromTicks(long.Parse(dmtfTimespan.Substring(15, 6), inv) * 10);
        }
    }
}
