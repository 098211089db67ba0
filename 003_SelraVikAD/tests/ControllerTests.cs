/*
 * Exercises the controller end to end against a seeded directory with known users, groups,
 * computers, OUs, sites, domains and published site codes. Each test builds its expectations from
 * the DN constants below and compares them with what the controller returns. Test parallelization
 * is switched off because several tests create, move and delete objects in the same directory, and
 * exact results such as a group's member list would change under concurrent runs. The attribute
 * tests delete the objects they create in a finally block, so a failed assertion does not leave
 * them behind.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SelraVik.AD.Tests
{
    /// <summary>
    /// The controller against the stand-in directory (stubs/slapd.sh start, seed stubs/slapd/seed.ldif).
    /// Objects a test creates it deletes again.
    /// </summary>
    public class ControllerTests
    {
        const string Domain = "DC=selravik,DC=test";
        const string Workstations = "OU=Workstations," + Domain;
        const string Jane = "CN=Jane Doe,CN=Users," + Domain;
        const string Admins = "CN=Workstation Admins,CN=Users," + Domain;
        /// <summary>
        /// PC001 sits in the Berlin OU, and its cn and its description "Reception" drive the
        /// prefix, substring and suffix searches below.
        /// </summary>
        const string Pc001 = "CN=PC001,OU=Berlin," + Workstations;

        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own controller bound
        /// with the administrator DN and password.
        /// </summary>
        readonly Controller ad = new Controller(Domain, "CN=Administrator,CN=Users," + Domain, "Passw0rd!");

        [Fact]
        public void SearchObjectBuildsEachSearchType()
        {
            // Without a SearchType the whole value has to match, so only the account named exactly
            // jdoe comes back.
            Assert.Equal(new[] { Jane }, ad.SearchObject(objectClass.User, "sAMAccountName", "jdoe", AttributeType.String));
            // "PC0" as StartsWith, "cept" inside "Reception" as Contains and "001" as EndsWith
            // each single out PC001.
            Assert.Equal(new[] { Pc001 }, ad.SearchObject(objectClass.Computer, "cn", "PC0", AttributeType.String, SearchType.StartsWith));
            Assert.Equal(new[] { Pc001 }, ad.SearchObject(objectClass.Computer, "description", "cept", AttributeType.String, SearchType.Contains));
            Assert.Equal(new[] { Pc001 }, ad.SearchObject(objectClass.Computer, "cn", "001", AttributeType.String, SearchType.EndsWith));
            // The negated types only have to leave PC001 out, and other computers may still come
            // back, so these lines check for absence rather than equality.
            Assert.DoesNotContain(Pc001, ad.SearchObject(objectClass.Computer, "cn", "PC001", AttributeType.String, SearchType.NotEquals));
            Assert.DoesNotContain(Pc001, ad.SearchObject(objectClass.Computer, "cn", "PC", AttributeType.String, SearchType.NotContains));
            // This overload takes the search base first; matching groups on member with a user's
            // DN finds the group that holds that user.
            Assert.Equal(new[] { Admins }, ad.SearchObject(Domain, objectClass.Group, "member", Jane, AttributeType.String));
            Assert.Equal(new[] { Jane }, ad.SearchObject(objectClass.All, "userPrincipalName", "jdoe@selravik.test", AttributeType.String));
            // A search that matches nothing returns an empty array, not null.
            Assert.Empty(ad.SearchObject(objectClass.User, "sAMAccountName", "nobody*", AttributeType.String));
            // A value cast outside the SearchType enum yields an empty result rather than an
            // exception.
            Assert.Empty(ad.SearchObject(objectClass.User, "sAMAccountName", "jdoe", AttributeType.String, (SearchType)99));
        }

        [Fact]
        public void DistinguishedNamesAndGuidsConvert()
        {
            Assert.Equal(Pc001, ad.GetObjectDistinguishedName(objectClass.Computer, "PC001"));
            Assert.Equal(Jane, ad.GetObjectDistinguishedName(objectClass.User, "jdoe"));
            // The extra argument names the server to query, and the answer must equal the default
            // lookup.
            Assert.Equal(Jane, ad.GetObjectDistinguishedName(objectClass.User, "jdoe", "dc1.selravik.test"));
            Assert.Equal("Reception", ad.GetAttributeValue("description", Pc001, "dc1.selravik.test"));
            // For an OU the name may already be its full DN, and the same DN comes back.
            Assert.Equal(Workstations, ad.GetObjectDistinguishedName(objectClass.organizationalUnit, Workstations));
            // A missing object yields an empty string, not null.
            Assert.Equal("", ad.GetObjectDistinguishedName(objectClass.Group, "No Such Group"));

            var guid = ad.ConvertDNtoGUID(Jane);
            Assert.Equal(Jane, ad.ConvertGuidToDn(guid));
            Assert.Equal(new[] { Jane }, ad.SearchObject(objectClass.User, "objectGUID", guid, AttributeType.GUID));
            // GetAttributeValue gives objectGUID in upper case, while the string from
            // ConvertDNtoGUID is upper-cased before the comparison.
            Assert.Equal(guid.ToUpperInvariant(), ad.GetAttributeValue("objectGUID", Jane));
            Assert.Equal("", ad.ConvertDNtoGUID("CN=Nobody,CN=Users," + Domain));
            // The octet string reverses the bytes of the first three groups (00112233 becomes 33
            // 22 11 00, 4455 becomes 55 44, 6677 becomes 77 66) and keeps the last eight bytes in
            // order, each written as a backslash and two lower-case hex digits.
            Assert.Equal(@"\33\22\11\00\55\44\77\66\88\99\aa\bb\cc\dd\ee\ff", Controller.ConvertGuidToOctetString("00112233-4455-6677-8899-aabbccddeeff"));
        }

        [Fact]
        public void AttributeValuesAreSetReadAndDeleted()
        {
            var dn = ad.CreateObject("ATTR-PC", objectClass.Computer, Workstations);
            try
            {
                // A fresh object has no description, and a missing attribute reads as an empty
                // string.
                Assert.Equal("", ad.GetAttributeValue("description", dn));
                Assert.True(ad.SetAttributeValue("description", "first", AttributeType.String, dn));
                // Passing true appends a second value instead of replacing the first, which leaves
                // two values.
                Assert.True(ad.SetAttributeValue("description", "second", AttributeType.String, dn, true));
                Assert.Equal(new List<string> { "first", "second" }, ad.GetAttributeValues("description", dn));
                // The index picks the value to replace: 1 turns "second" into "changed", which
                // leaves "first" and "changed".
                Assert.True(ad.SetAttributeValue("description", "changed", AttributeType.String, dn, 1));
                // Reading with 5 against only two values is still expected to give the last value,
                // "changed".
                Assert.Equal("changed", ad.GetAttributeValue("description", dn, 5));
                Assert.True(ad.ContainsAttribute("description", dn));
                // GetAttributes joins the values with commas in their stored order.
                Assert.Equal("first,changed", ad.GetAttributes(dn).Properties["description"]);

                // The braced GUID is stored with the same byte reordering as the octet string
                // above, and it reads back without braces and in upper case.
                Assert.True(ad.SetAttributeValue("netbootGUID", "{00112233-4455-6677-8899-AABBCCDDEEFF}", AttributeType.GUID, dn));
                Assert.Equal(new byte[] { 0x33, 0x22, 0x11, 0x00, 0x55, 0x44, 0x77, 0x66, 0x88, 0x99, 0xAA, 0xBB, 0xCC, 0xDD, 0xEE, 0xFF }, (byte[])ad.GetAttributeValueObject("netbootGUID", dn, 0, ""));
                Assert.Equal("00112233-4455-6677-8899-AABBCCDDEEFF", ad.GetAttributeValue("netbootGUID", dn));

                // With false and index 0, only the first value is removed.
                Assert.True(ad.DeleteAttributeValue("description", dn, false, 0));
                Assert.Equal(new List<string> { "changed" }, ad.GetAttributeValues("description", dn));
                // This overload removes a value by its text; once no value remains, the attribute
                // no longer exists.
                Assert.True(ad.DeleteAttributeValue("description", "changed", dn));
                Assert.False(ad.ContainsAttribute("description", dn));
                // Deleting all values of an attribute that is already absent still reports
                // success.
                Assert.True(ad.DeleteAttributeValue("description", dn, true));
                // An empty DN makes the write return false rather than throw.
                Assert.False(ad.SetAttributeValue("description", "x", AttributeType.String, ""));
                // Reading from a DN that does not exist surfaces a COMException instead of
                // returning an empty string.
                Assert.ThrowsAny<System.Runtime.InteropServices.COMException>(() => ad.GetAttributeValue("description", "CN=Nobody," + Domain));
            }
            finally { ad.DeleteObject(dn); }
        }

        [Fact]
        public void DeleteAllValuesOfAnAttribute()
        {
            // A string array in the Hashtable becomes three values of one attribute when the
            // object is created.
            var dn = ad.CreateObject("MULTI-PC", objectClass.Computer, Workstations, new Hashtable { { "description", new[] { "a", "b", "c" } } });
            try
            {
                Assert.Equal(3, ad.GetAttributeValues("description", dn).Count);
                Assert.True(ad.DeleteAttributeValue("description", dn, true));
                Assert.Empty(ad.GetAttributeValues("description", dn));
            }
            finally { ad.DeleteObject(dn); }
        }

        [Fact]
        public void ObjectsAreCreatedCopiedMovedAndDeleted()
        {
            var dn = ad.CreateObject("NEW-PC", objectClass.Computer, "OU=Berlin," + Workstations,
                new Hashtable { { "sAMAccountName", "NEW-PC$" }, { "netbootGuid", "00000000-0000-0000-0000-001122334455" } });
            // The returned DN is CN= plus the name, followed by the parent's DN.
            Assert.Equal("CN=NEW-PC,OU=Berlin," + Workstations, dn);
            // Creating a name that already exists under the same parent returns an empty string,
            // and so do an empty name and an empty parent.
            Assert.Equal("", ad.CreateObject("NEW-PC", objectClass.Computer, "OU=Berlin," + Workstations));
            Assert.Equal("", ad.CreateObject("", objectClass.Computer, Workstations));
            Assert.Equal("", ad.CreateObject("X", objectClass.Computer, ""));
            Assert.Equal("00000000-0000-0000-0000-001122334455", ad.GetAttributeValue("netbootGuid", dn));

            // After a move the old DN no longer exists, so dn is rebuilt by hand from the CN and
            // the target OU.
            Assert.True(ad.MoveObject(dn, "OU=Hamburg," + Workstations));
            Assert.False(Controller.Exists(dn));
            dn = "CN=NEW-PC,OU=Hamburg," + Workstations;
            Assert.True(Controller.Exists(dn));
            // Moving to an empty target or to an OU that does not exist returns false.
            Assert.False(ad.MoveObject(dn, ""));
            Assert.False(ad.MoveObject(dn, "OU=Nowhere," + Domain));

            // Without a new name the copy gets a generated cn: here "TEMPLATE-PC" yields
            // "TEMPLATE-P-" plus four upper-case letters or digits, and the class and description
            // are carried over.
            var copy = ad.CopyObject("CN=TEMPLATE-PC," + Workstations);
            Assert.Matches("^TEMPLATE-P-[A-Z0-9]{4}$", copy.Properties["cn"].Value.ToString());
            Assert.Equal("computer", copy.SchemaClassName);
            Assert.Equal("Template for new computers", copy.Properties["description"].Value);
            Assert.True(ad.DeleteObject(copy.Properties["distinguishedName"].Value.ToString()));

            // The list names the attributes to copy, and description is not in it, so the named
            // copy has no description.
            var named = ad.CopyObject("CN=TEMPLATE-PC," + Workstations, "COPY-PC", "OU=Hamburg," + Workstations, new List<string> { "userAccountControl" });
            Assert.Equal("CN=COPY-PC,OU=Hamburg," + Workstations, named.Properties["distinguishedName"].Value);
            Assert.False(named.Properties.Contains("description"));

            // The Hamburg OU still holds the moved and copied computers, so a plain delete of it
            // returns false.
            Assert.False(ad.DeleteObject("OU=Hamburg," + Workstations));
            Assert.True(ad.DeleteObject(dn));
            Assert.True(ad.DeleteObject("CN=COPY-PC,OU=Hamburg," + Workstations));
            Assert.False(ad.DeleteObject(""));
        }

        [Fact]
        public void DeleteWithChildrenRemovesTheTree()
        {
            var dn = ad.CreateObject("TREE-PC", objectClass.Computer, Workstations);
            // Passing the computer's DN as the parent makes the new object its child.
            var child = ad.CreateObject("CHILD", objectClass.Computer, dn);
            Assert.Equal("CN=CHILD," + dn, child);
            // A plain delete refuses an object that has children; passing true removes the child
            // and the parent together.
            Assert.False(ad.DeleteObject(dn));
            Assert.True(ad.DeleteObject(dn, true));
            Assert.False(Controller.Exists(child));
            Assert.False(Controller.Exists(dn));
        }

        [Fact]
        public void OUsAreListedByLevels()
        {
            // Without arguments only the top-level OUs are listed, and each one has empty
            // ChildOUs.
            var top = ad.GetOUs();
            Assert.Equal(new[] { "Domain Controllers", "Servers", "Workstations" }, top.Select(o => o.Name).OrderBy(n => n));
            Assert.All(top, o => Assert.Empty(o.ChildOUs));
            var withChildren = ad.GetOUs(1).Single(o => o.Name == "Workstations");
            Assert.Equal(Workstations, withChildren.Path);
            Assert.Equal(new[] { "Berlin", "Hamburg" }, withChildren.ChildOUs.Select(o => o.Name).OrderBy(n => n));
            // The parent may be given as a bare OU name or as a full DN, and both list the same
            // children.
            Assert.Equal(new[] { "Berlin", "Hamburg" }, ad.GetOUs("Workstations").Select(o => o.Name).OrderBy(n => n));
            Assert.Equal(new[] { "Berlin", "Hamburg" }, ad.GetOUs(Workstations).Select(o => o.Name).OrderBy(n => n));
            // Without a domain the controller takes the current domain's DNS name.
            Assert.Equal(new[] { "Berlin", "Hamburg" }, new Controller().GetOUs("Workstations").Select(o => o.Name).OrderBy(n => n));
        }

        [Fact]
        public void GroupMembersAndMemberships()
        {
            const string Deployed = "CN=Deployed Computers,CN=Users," + Domain;
            Assert.Equal(new[] { Jane }, ad.GetGroupMembers(Admins));
            Assert.Equal(new[] { Admins }, ad.GetGroupMemberships(Jane));
            Assert.True(ad.AddGroupMember(Deployed, Pc001));
            Assert.True(ad.AddGroupMember(Deployed, Jane));
            // Members come back in the order they were added.
            Assert.Equal(new[] { Pc001, Jane }, ad.GetGroupMembers(Deployed));
            Assert.Equal(new[] { Deployed }, ad.GetGroupMemberships(Pc001));
            Assert.True(ad.RemoveGroupMember(Deployed, Pc001));
            Assert.True(ad.RemoveGroupMember(Deployed, Jane));
            Assert.Empty(ad.GetGroupMembers(Deployed));
            Assert.Empty(ad.GetGroupMemberships(Pc001));
            // Empty DNs make adding and removing return false, and listing the members of an empty
            // DN gives an empty result.
            Assert.False(ad.AddGroupMember(Deployed, ""));
            Assert.False(ad.RemoveGroupMember("", Jane));
            Assert.Empty(ad.GetGroupMembers(""));
        }

        [Fact]
        public void SitesSubnetsAndSiteOfAnAddress()
        {
            var sites = ad.GetSites();
            var branch = sites.Single(s => s.Name == "Branch");
            Assert.Equal("Hamburg", branch.Location);
            // Sorting makes the check independent of the order in which the site's subnets come
            // back.
            Assert.Equal(new[] { "10.1.2.0/24", "192.168.10.0/24" }, branch.Subnets.OrderBy(s => s));
            Assert.Equal(new[] { "dc2.branch.selravik.test" }, branch.DomainControllers);
            Assert.Equal(new[] { "branch.selravik.test" }, branch.Domains);
            // Only the default site has a bridgehead server; Branch's list is empty, not null.
            Assert.Equal(new[] { "dc1.selravik.test" }, sites.Single(s => s.Name == "Default-First-Site-Name").BridgeheadServers);
            Assert.Empty(branch.BridgeheadServers);

            Assert.Equal(new[] { "Branch", "Default-First-Site-Name" }, ad.GetSiteNames().OrderBy(s => s));
            Assert.Equal("Berlin", ad.GetSiteInfos().Single(s => s.Name == "Default-First-Site-Name").Location);

            Assert.Equal("Branch", ad.GetSite("10.1.2.7"));
            Assert.Equal("Default-First-Site-Name", ad.GetSite("10.1.9.9"));
            // An address in no known subnet, the loopback address and an IPv6 link-local address
            // all give an empty string.
            Assert.Equal("", ad.GetSite("10.9.9.9"));
            Assert.Equal("", ad.GetSite("127.0.0.1"));
            Assert.Equal("", ad.GetSite("fe80::1"));
            Assert.Equal("dc2.branch.selravik.test", ad.GetDCForSiteCode("Branch"));
            Assert.Equal("", ad.GetDCForSiteCode("Nowhere"));
        }

        [Fact]
        public void DomainsAndForest()
        {
            var domains = ad.GetDomains();
            var root = domains.Single(d => d.Name == "selravik.test");
            // The forest root has no parent, which reads as null rather than as an empty string.
            Assert.Null(root.Parent);
            Assert.Equal(new[] { "branch.selravik.test" }, root.Children);
            Assert.Equal(new[] { "dc1.selravik.test" }, root.DomainControllers);
            Assert.Equal("Windows2012R2Domain", root.DomainMode);
            Assert.Equal("dc1.selravik.test", root.PdcRoleOwner);
            Assert.Equal("dc1.selravik.test", root.RidRoleOwner);
            var child = domains.Single(d => d.Name == "branch.selravik.test");
            Assert.Equal("selravik.test", child.Parent);
            Assert.Equal("selravik.test", child.Forest);
            Assert.Equal("dc2.branch.selravik.test", child.InfrastructureRoleOwner);

            var forest = ad.GetForest();
            Assert.Equal("selravik.test", forest.Name);
            Assert.Equal("selravik.test", forest.RootDomain);
            Assert.Equal("dc1.selravik.test", forest.SchemaRoleOwner);
            Assert.Equal(new[] { "branch.selravik.test", "selravik.test" }, forest.Domains.OrderBy(d => d));
            // A controller built without arguments reports the current domain.
            Assert.Equal("selravik.test", new Controller().GetCurrentDomain().Name);
        }

        [Fact]
        public void SccmSitesPublishedInTheDirectory()
        {
            Assert.Equal("LAB", ad.GetSCCMSiteCode("10.2.0.5"));
            // The same address carries one site code and a different assigned site code.
            Assert.Equal("CEN", ad.GetSCCMAssignedSiteCode("10.2.0.5"));
            // Addresses in 10.4 and 172.16 map to LAB as well, so LAB's published boundaries cover
            // more than one range.
            Assert.Equal("LAB", ad.GetSCCMSiteCode("10.4.5.77"));
            Assert.Equal("LAB", ad.GetSCCMSiteCode("172.16.5.1"));
            Assert.Equal("BR1", ad.GetSCCMSiteCode("192.168.10.5"));
            Assert.Equal("", ad.GetSCCMSiteCode("10.9.9.9"));
            Assert.Equal("", ad.GetSCCMSiteCode("127.0.0.1"));
            Assert.Equal("sccm01.selravik.test", ad.GetSCCMSiteServer("LAB"));
            // A site code with no published server, or an empty code, gives an empty string.
            Assert.Equal("", ad.GetSCCMSiteServer("BR1"));
            Assert.Equal("", ad.GetSCCMSiteServer(""));
            Assert.Equal(new[] { "sccm01.selravik.test" }, ad.GetSCCMServerLocatorPoints());
        }

        [Fact]
        public void WellKnownObjects()
        {
            // An empty second argument means the controller's own domain.
            Assert.Equal("CN=Computers," + Domain, ad.GetWellKnownObject(WKOType.Computers, ""));
            // Given a domain's DN, the container is looked up in that domain; for
            // DomainControllers it is an OU.
            Assert.Equal("OU=Domain Controllers,DC=branch," + Domain, ad.GetWellKnownObject(WKOType.DomainControllers, "DC=branch," + Domain));
            // A value outside the WKOType enum gives an empty string.
            Assert.Equal("", ad.GetWellKnownObject((WKOType)99, ""));
            Assert.Equal("CN=Computers," + Domain, new Controller().GetWellKnownObject(WKOType.Computers, ""));
        }
    }
}
