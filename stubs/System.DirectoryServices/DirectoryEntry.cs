// Stands in for System.DirectoryServices.DirectoryEntry and its property cache (see Ldap.cs).
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Novell.Directory.Ldap;

namespace System.DirectoryServices
{
    /// <summary>
    /// Binds lazily: the constructor only splits the path into server and DN. Dn resolves a bare
    /// server path and the &lt;GUID=&gt; and &lt;WKGUID=&gt; forms on first use, and Properties
    /// loads the whole entry through RefreshCache on first read. Edits only mark a
    /// PropertyValueCollection as changed; CommitChanges sends an add, or a modify for the marked
    /// ones, and then reloads. Children, search results and Add pass their credentials to new
    /// entries through the internal constructor.
    /// </summary>
    public class DirectoryEntry : Component
    {
        string path, user, password, server, dn, className;
        bool isNew;
        PropertyCollection properties;

        public DirectoryEntry(string path) : this(path, (string)null, null) { }

        public DirectoryEntry(string path, string username, string password)
        {
            this.path = path; user = username; this.password = password;
            Ldap.Split(path, out server, out dn);
        }

        /// <summary>An entry bound with the credentials of another; given a class, a new entry that CommitChanges writes.</summary>
        internal DirectoryEntry(string path, DirectoryEntry from, string schemaClassName = null) : this(path, from.user, from.password)
        {
            if (schemaClassName == null) return;
            isNew = true; className = schemaClassName;
            properties = new PropertyCollection();
        }

        public string Path => path;

        internal string Prefix => "LDAP://" + (server != null ? server + "/" : "");

        internal T Run<T>(Func<LdapConnection, T> op) => Ldap.Run(server, user, password, op);

        /// <summary>The entry's DN: rootDSE is "", a server alone is the default naming context, &lt;GUID=&gt; and &lt;WKGUID=&gt; are looked up.</summary>
        internal string Dn
        {
            get
            {
                if (dn.Length == 0 && server != null || dn.StartsWith("<"))
                    dn = Run(conn =>
                    {
                        if (dn.Length == 0) return Ldap.Values(conn.Read("", new[] { "defaultNamingContext" }))["defaultNamingContext"][0].ToString();
                        var inner = dn.Substring(1, dn.Length - 2);
                        var eq = inner.IndexOf('=');
                        var value = inner.Substring(eq + 1);
                        if (inner.StartsWith("GUID=", StringComparison.OrdinalIgnoreCase))
                        {
                            // Looks the entry up by entryUUID under the default naming context
                            // only; the 32-hex form is read two hex digits per byte, in order,
                            // into Guid(byte[]).
                            var guid = value.Contains("-") ? new Guid(value) : new Guid(Enumerable.Range(0, 16).Select(i => Convert.ToByte(value.Substring(i * 2, 2), 16)).ToArray());
                            var root = Ldap.Values(conn.Read("", new[] { "defaultNamingContext" }))["defaultNamingContext"][0].ToString();
                            var hit = Ldap.Search(conn, root, LdapConnection.SCOPE_SUB, "(entryUUID=" + guid + ")", new[] { "1.1" });
                            if (hit.Count == 0) throw new DirectoryServicesCOMException("There is no such object on the server.", LdapException.NO_SUCH_OBJECT);
                            return Ldap.Pretty(hit[0].DN);
                        }
                        var comma = value.IndexOf(',');
                        var wko = conn.Read(value.Substring(comma + 1), new[] { "wellKnownObjects" })?.getAttribute("wellKnownObjects");
                        var match = wko?.StringValueArray.FirstOrDefault(v => v.StartsWith("B:32:" + value.Substring(0, comma) + ":", StringComparison.OrdinalIgnoreCase));
                        if (match == null) throw new DirectoryServicesCOMException("There is no such object on the server.", LdapException.NO_SUCH_OBJECT);
                        // A match is "B:32:" (5 characters), then 32 hex digits and a colon, so
                        // its DN starts at index 38.
                        return Ldap.Pretty(match.Substring(38));
                    });
                return dn;
            }
        }

        bool IsRootDse => dn.Equals("rootDSE", StringComparison.OrdinalIgnoreCase);

        public string Name => Ldap.Rdn(Dn);

        public DirectoryEntry Parent => new DirectoryEntry(Prefix + Ldap.ParentDn(Dn), this);

        public DirectoryEntries Children => new DirectoryEntries(this);

        public string SchemaClassName => className ?? (className = (string)Properties.Loaded("structuralObjectClass"));

        public Guid Guid => new Guid((byte[])Properties["objectGUID"].Value);

        public string NativeGuid => BitConverter.ToString((byte[])Properties["objectGUID"].Value).Replace("-", "").ToLowerInvariant();

        public PropertyCollection Properties
        {
            get
            {
                if (properties == null) RefreshCache();
                return properties;
            }
        }

        public void RefreshCache()
        {
            var values = Run(conn =>
            {
                var entry = IsRootDse ? conn.Read("", new[] { "*", "+" }) : conn.Read(Dn, Ldap.Attributes);
                if (entry == null) throw new DirectoryServicesCOMException("There is no such object on the server.", LdapException.NO_SUCH_OBJECT);
                return Ldap.Values(entry);
            });
            properties = new PropertyCollection();
            foreach (var pair in values) properties.Load(pair.Key, pair.Value);
        }

        /// <summary>Writes a new entry, or the changed properties of an existing one, then reloads the cache.</summary>
        public void CommitChanges()
        {
            if (properties == null) return;
            var changed = properties.Changed().ToList();
            Run(conn =>
            {
                if (isNew)
                {
                    var attrs = new LdapAttributeSet();
                    attrs.Add(new LdapAttribute("objectClass", className));
                    var rdn = Ldap.Rdn(Dn);
                    var rdnType = rdn.Substring(0, rdn.IndexOf('='));
                    if (!changed.Any(p => p.PropertyName.Equals(rdnType, StringComparison.OrdinalIgnoreCase)))
                        attrs.Add(new LdapAttribute(rdnType, Ldap.RdnValue(Dn)));
                    foreach (var p in changed.Where(p => p.Count > 0)) attrs.Add(Ldap.Attribute(p.PropertyName, p.Cast<object>()));
                    conn.Add(new LdapEntry(Dn, attrs));
                }
                else if (changed.Count > 0)
                    conn.Modify(Dn, changed.Select(p => new LdapModification(p.Count > 0 ? LdapModification.REPLACE : LdapModification.DELETE, Ldap.Attribute(p.PropertyName, p.Cast<object>()))).ToArray());
                return 0;
            });
            isNew = false;
            className = null;
            RefreshCache();
        }

        public void MoveTo(DirectoryEntry newParent)
        {
            var rdn = Ldap.Rdn(Dn);
            Run(conn => { conn.Rename(Dn, rdn, newParent.Dn, true); return 0; });
            dn = rdn + "," + newParent.Dn;
            path = Prefix + dn;
        }

        /// <summary>Deletes the entry with everything below it, the deepest first.</summary>
        public void DeleteTree()
        {
            Run(conn =>
            {
                var all = Ldap.Search(conn, Dn, LdapConnection.SCOPE_SUB, "(objectClass=*)", new[] { "1.1" });
                foreach (var entry in all.OrderByDescending(e => e.DN.Length)) conn.Delete(entry.DN);
                return 0;
            });
        }

        public void Close() { }

        public static bool Exists(string path)
        {
            try
            {
                new DirectoryEntry(path).RefreshCache();
                return true;
            }
            catch (DirectoryServicesCOMException ex) when (ex.ExtendedError == LdapException.NO_SUCH_OBJECT)
            {
                return false;
            }
        }
    }

    public class DirectoryEntries : IEnumerable
    {
        readonly DirectoryEntry parent;

        internal DirectoryEntries(DirectoryEntry parent) { this.parent = parent; }

        /// <summary>A new child of the given class; it is written by its CommitChanges.</summary>
        public DirectoryEntry Add(string name, string schemaClassName)
        {
            return new DirectoryEntry(parent.Prefix + name + "," + parent.Dn, parent, schemaClassName);
        }

        public void Remove(DirectoryEntry entry)
        {
            entry.Run(conn => { conn.Delete(entry.Dn); return 0; });
        }

        public IEnumerator GetEnumerator()
        {
            var found = parent.Run(conn => Ldap.Search(conn, parent.Dn, LdapConnection.SCOPE_ONE, "(objectClass=*)", new[] { "1.1" }));
            return found.Select(e => new DirectoryEntry(parent.Prefix + Ldap.Pretty(e.DN), parent)).GetEnumerator();
        }
    }

    public class PropertyCollection : IDictionary
    {
        readonly Dictionary<string, PropertyValueCollection> values = new Dictionary<string, PropertyValueCollection>(StringComparer.OrdinalIgnoreCase);

        internal PropertyCollection() { }

        internal void Load(string name, IEnumerable<object> items) { this[name].Load(items); }

        internal object Loaded(string name) => values.TryGetValue(name, out var v) && v.Count > 0 ? v[0] : null;

        internal IEnumerable<PropertyValueCollection> Changed() => values.Values.Where(v => v.Changed);

        /// <summary>
        /// entryUUID and structuralObjectClass are loaded but hidden from names, values, Count and
        /// enumeration; empty collections that the indexer creates are hidden too.
        /// </summary>
        IEnumerable<PropertyValueCollection> Visible => values.Values.Where(v => v.Count > 0 && !v.PropertyName.Equals("entryUUID", StringComparison.OrdinalIgnoreCase) && !v.PropertyName.Equals("structuralObjectClass", StringComparison.OrdinalIgnoreCase));

        public PropertyValueCollection this[string propertyName]
        {
            get
            {
                if (!values.TryGetValue(propertyName, out var v)) values[propertyName] = v = new PropertyValueCollection(propertyName);
                return v;
            }
        }

        public bool Contains(string propertyName) => values.TryGetValue(propertyName, out var v) && v.Count > 0;

        public ICollection PropertyNames => Visible.Select(v => v.PropertyName).ToList();

        public ICollection Values => Visible.ToList();

        /// <summary>Enumerates the properties holding values; each item is a PropertyValueCollection.</summary>
        public IDictionaryEnumerator GetEnumerator() => new ValueEnumerator(Visible.ToList());

        public int Count => Visible.Count();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        object IDictionary.this[object key] { get => this[(string)key]; set => throw new NotSupportedException(); }
        ICollection IDictionary.Keys => PropertyNames;
        bool IDictionary.IsReadOnly => true;
        bool IDictionary.IsFixedSize => true;
        void IDictionary.Add(object key, object value) => throw new NotSupportedException();
        void IDictionary.Clear() => throw new NotSupportedException();
        bool IDictionary.Contains(object key) => Contains((string)key);
        void IDictionary.Remove(object key) => throw new NotSupportedException();
        void ICollection.CopyTo(Array array, int index) => Visible.ToArray().CopyTo(array, index);
        object ICollection.SyncRoot => this;
        bool ICollection.IsSynchronized => false;

        /// <summary>As ADSI's property enumerator: Current is the PropertyValueCollection itself.</summary>
        class ValueEnumerator : IDictionaryEnumerator
        {
            readonly List<PropertyValueCollection> items;
            int i = -1;
            internal ValueEnumerator(List<PropertyValueCollection> items) { this.items = items; }
            public object Current => items[i];
            public DictionaryEntry Entry => new DictionaryEntry(items[i].PropertyName, items[i]);
            public object Key => items[i].PropertyName;
            public object Value => items[i];
            public bool MoveNext() => ++i < items.Count;
            public void Reset() { i = -1; }
        }
    }

    public class PropertyValueCollection : CollectionBase
    {
        internal PropertyValueCollection(string name) { PropertyName = name; }

        public string PropertyName { get; }

        internal bool Changed { get; private set; }

        internal void Load(IEnumerable<object> items)
        {
            InnerList.Clear();
            foreach (var item in items) InnerList.Add(item);
            Changed = false;
        }

        public object this[int index] { get => InnerList[index]; set => List[index] = value; }

        /// <summary>None: null; one: that value; more: an object[] of them. Setting an array (not byte[]) sets each item.</summary>
        public object Value
        {
            get => Count == 0 ? null : Count == 1 ? InnerList[0] : InnerList.ToArray();
            set
            {
                Clear();
                if (value is Array array && !(value is byte[])) foreach (var v in array) Add(v);
                else if (value != null) Add(value);
            }
        }

        public int Add(object value) => List.Add(value);

        public void Remove(object value) => List.Remove(value);

        protected override void OnInsertComplete(int index, object value) { Changed = true; }
        protected override void OnRemoveComplete(int index, object value) { Changed = true; }
        protected override void OnSetComplete(int index, object oldValue, object newValue) { Changed = true; }
        protected override void OnClearComplete() { Changed = true; }
    }
}
