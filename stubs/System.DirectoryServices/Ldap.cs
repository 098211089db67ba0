// Stands in for the .NET Framework's System.DirectoryServices (ADSI against Active Directory), which
// Mono lacks in a usable form: same types and member signatures as net48's for the members the
// project calls, doing LDAP through Mono's Novell.Directory.Ldap against the directory server named
// by the setting LdapServer (host:port; slapd with the AD-like schema of stubs/slapd). Paths without
// a server, and paths naming a server without a port (a domain controller's DNS name), go to that
// server: it serves the whole forest. Entries bound without a user name use the settings LdapUser
// and LdapPassword, as a program would use its own account. Settings come from the program's
// appSettings, else from environment variables of the same names.
// Like AD, each entry shows distinguishedName, name and objectGUID (from slapd's entryDN and
// entryUUID), and the class of SchemaClassName is its structural object class.
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Novell.Directory.Ldap;

namespace System.DirectoryServices
{
    internal static class Ldap
    {
        internal static readonly string[] Attributes = { "*", "structuralObjectClass", "entryUUID", "memberOf" };
        static readonly HashSet<string> Binary = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "objectGUID", "netbootGUID", "objectSid" };

        internal static string Setting(string name)
        {
            return ConfigurationManager.AppSettings[name] ?? Environment.GetEnvironmentVariable(name);
        }

        /// <summary>Splits an ADsPath into its server (null when none) and the rest (a DN, rootDSE, &lt;GUID=..&gt; or &lt;WKGUID=..&gt;).</summary>
        internal static void Split(string path, out string server, out string dn)
        {
            if (path == null || !path.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase))
                throw new DirectoryServicesCOMException("Unknown error (0x80005000): not an LDAP path: " + path);
            var rest = path.Substring(7);
            var slash = rest.IndexOf('/');
            server = null;
            if (slash >= 0 && rest.Substring(0, slash).IndexOf('=') < 0) { server = rest.Substring(0, slash); rest = rest.Substring(slash + 1); }
            else if (rest.IndexOf('=') < 0 && !rest.Equals("rootDSE", StringComparison.OrdinalIgnoreCase) && rest.Length > 0) { server = rest; rest = ""; }
            dn = rest;
        }

        /// <summary>Runs an operation on a connection bound as the user, kept open for later calls.</summary>
        internal static T Run<T>(string server, string user, string password, Func<LdapConnection, T> op)
        {
            var target = server != null && server.Contains(":") ? server : Setting("LdapServer");
            if (string.IsNullOrEmpty(target)) throw new DirectoryServicesCOMException("The setting LdapServer (host:port) names no directory server.");
            if (string.IsNullOrEmpty(user)) { user = Setting("LdapUser"); password = Setting("LdapPassword"); }
            var key = target + "\n" + user + "\n" + password;
            lock (Connections)
            {
                for (var attempt = 0; ; attempt++)
                {
                    try
                    {
                        if (!Connections.TryGetValue(key, out var conn) || !conn.Connected)
                        {
                            conn = new LdapConnection();
                            var colon = target.LastIndexOf(':');
                            conn.Connect(target.Substring(0, colon), int.Parse(target.Substring(colon + 1)));
                            conn.Bind(3, user ?? "", password ?? "");
                            Connections[key] = conn;
                        }
                        return op(conn);
                    }
                    catch (LdapException ex) when (attempt == 0 && (ex.ResultCode == LdapException.SERVER_DOWN || ex.ResultCode == LdapException.CONNECT_ERROR) && Connections.Remove(key))
                    {
                        // a kept connection the server has dropped: connect anew once
                    }
                    catch (LdapException ex)
                    {
                        throw new DirectoryServicesCOMException(ex.ResultCode == LdapException.NO_SUCH_OBJECT ? "There is no such object on the server." : ex.LdapErrorMessage ?? ex.Message, ex.ResultCode);
                    }
                }
            }
        }

        static readonly Dictionary<string, LdapConnection> Connections = new Dictionary<string, LdapConnection>();

        internal static List<LdapEntry> Search(LdapConnection conn, string baseDn, int scope, string filter, string[] attrs)
        {
            var result = new List<LdapEntry>();
            var cons = conn.SearchConstraints; cons.MaxResults = 0;
            var found = conn.Search(baseDn, scope, Filter(filter), attrs, false, cons);
            while (found.hasMore())
            {
                try { result.Add(found.next()); }
                catch (LdapReferralException) { }
            }
            return result;
        }

        /// <summary>AD's names in a filter as slapd knows them: distinguishedName is entryDN, an objectGUID octet string is an entryUUID.</summary>
        internal static string Filter(string filter)
        {
            if (string.IsNullOrEmpty(filter)) return "(objectClass=*)";
            if (!filter.StartsWith("(")) filter = "(" + filter + ")";
            filter = Regex.Replace(filter, @"\(distinguishedName=", "(entryDN=", RegexOptions.IgnoreCase);
            return Regex.Replace(filter, @"\(objectGUID=((?:\\[0-9a-fA-F]{2}){16})\)", m =>
                "(entryUUID=" + new Guid(m.Groups[1].Value.Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries).Select(h => Convert.ToByte(h, 16)).ToArray()) + ")", RegexOptions.IgnoreCase);
        }

        /// <summary>DNs as AD writes them: CN=, OU=, DC= in capitals.</summary>
        internal static string Pretty(string value)
        {
            return Regex.IsMatch(value, "^(cn|ou|dc)=", RegexOptions.IgnoreCase) ? Regex.Replace(value, "(^|,)(cn|ou|dc)=", m => m.Value.ToUpperInvariant(), RegexOptions.IgnoreCase) : value;
        }

        /// <summary>The attributes of an entry as AD shows them: name to values (strings, byte[] for binary ones).</summary>
        internal static Dictionary<string, List<object>> Values(LdapEntry entry)
        {
            var result = new Dictionary<string, List<object>>(StringComparer.OrdinalIgnoreCase);
            foreach (LdapAttribute attr in entry.getAttributeSet())
                result[attr.Name] = Binary.Contains(attr.Name)
                    ? attr.ByteValueArray.Select(v => (object)Bytes(v)).ToList()
                    : attr.StringValueArray.Select(v => (object)Pretty(v)).ToList();
            if (entry.DN.Length == 0) return result;
            result["distinguishedName"] = new List<object> { Pretty(entry.DN) };
            result["name"] = new List<object> { RdnValue(entry.DN) };
            if (result.TryGetValue("entryUUID", out var uuid)) result["objectGUID"] = new List<object> { new Guid((string)uuid[0]).ToByteArray() };
            return result;
        }

        internal static string Rdn(string dn)
        {
            for (int i = 0; i < dn.Length; i++)
            {
                if (dn[i] == '\\') i++;
                else if (dn[i] == ',') return dn.Substring(0, i);
            }
            return dn;
        }

        internal static string ParentDn(string dn)
        {
            var rdn = Rdn(dn);
            return rdn.Length < dn.Length ? dn.Substring(rdn.Length + 1) : "";
        }

        internal static string RdnValue(string dn)
        {
            var rdn = Rdn(dn);
            return Regex.Replace(rdn.Substring(rdn.IndexOf('=') + 1), @"\\([0-9A-Fa-f]{2}|.)", m => m.Groups[1].Length == 2 ? ((char)Convert.ToByte(m.Groups[1].Value, 16)).ToString() : m.Groups[1].Value);
        }

        static byte[] Bytes(sbyte[] v) => Bytes<byte>(v);

        static T[] Bytes<T>(Array v)
        {
            var result = new T[v.Length];
            Buffer.BlockCopy(v, 0, result, 0, v.Length);
            return result;
        }

        internal static LdapAttribute Attribute(string name, IEnumerable<object> values)
        {
            var attr = new LdapAttribute(name);
            foreach (var v in values)
            {
                if (v is byte[] bytes) attr.addValue(Bytes<sbyte>(bytes));
                else attr.addValue(v is bool b ? (b ? "TRUE" : "FALSE") : Convert.ToString(v));
            }
            return attr;
        }
    }

    /// <summary>An error the directory answered with, as ADSI raises it.</summary>
    public class DirectoryServicesCOMException : COMException
    {
        public DirectoryServicesCOMException(string message) : base(message) { }
        internal DirectoryServicesCOMException(string message, int ldapError) : base(message) { ExtendedError = ldapError; }
        public int ExtendedError { get; }
    }
}
