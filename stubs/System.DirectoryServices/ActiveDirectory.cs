// Stands in for System.DirectoryServices.ActiveDirectory (see Ldap.cs): domains, the forest, sites,
// subnets and domain controllers read from the directory's own entries as AD keeps them: crossRef
// objects (nCName, dnsRoot, trustParent) under CN=Partitions of the configuration naming context,
// sites with their servers (dNSHostName, bridgeheadTransportList) and subnets (siteObject) under
// CN=Sites, and role owners in fSMORoleOwner (the NTDS Settings DN below a server object) of the
// domain head, CN=RID Manager$,CN=System, CN=Infrastructure, CN=Schema and CN=Partitions.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace System.DirectoryServices.ActiveDirectory
{
    /// <summary>
    /// Answers the ActiveDirectory API with LDAP reads through DirectoryContext. Each property
    /// access binds or searches anew, using the context's user name and password, and the context
    /// type is never read. Domains are crossRef entries one level under CN=Partitions, servers and
    /// subnets come from CN=Sites, and role owners come from fSMORoleOwner mapped back to the
    /// server object.
    /// </summary>
    public enum DirectoryContextType { Domain, Forest, DirectoryServer, ConfigurationSet, ApplicationPartition }

    public enum DomainMode
    {
        Unknown = -1, Windows2000MixedDomain, Windows2000NativeDomain, Windows2003InterimDomain, Windows2003Domain,
        Windows2008Domain, Windows2008R2Domain, Windows8Domain, Windows2012R2Domain
    }

    public class ActiveDirectoryObjectNotFoundException : Exception
    {
        public ActiveDirectoryObjectNotFoundException(string message) : base(message) { }
    }

    public class DirectoryContext
    {
        internal readonly string Password;

        public DirectoryContext(DirectoryContextType contextType, string name) : this(contextType, name, null, null) { }

        public DirectoryContext(DirectoryContextType contextType, string name, string username, string password)
        {
            ContextType = contextType; Name = name; UserName = username; Password = password;
        }

        public DirectoryContextType ContextType { get; }
        public string Name { get; }
        public string UserName { get; }

        internal DirectoryEntry Entry(string dn) => new DirectoryEntry("LDAP://" + dn, UserName, Password);

        internal string RootDse(string name) => (string)Entry("rootDSE").Properties[name].Value;

        internal List<DirectoryEntry> Find(string baseDn, string filter, SearchScope scope = SearchScope.Subtree)
        {
            var searcher = new DirectorySearcher(Entry(baseDn), filter) { SearchScope = scope };
            return searcher.FindAll().Cast<SearchResult>().Select(r => r.GetDirectoryEntry()).ToList();
        }

        internal string Partitions => "CN=Partitions," + RootDse("configurationNamingContext");

        internal Domain DomainOf(string filter)
        {
            var crossRef = Find(Partitions, "(&(objectClass=crossRef)" + filter + ")", SearchScope.OneLevel).FirstOrDefault();
            return crossRef == null ? null : new Domain(this, crossRef);
        }

        internal DomainController RoleOwner(string dn)
        {
            var owner = (string)Entry(dn).Properties["fSMORoleOwner"].Value;
            // Cutting the 17 characters of "CN=NTDS Settings," turns CN=NTDS
            // Settings,CN=DC1,CN=Servers,... into the server entry CN=DC1,CN=Servers,..., whose
            // dNSHostName then names the controller.
            return new DomainController(this, Entry(owner.StartsWith("CN=NTDS Settings,", StringComparison.OrdinalIgnoreCase) ? owner.Substring(17) : owner));
        }
    }

    public abstract class ActiveDirectoryPartition : IDisposable
    {
        public string Name { get; internal set; }
        public void Dispose() { }
    }

    public class Domain : ActiveDirectoryPartition
    {
        readonly DirectoryContext context;
        readonly DirectoryEntry crossRef;
        readonly string ncName;

        internal Domain(DirectoryContext context, DirectoryEntry crossRef)
        {
            this.context = context; this.crossRef = crossRef;
            Name = (string)crossRef.Properties["dnsRoot"].Value;
            ncName = (string)crossRef.Properties["nCName"].Value;
        }

        /// <summary>The domain whose naming context the directory server names as its default.</summary>
        public static Domain GetCurrentDomain()
        {
            // Gives null when no crossRef has the default naming context as its nCName, whereas
            // .NET's GetCurrentDomain throws.
            var context = new DirectoryContext(DirectoryContextType.Domain, null);
            return context.DomainOf("(nCName=" + context.RootDse("defaultNamingContext") + ")");
        }

        public static Domain GetDomain(DirectoryContext context)
        {
            // The name is matched against dnsRoot or cn, and the context type is not checked.
            return context.DomainOf("(|(dnsRoot=" + context.Name + ")(cn=" + context.Name + "))") ?? throw new ActiveDirectoryObjectNotFoundException("Domain " + context.Name + " does not exist.");
        }

        public Forest Forest => new Forest(context);

        public Domain Parent
        {
            get
            {
                var parent = (string)crossRef.Properties["trustParent"].Value;
                return parent == null ? null : new Domain(context, context.Entry(parent));
            }
        }

        public DomainCollection Children => new DomainCollection(context.Find(context.Partitions, "(&(objectClass=crossRef)(trustParent=" + crossRef.Properties["distinguishedName"].Value + "))", SearchScope.OneLevel).Select(e => new Domain(context, e)));

        /// <summary>The servers of every site whose DNS name lies directly in this domain.</summary>
        public DomainControllerCollection DomainControllers => new DomainControllerCollection(
            context.Find("CN=Sites," + context.RootDse("configurationNamingContext"), "(objectClass=server)")
                .Where(s => InDomain((string)s.Properties["dNSHostName"].Value))
                .Select(s => new DomainController(context, s)));

        /// <summary>
        /// A host's domain is everything after its first dot, so dc1.child.example.com is in
        /// child.example.com and not in example.com.
        /// </summary>
        internal bool InDomain(string host) => host != null && host.Substring(host.IndexOf('.') + 1).Equals(Name, StringComparison.OrdinalIgnoreCase);

        /// <summary>From msDS-Behavior-Version of the domain head: 0 is Windows 2000 native, n the mode after it.</summary>
        public DomainMode DomainMode
        {
            get
            {
                var version = context.Entry(ncName).Properties["msDS-Behavior-Version"].Value;
                // Version 3 gives 4, which is Windows2008Domain; 0 is raised to 1, so
                // ntMixedDomain is never read and Windows2000MixedDomain is never returned.
                return version == null ? DomainMode.Unknown : (DomainMode)Math.Max(1, Convert.ToInt32(version) + 1);
            }
        }

        public DomainController PdcRoleOwner => context.RoleOwner(ncName);
        public DomainController RidRoleOwner => context.RoleOwner("CN=RID Manager$,CN=System," + ncName);
        public DomainController InfrastructureRoleOwner => context.RoleOwner("CN=Infrastructure," + ncName);
    }

    public class Forest : IDisposable
    {
        readonly DirectoryContext context;

        internal Forest(DirectoryContext context) { this.context = context; }

        public static Forest GetCurrentForest() => new Forest(new DirectoryContext(DirectoryContextType.Forest, null));

        public Domain RootDomain => context.DomainOf("(nCName=" + context.RootDse("rootDomainNamingContext") + ")");

        public string Name => RootDomain.Name;

        public DomainCollection Domains => new DomainCollection(context.Find(context.Partitions, "(objectClass=crossRef)", SearchScope.OneLevel).Select(e => new Domain(context, e)));

        public ReadOnlySiteCollection Sites => new ReadOnlySiteCollection(context.Find("CN=Sites," + context.RootDse("configurationNamingContext"), "(objectClass=site)", SearchScope.OneLevel).Select(e => new ActiveDirectorySite(context, e)));

        public DomainController SchemaRoleOwner => context.RoleOwner(context.RootDse("schemaNamingContext"));
        public DomainController NamingRoleOwner => context.RoleOwner(context.Partitions);

        public void Dispose() { }
    }

    public class ActiveDirectorySite : IDisposable
    {
        readonly DirectoryContext context;
        readonly DirectoryEntry entry;

        internal ActiveDirectorySite(DirectoryContext context, DirectoryEntry entry)
        {
            this.context = context; this.entry = entry;
            Name = (string)entry.Properties["cn"].Value;
            Location = (string)entry.Properties["location"].Value;
        }

        public string Name { get; }
        public string Location { get; }

        List<DirectoryEntry> ServerEntries(string filter) => context.Find("CN=Servers," + entry.Properties["distinguishedName"].Value, filter, SearchScope.OneLevel);

        public ReadOnlyDirectoryServerCollection Servers => new ReadOnlyDirectoryServerCollection(ServerEntries("(objectClass=server)").Select(s => new DomainController(context, s)));

        public ReadOnlyDirectoryServerCollection BridgeheadServers => new ReadOnlyDirectoryServerCollection(ServerEntries("(&(objectClass=server)(bridgeheadTransportList=*))").Select(s => new DomainController(context, s)));

        public ActiveDirectorySubnetCollection Subnets => new ActiveDirectorySubnetCollection(
            context.Find("CN=Subnets,CN=Sites," + context.RootDse("configurationNamingContext"), "(&(objectClass=subnet)(siteObject=" + entry.Properties["distinguishedName"].Value + "))", SearchScope.OneLevel)
                .Select(s => new ActiveDirectorySubnet((string)s.Properties["cn"].Value)));

        /// <summary>The domains of the site's servers.</summary>
        public DomainCollection Domains
        {
            get
            {
                var hosts = ServerEntries("(objectClass=server)").Select(s => (string)s.Properties["dNSHostName"].Value).ToList();
                return new DomainCollection(context.Find(context.Partitions, "(objectClass=crossRef)", SearchScope.OneLevel).Select(e => new Domain(context, e)).Where(d => hosts.Any(d.InDomain)));
            }
        }

        public override string ToString() => Name;

        public void Dispose() { }
    }

    public class ActiveDirectorySubnet : IDisposable
    {
        internal ActiveDirectorySubnet(string name) { Name = name; }
        public string Name { get; }
        public void Dispose() { }
    }

    public abstract class DirectoryServer : IDisposable
    {
        readonly DirectoryContext context;
        readonly string serverDn;

        internal DirectoryServer(DirectoryContext context, DirectoryEntry server)
        {
            this.context = context;
            serverDn = (string)server.Properties["distinguishedName"].Value;
            Name = (string)server.Properties["dNSHostName"].Value;
        }

        public string Name { get; }

        /// <summary>The server object, bound through the server itself.</summary>
        public DirectoryEntry GetDirectoryEntry() => new DirectoryEntry("LDAP://" + Name + "/" + serverDn, context.UserName, context.Password);

        public override string ToString() => Name;

        public void Dispose() { }
    }

    public class DomainController : DirectoryServer
    {
        internal DomainController(DirectoryContext context, DirectoryEntry server) : base(context, server) { }
    }

    public class ReadOnlySiteCollection : ReadOnlyCollectionBase
    {
        internal ReadOnlySiteCollection(IEnumerable<ActiveDirectorySite> items) { InnerList.AddRange(items.ToList()); }
        public ActiveDirectorySite this[int index] => (ActiveDirectorySite)InnerList[index];
    }

    public class ReadOnlyDirectoryServerCollection : ReadOnlyCollectionBase
    {
        internal ReadOnlyDirectoryServerCollection(IEnumerable<DirectoryServer> items) { InnerList.AddRange(items.ToList()); }
        public DirectoryServer this[int index] => (DirectoryServer)InnerList[index];
    }

    public class DomainCollection : ReadOnlyCollectionBase
    {
        internal DomainCollection(IEnumerable<Domain> items) { InnerList.AddRange(items.ToList()); }
        public Domain this[int index] => (Domain)InnerList[index];
    }

    public class DomainControllerCollection : ReadOnlyCollectionBase
    {
        internal DomainControllerCollection(IEnumerable<DomainController> items) { InnerList.AddRange(items.ToList()); }
        public DomainController this[int index] => (DomainController)InnerList[index];
    }

    public class ActiveDirectorySubnetCollection : CollectionBase
    {
        internal ActiveDirectorySubnetCollection(IEnumerable<ActiveDirectorySubnet> items) { foreach (var item in items) InnerList.Add(item); }
        public ActiveDirectorySubnet this[int index] => (ActiveDirectorySubnet)InnerList[index];
    }
}
