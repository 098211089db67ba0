// Stands in for System.DirectoryServices.DirectorySearcher and its results (see Ldap.cs).
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using Novell.Directory.Ldap;

namespace System.DirectoryServices
{
    /// <summary>
    /// DirectorySearcher captures its root, filter, scope and PropertiesToLoad at FindAll and runs
    /// the LDAP search only when the SearchResultCollection is first read. Each SearchResult keeps
    /// the loaded values keyed by lowercased name, and adspath is always added.
    /// </summary>
    public enum SearchScope { Base, OneLevel, Subtree }

    public class DirectorySearcher : Component
    {
        public DirectorySearcher(DirectoryEntry searchRoot) : this(searchRoot, null) { }

        public DirectorySearcher(DirectoryEntry searchRoot, string filter)
        {
            SearchRoot = searchRoot;
            Filter = filter ?? "(objectClass=*)";
        }

        public DirectoryEntry SearchRoot { get; set; }
        public string Filter { get; set; }
        public SearchScope SearchScope { get; set; } = SearchScope.Subtree;
        public StringCollection PropertiesToLoad { get; } = new StringCollection();

        public SearchResult FindOne() => FindAll().Cast<SearchResult>().FirstOrDefault();

        /// <summary>The search runs when the results are first read, as with ADSI.</summary>
        public SearchResultCollection FindAll()
        {
            // The SearchScope values match LDAP's base, one-level and subtree numbers by enum
            // order. All of Ldap.Attributes are fetched, and PropertiesToLoad only filters them
            // afterwards.
            var root = SearchRoot; var filter = Filter; var scope = (int)SearchScope;
            var load = PropertiesToLoad.Cast<string>().ToList();
            return new SearchResultCollection(() => root.Run(conn =>
                Ldap.Search(conn, root.Dn, scope, filter, Ldap.Attributes).Select(e => new SearchResult(root, e, load)).ToList()));
        }
    }

    public class SearchResultCollection : MarshalByRefObject, ICollection, IDisposable
    {
        readonly Lazy<List<SearchResult>> results;

        internal SearchResultCollection(Func<List<SearchResult>> search) { results = new Lazy<List<SearchResult>>(search); }

        public int Count => results.Value.Count;
        public SearchResult this[int index] => results.Value[index];
        public IEnumerator GetEnumerator() => results.Value.GetEnumerator();
        public void Dispose() { }
        void ICollection.CopyTo(Array array, int index) => ((ICollection)results.Value).CopyTo(array, index);
        object ICollection.SyncRoot => this;
        bool ICollection.IsSynchronized => false;
    }

    public class SearchResult
    {
        readonly DirectoryEntry root;

        internal SearchResult(DirectoryEntry root, LdapEntry entry, List<string> load)
        {
            this.root = root;
            Path = root.Prefix + Ldap.Pretty(entry.DN);
            Properties = new ResultPropertyCollection();
            foreach (var pair in Ldap.Values(entry))
                if (load.Count == 0 || load.Contains(pair.Key, StringComparer.OrdinalIgnoreCase))
                    Properties.Load(pair.Key, pair.Value);
            Properties.Load("adspath", new List<object> { Path });
        }

        public string Path { get; }
        public ResultPropertyCollection Properties { get; }
        public DirectoryEntry GetDirectoryEntry() => new DirectoryEntry(Path, root);
    }

    public class ResultPropertyCollection : DictionaryBase
    {
        internal ResultPropertyCollection() { }

        internal void Load(string name, List<object> values) { Dictionary[name.ToLowerInvariant()] = new ResultPropertyValueCollection(values); }

        /// <summary>The values of a property; an empty collection when the result has none.</summary>
        public ResultPropertyValueCollection this[string name] => (ResultPropertyValueCollection)Dictionary[name.ToLowerInvariant()] ?? new ResultPropertyValueCollection(new List<object>());

        public bool Contains(string propertyName) => Dictionary.Contains(propertyName.ToLowerInvariant());

        public ICollection PropertyNames => Dictionary.Keys;
    }

    public class ResultPropertyValueCollection : ReadOnlyCollectionBase
    {
        internal ResultPropertyValueCollection(List<object> values) { InnerList.AddRange(values); }

        public object this[int index] => InnerList[index];
    }
}
