using System;
using System.Collections;
using SelraVik.AD;

namespace SelraVik.AD.Example
{
    /// <summary>
    /// Lists the OUs and sites of a domain, then creates a computer in an OU, moves it to another,
    /// adds it to a group, reads an attribute and deletes it.
    /// Arguments: domain DN, user DN, password (the stand-in directory's by default).
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            var domain = args.Length > 0 ? args[0] : "DC=selravik,DC=test";
            var ad = new Controller(domain, args.Length > 1 ? args[1] : "CN=Administrator,CN=Users," + domain, args.Length > 2 ? args[2] : "Passw0rd!");

            foreach (var ou in ad.GetOUs("", 1))
            {
                Console.WriteLine("OU {0}", ou.Path);
                foreach (var child in ou.ChildOUs) Console.WriteLine("  OU {0}", child.Path);
            }
            foreach (var site in ad.GetSites())
                Console.WriteLine("site {0} ({1}): subnets {2}; servers {3}", site.Name, site.Location, string.Join(", ", site.Subnets), string.Join(", ", site.DomainControllers));

            var dn = ad.CreateObject("EXAMPLE-PC", objectClass.Computer, "OU=Berlin,OU=Workstations," + domain,
                new Hashtable { { "sAMAccountName", "EXAMPLE-PC$" }, { "description", "Created by the example" } });
            Console.WriteLine("created {0}", dn);
            if (string.IsNullOrEmpty(dn)) return 1;

            Console.WriteLine("moved: {0}", ad.MoveObject(dn, "OU=Hamburg,OU=Workstations," + domain));
            dn = ad.GetObjectDistinguishedName(objectClass.Computer, "EXAMPLE-PC");
            Console.WriteLine("now at {0}", dn);
            Console.WriteLine("added to group: {0}", ad.AddGroupMember("CN=Deployed Computers,CN=Users," + domain, dn));
            Console.WriteLine("member of: {0}", string.Join("; ", ad.GetGroupMemberships(dn)));
            Console.WriteLine("description: {0}", ad.GetAttributeValue("description", dn));
            Console.WriteLine("deleted: {0}", ad.DeleteObject(dn));
            return 0;
        }
    }
}
