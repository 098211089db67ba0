/*
 * Plain data types passed to and returned by the directory controller. The enums choose the object
 * class, how an attribute value is encoded, the kind of filter match and the well-known container.
 * The classes carry OU trees, sites, domains, forests and one object's attributes. Every list
 * property starts as an empty list, so a result with nothing found can be iterated without a null
 * check.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace SelraVik.AD
{
    /// <summary>
    /// All drops the class restriction, so a search on userPrincipalName alone still finds the jdoe
    /// user.
    /// </summary>
    public enum objectClass { User, Group, Computer, organizationalUnit, All }

    /// <summary>
    /// With GUID, a value is given as a GUID string, stored as 16 binary bytes and read back as an
    /// upper-case string.
    /// </summary>
    public enum AttributeType { String, GUID }

    public enum SearchType { Equals, NotEquals, Contains, NotContains, StartsWith, EndsWith }

    public enum WKOType { Computers, DeletedObjects, Users, DomainControllers, LostAndFound, Systems, Quotas, Infrastructure, ProgramData }

    /// <summary>
    /// ChildOUs stays empty unless the listing asks for a deeper level; at level 1 each top OU
    /// holds its direct children.
    /// </summary>
    public class OU
    {
        public string Name { get; set; }
        public string Path { get; set; }
        public List<OU> ChildOUs { get; set; } = new List<OU>();
    }

    /// <summary>
    /// ADSiteInfo is the lighter record from the site-info listing, without the server, subnet and
    /// domain lists of Site.
    /// </summary>
    public class ADSiteInfo
    {
        public string Name { get; set; }
        public string Location { get; set; }
        public string Description { get; set; }
    }

    public class Site
    {
        public string Name { get; set; }
        public string Location { get; set; }
        public List<string> DomainControllers { get; set; } = new List<string>();
        public List<string> BridgeheadServers { get; set; } = new List<string>();
        public List<string> Subnets { get; set; } = new List<string>();
        public List<string> Domains { get; set; } = new List<string>();
    }

    public class Domain
    {
        public string Name { get; set; }
        public string Forest { get; set; }
        public string Parent { get; set; }
        public List<string> Children { get; set; } = new List<string>();
        public List<string> DomainControllers { get; set; } = new List<string>();
        public string DomainMode { get; set; }
        public string InfrastructureRoleOwner { get; set; }
        public string PdcRoleOwner { get; set; }
        public string RidRoleOwner { get; set; }
    }

    public class Forest
    {
        public string Name { get; set; }
        public string RootDomain { get; set; }
        public string SchemaRoleOwner { get; set; }
        public string NamingRoleOwner { get; set; }
        public List<string> Domains { get; set; } = new List<string>();
    }

    /// <summary>Attribute names and their values (multiple values joined by commas) of one directory object.</summary>
    [Serializable]
    public class SerializableNameValueCollection
    {
        public NameValueCollection Properties { get; set; } = new NameValueCollection();
    }
}
