// Stands in for the SCCM SMS Provider's WMI methods: each method the project calls does its plain effect on
// the in-process repository (Repository.cs) and answers ReturnValue and its out parameters.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml.Linq;

namespace System.Management
{
    /// <summary>
    /// Registered method bodies carry out WMI provider methods against the in-memory namespace,
    /// writing results into the call's Out bag. SmsCall bundles the namespace, class name, target
    /// instance, input and output bags, and offers typed readers for inputs. Missing inputs read as
    /// null, false, 0 or an empty list, and a single value is read as a one-item list. The static
    /// constructor fills a case-insensitive table keyed "Class.Method". Find then walks from the
    /// called class up through Super, so a body defined on a base class also serves its subclasses.
    /// OnCreate and OnDelete fill defaults and clean up related rows when instances are written or
    /// deleted. Collection rule methods re-evaluate membership straight away by rebuilding
    /// SMS_FullCollectionMembership rows, and schedule strings are packed into and out of
    /// 16-hex-digit tokens.
    /// </summary>
    internal sealed class SmsCall
    {
        public WmiNamespace Ns;
        public string ClassName;
        public WmiBag Target, In, Out;
        public ManagementScope Scope;

        public object Arg(string name) { return In.Get(name); }
        public string Str(string name) { return Convert.ToString(In.Get(name), CultureInfo.InvariantCulture); }
        public bool Flag(string name) { var v = In.Get(name); return v != null && Convert.ToBoolean(v, CultureInfo.InvariantCulture); }
        public uint Num(string name) { var v = In.Get(name); return v == null ? 0u : Convert.ToUInt32(v, CultureInfo.InvariantCulture); }
        public IEnumerable<object> List(string name) { var v = In.Get(name); return v == null ? new object[0] : v is Array ? ((Array)v).Cast<object>() : new[] { v }; }
        public string Site { get { return Ns.SiteCode; } }
    }

    internal sealed class SmsMethod
    {
        public string[] InParams;
        public Action<SmsCall> Body;
    }

    internal static class SmsMethods
    {
        static readonly Dictionary<string, SmsMethod> Methods = new Dictionary<string, SmsMethod>(StringComparer.OrdinalIgnoreCase);
        static void Def(string cls, string method, string inParams, Action<SmsCall> body)
        {
            Methods[cls + "." + method] = new SmsMethod { InParams = inParams.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries), Body = body };
        }

        public static SmsMethod Find(string className, string method)
        {
            for (var c = className; c != null; c = WmiRepository.Class(c) == null ? null : WmiRepository.Class(c).Super)
            {
                SmsMethod m;
                if (Methods.TryGetValue(c + "." + method, out m)) return m;
            }
            throw WmiRepository.Error(ManagementStatus.InvalidMethod, "Method " + method + " not found on " + className);
        }

        static string Now { get { return ManagementDateTimeConverter.ToDmtfDateTime(DateTime.Now); } }
        static string S(object v) { return Convert.ToString(v, CultureInfo.InvariantCulture); }
        static ManagementException Fail(string text, string op) { return WmiRepository.Error(ManagementStatus.NotFound, text, op); }
        static WmiBag One(WmiNamespace ns, string cls, string prop, object value)
        {
            return ns.Instances(cls).FirstOrDefault(b => Wql.Compare(b.Get(prop), value) == 0);
        }
        static WmiBag Add(WmiNamespace ns, string cls, params object[] nameValues)
        {
            var b = ns.NewInstance(cls);
            for (int i = 0; i < nameValues.Length; i += 2) b.Set((string)nameValues[i], nameValues[i + 1]);
            ns.Put(b);
            return b;
        }
        static ManagementBaseObject Embedded(string cls, params object[] nameValues)
        {
            var b = new WmiBag(cls);
            for (int i = 0; i < nameValues.Length; i += 2) b.Set((string)nameValues[i], nameValues[i + 1]);
            return new ManagementBaseObject(b);
        }

        // ---- collections: rules, members and sub-collections ----

        static WmiBag Collection(WmiNamespace ns, string id, string op)
        {
            var c = One(ns, "SMS_Collection", "CollectionID", id);
            if (c == null) throw Fail("Collection " + id + " not found", op);
            return c;
        }
        static List<ManagementBaseObject> Rules(WmiBag coll) { var r = coll.Get("CollectionRules") as Array; return r == null ? new List<ManagementBaseObject>() : r.Cast<ManagementBaseObject>().ToList(); }

        /// <summary>Members follow the rules: direct rules name a resource, query rules select ResourceIDs.</summary>
        static void Evaluate(WmiNamespace ns, WmiBag coll)
        {
            var id = S(coll.Get("CollectionID"));
            var members = new List<uint>();
            foreach (var rule in Rules(coll))
            {
                if (WmiRepository.IsA(rule.Bag.ClassName, "SMS_CollectionRuleDirect")) members.Add(Convert.ToUInt32(rule.Bag.Get("ResourceID")));
                else
                {
                    var q = Wql.Parse(S(rule.Bag.Get("QueryExpression")));
                    members.AddRange(q.Run(ns).Select(b => b.Get("ResourceID")).Where(v => v != null).Select(v => Convert.ToUInt32(v)));
                }
            }
            SetMembers(ns, coll, id, members.Distinct().ToList());
        }
        static void SetMembers(WmiNamespace ns, WmiBag coll, string id, List<uint> members)
        {
            var old = ns.Instances("SMS_FullCollectionMembership").Where(m => Wql.Compare(m.Get("CollectionID"), id) == 0).ToList();
            foreach (var m in old.Where(m => !members.Contains(Convert.ToUInt32(m.Get("ResourceID"))))) ns.Remove(m);
            var direct = Rules(coll).Where(r => WmiRepository.IsA(r.Bag.ClassName, "SMS_CollectionRuleDirect")).Select(r => Convert.ToUInt32(r.Bag.Get("ResourceID"))).ToList();
            foreach (var rid in members.Where(r => !old.Any(m => Convert.ToUInt32(m.Get("ResourceID")) == r)))
            {
                var res = One(ns, "SMS_Resource", "ResourceID", rid);
                if (res == null) continue;
                Add(ns, "SMS_FullCollectionMembership", "CollectionID", id, "ResourceID", rid, "Name", res.Get("Name"),
                    "Domain", res.Get("ResourceDomainORWorkgroup"), "SiteCode", ns.SiteCode, "ResourceType", res.Get("ResourceType"),
                    "IsClient", Convert.ToUInt32(res.Get("Client") ?? 0u) == 1, "IsDirect", direct.Contains(rid), "SMSID", res.Get("SMSUniqueIdentifier"));
            }
            coll.Set("MemberCount", (uint)ns.Instances("SMS_FullCollectionMembership").Count(m => Wql.Compare(m.Get("CollectionID"), id) == 0));
            coll.Set("LastMemberChangeTime", Now);
            coll.Set("LastRefreshTime", Now);
        }
        static List<string> SubCollections(WmiNamespace ns, string id)
        {
            var result = new List<string>();
            var todo = new Queue<string>(new[] { id });
            while (todo.Count > 0)
            {
                var p = todo.Dequeue();
                foreach (var l in ns.Instances("SMS_CollectToSubCollect").Where(l => Wql.Compare(l.Get("parentCollectionID"), p) == 0))
                {
                    var s = S(l.Get("subCollectionID"));
                    if (!result.Contains(s, StringComparer.OrdinalIgnoreCase) && !string.Equals(s, id, StringComparison.OrdinalIgnoreCase)) { result.Add(s); todo.Enqueue(s); }
                }
            }
            return result;
        }
        static IEnumerable<string> MemberIDs(WmiNamespace ns, string id)
        {
            return ns.Instances("SMS_FullCollectionMembership").Where(m => Wql.Compare(m.Get("CollectionID"), id) == 0).Select(m => S(m.Get("ResourceID")));
        }

        static uint AddRule(SmsCall c, ManagementBaseObject rule)
        {
            if (rule == null) throw WmiRepository.Error(ManagementStatus.InvalidParameter, "No collection rule", "AddMembershipRule");
            var r = (ManagementBaseObject)WmiRepository.DeepCopy(rule);
            uint queryId = 0;
            if (WmiRepository.IsA(r.Bag.ClassName, "SMS_CollectionRuleQuery"))
            {
                try { Wql.Parse(S(r.Bag.Get("QueryExpression"))); }
                catch (ManagementException) { throw WmiRepository.Error(ManagementStatus.InvalidQuery, "Invalid query expression: " + S(r.Bag.Get("QueryExpression")), "AddMembershipRule"); }
                queryId = (uint)(Rules(c.Target).Where(x => x.Bag.Get("QueryID") != null).Select(x => Convert.ToUInt32(x.Bag.Get("QueryID"))).DefaultIfEmpty(0u).Max() + 1);
                r.Bag.Set("QueryID", queryId);
            }
            else if (WmiRepository.IsA(r.Bag.ClassName, "SMS_CollectionRuleDirect"))
            {
                var rid = r.Bag.Get("ResourceID");
                var res = rid == null ? null : One(c.Ns, "SMS_Resource", "ResourceID", rid);
                if (res == null) throw WmiRepository.Error(ManagementStatus.InvalidParameter, "Resource " + S(rid) + " not found", "AddMembershipRule");
                if (r.Bag.Get("ResourceClassName") == null) r.Bag.Set("ResourceClassName", res.ClassName);
                if (r.Bag.Get("RuleName") == null) r.Bag.Set("RuleName", res.Get("Name"));
                if (Rules(c.Target).Any(x => WmiRepository.IsA(x.Bag.ClassName, "SMS_CollectionRuleDirect") && Wql.Compare(x.Bag.Get("ResourceID"), rid) == 0)) return 0;
            }
            else throw WmiRepository.Error(ManagementStatus.InvalidParameter, "Not a collection rule: " + r.Bag.ClassName, "AddMembershipRule");
            var rules = Rules(c.Target); rules.Add(r);
            c.Target.Set("CollectionRules", rules.ToArray());
            return queryId;
        }
        static void DeleteRule(SmsCall c, ManagementBaseObject rule)
        {
            var rules = Rules(c.Target);
            var direct = WmiRepository.IsA(rule.Bag.ClassName, "SMS_CollectionRuleDirect");
            var key = direct ? "ResourceID" : "QueryID";
            var hit = rules.FirstOrDefault(x => WmiRepository.IsA(x.Bag.ClassName, rule.Bag.ClassName) && Wql.Compare(x.Bag.Get(key), rule.Bag.Get(key)) == 0);
            if (hit == null) throw WmiRepository.Error(ManagementStatus.NotFound, "Rule not found in collection " + S(c.Target.Get("CollectionID")), "DeleteMembershipRule");
            rules.Remove(hit);
            c.Target.Set("CollectionRules", rules.ToArray());
        }
        static IEnumerable<WmiBag> Systems(SmsCall c, string param)
        {
            var ids = c.List(param).Select(S).ToList();
            return c.Ns.Instances("SMS_R_System").Where(s => ids.Contains(S(s.Get("ResourceID"))));
        }
        static void ClearPxe(WmiNamespace ns, IEnumerable<string> resourceIds)
        {
            var ids = resourceIds.ToList();
            foreach (var a in ns.Instances("SMS_LastPXEAdvertisement").Where(a => ids.Contains(S(a.Get("ResourceID"))))) ns.Remove(a);
        }

        // ---- schedule tokens: the 16-hex-digit interval strings ----

        static string WriteToken(WmiBag t)
        {
            var start = ManagementDateTimeConverter.ToDateTime(S(t.Get("StartTime")));
            if (!Convert.ToBoolean(t.Get("IsGMT") ?? false)) { } else start = start.ToUniversalTime();
            ulong hi = ((ulong)start.Minute << 26) | ((ulong)start.Hour << 21) | ((ulong)start.Day << 16) | ((ulong)start.Month << 12) | ((ulong)(start.Year - 1970) << 6)
                       | (Convert.ToUInt64(t.Get("MinuteDuration") ?? 0u) & 0x3F);
            ulong lo = ((Convert.ToUInt64(t.Get("HourDuration") ?? 0u) & 0x1F) << 27) | ((Convert.ToUInt64(t.Get("DayDuration") ?? 0u) & 0x1F) << 22);
            switch (t.ClassName)
            {
                case "SMS_ST_NonRecurring": lo |= 1UL << 19; break;
                case "SMS_ST_RecurInterval": lo |= 2UL << 19 | (Convert.ToUInt64(t.Get("MinuteSpan") ?? 0u) & 0x3F) << 13 | (Convert.ToUInt64(t.Get("HourSpan") ?? 0u) & 0x1F) << 8 | (Convert.ToUInt64(t.Get("DaySpan") ?? 0u) & 0x1F) << 3; break;
                case "SMS_ST_RecurWeekly": lo |= 3UL << 19 | (((Convert.ToUInt64(t.Get("Day") ?? 0u) + 1) & 0x7) << 16) | ((Convert.ToUInt64(t.Get("ForNumberOfWeeks") ?? 1u) & 0x7) << 13); break;
                default: throw WmiRepository.Error(ManagementStatus.InvalidParameter, "Unsupported schedule token " + t.ClassName, "WriteToString");
            }
            if (Convert.ToBoolean(t.Get("IsGMT") ?? false)) lo |= 1;
            return ((hi << 32) | lo).ToString("X16");
        }
        static ManagementBaseObject ReadToken(string s)
        {
            ulong v;
            if (s == null || s.Length != 16 || !ulong.TryParse(s, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out v)) throw WmiRepository.Error(ManagementStatus.InvalidParameter, "Invalid schedule string " + s, "ReadFromString");
            uint hi = (uint)(v >> 32), lo = (uint)v;
            var gmt = (lo & 1) == 1;
            var start = new DateTime((int)((hi >> 6) & 0x3F) + 1970, (int)((hi >> 12) & 0xF), (int)((hi >> 16) & 0x1F), (int)((hi >> 21) & 0x1F), (int)((hi >> 26) & 0x3F), 0, gmt ? DateTimeKind.Utc : DateTimeKind.Local);
            var common = new object[] { "StartTime", start, "IsGMT", gmt, "MinuteDuration", hi & 0x3F, "HourDuration", (lo >> 27) & 0x1F, "DayDuration", (lo >> 22) & 0x1F };
            switch ((lo >> 19) & 0x7)
            {
                case 1: return Embedded("SMS_ST_NonRecurring", common);
                case 2: return Embedded("SMS_ST_RecurInterval", common.Concat(new object[] { "MinuteSpan", (lo >> 13) & 0x3F, "HourSpan", (lo >> 8) & 0x1F, "DaySpan", (lo >> 3) & 0x1F }).ToArray());
                case 3: return Embedded("SMS_ST_RecurWeekly", common.Concat(new object[] { "Day", ((lo >> 16) & 0x7) - 1, "ForNumberOfWeeks", (lo >> 13) & 0x7 }).ToArray());
            }
            throw WmiRepository.Error(ManagementStatus.InvalidParameter, "Unsupported schedule type in " + s, "ReadFromString");
        }

        static ManagementBaseObject Step(XElement e)
        {
            var group = e.Name.LocalName == "group";
            var items = new List<object> { "Name", (string)e.Attribute("name"), "Description", (string)e.Attribute("description"),
                "Enabled", (string)e.Attribute("disable") != "true", "ContinueOnError", (string)e.Attribute("continueOnError") == "true" };
            if (group) items.AddRange(new object[] { "Steps", e.Elements().Where(x => x.Name.LocalName == "step" || x.Name.LocalName == "group").Select(Step).ToArray() });
            else items.AddRange(new object[] { "Action", (string)e.Element("action"), "SupportedEnvironment", (string)e.Attribute("runIn") });
            return Embedded(group ? "SMS_TaskSequence_Group" : "SMS_TaskSequence_Action", items.ToArray());
        }

        static void StatusMessage(SmsCall c, uint severity, string module, uint messageId)
        {
            var b = Add(c.Ns, "SMS_StatusMessage", "InsString1", c.Arg("MessageText"), "Severity", severity, "MessageType", c.Num("MessageType"), "MessageID", messageId, "ModuleName", module,
                "Component", module, "MachineName", c.Ns.Server, "SiteCode", string.IsNullOrEmpty(c.Str("TopLevelSiteCode")) ? c.Site : c.Str("TopLevelSiteCode"),
                "Time", c.Arg("Time") ?? Now, "Win32Error", c.Num("Win32Error"), "ProcessID", c.Num("ProcessID"), "ThreadID", c.Num("ThreadId"));
            var ids = c.List("AttrIDs").ToList(); var values = c.List("AttrValues").ToList();
            for (int i = 0; i < ids.Count && i < values.Count; i++)
                Add(c.Ns, "SMS_StatMsgAttributes", "RecordID", b.Get("RecordID"), "AttributeID", ids[i], "AttributeValue", values[i]);
        }
        static void DeleteStatus(WmiNamespace ns, IEnumerable<WmiBag> messages)
        {
            foreach (var m in messages.ToList())
            {
                foreach (var a in ns.Instances("SMS_StatMsgAttributes").Where(a => Wql.Compare(a.Get("RecordID"), m.Get("RecordID")) == 0)) ns.Remove(a);
                ns.Remove(m);
            }
        }

        /// <summary>What the provider fills in when an instance is first written.</summary>
        public static void OnCreate(WmiNamespace ns, WmiBag b)
        {
            if (WmiRepository.IsA(b.ClassName, "SMS_Collection"))
            {
                b.Set("MemberCount", 0u); b.Set("LastChangeTime", Now); b.Set("CurrentStatus", 1u);
                if (b.Get("CollectionRules") == null) b.Set("CollectionRules", new ManagementBaseObject[0]);
            }
            else if (WmiRepository.IsA(b.ClassName, "SMS_PackageBaseClass"))
            {
                b.Set("SourceVersion", 1u); b.Set("SourceDate", Now); b.Set("LastRefreshTime", Now); b.Set("StoredPkgVersion", 1u);
                if (b.Get("SourceSite") == null) b.Set("SourceSite", ns.SiteCode);
            }
            else if (WmiRepository.IsA(b.ClassName, "SMS_Program")) { if (b.Get("PackageID") != null && One(ns, "SMS_PackageBaseClass", "PackageID", b.Get("PackageID")) == null) throw Fail("Package " + S(b.Get("PackageID")) + " not found", "Put"); }
            else if (WmiRepository.IsA(b.ClassName, "SMS_DistributionPoint"))
            {
                var site = One(ns, "SMS_Site", "SiteCode", b.Get("SiteCode"));
                if (site != null) b.Set("SiteName", site.Get("SiteName"));
                var pkg = One(ns, "SMS_PackageBaseClass", "PackageID", b.Get("PackageID"));
                if (pkg == null) throw Fail("Package " + S(b.Get("PackageID")) + " not found", "Put");
                b.Set("SourceSite", pkg.Get("SourceSite")); b.Set("LastRefreshTime", Now); b.Set("Status", 0u);
            }
        }

        /// <summary>Deleting a collection also removes its memberships and its links to parent and sub-collections.</summary>
        public static void OnDelete(WmiNamespace ns, WmiBag b)
        {
            if (!WmiRepository.IsA(b.ClassName, "SMS_Collection")) return;
            var id = b.Get("CollectionID");
            foreach (var m in ns.Instances("SMS_FullCollectionMembership").Where(m => Wql.Compare(m.Get("CollectionID"), id) == 0)) ns.Remove(m);
            foreach (var l in ns.Instances("SMS_CollectToSubCollect").Where(l => Wql.Compare(l.Get("parentCollectionID"), id) == 0 || Wql.Compare(l.Get("subCollectionID"), id) == 0)) ns.Remove(l);
        }

        static SmsMethods()
        {
            // Site control file
            Def("SMS_SiteControlFile", "GetSessionHandle", "", c => c.Out.Set("SessionHandle", "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}"));
            // This stub only checks that the site exists and then does nothing further, whereas
            // the real provider's RefreshScf reloads its copy of that site's control file.
            Def("SMS_SiteControlFile", "RefreshScf", "SiteCode", c => { if (One(c.Ns, "SMS_Site", "SiteCode", c.Str("SiteCode")) == null) throw Fail("Site " + c.Str("SiteCode") + " not found", "RefreshScf"); });

            // Provider identification
            Def("SMS_Identification", "GetProviderVersion", "", c => { var s = One(c.Ns, "SMS_Site", "SiteCode", c.Site); c.Out.Set("VersionString", s == null ? null : s.Get("Version")); });
            Def("SMS_Identification", "GetCurrentUser", "", c => c.Out.Set("UserName", Environment.UserDomainName + "\\" + Environment.UserName));
            Def("SMS_Identification", "GetSiteID", "", c => { var i = c.Ns.Instances("SMS_Identification").FirstOrDefault(); c.Out.Set("SiteID", i == null ? null : i.Get("SiteID")); });

            // Status summarizers and messages
            Def("SMS_ComponentSummarizer", "DeleteStatistics", "", c => { foreach (var s in c.Ns.Instances("SMS_ComponentSummarizer")) { s.Set("Errors", 0u); s.Set("Warnings", 0u); s.Set("Infos", 0u); } });
            Def("SMS_StatusMessage", "DeleteByID", "RecordIDs", c => { var ids = c.List("RecordIDs").Select(S).ToList(); DeleteStatus(c.Ns, c.Ns.Instances("SMS_StatusMessage").Where(m => ids.Contains(S(m.Get("RecordID"))))); });
            Def("SMS_StatusMessage", "DeleteByQuery", "Query", c =>
            {
                var q = Wql.Parse(c.Str("Query"));
                if (!WmiRepository.IsA(q.From, "SMS_StatusMessage")) throw WmiRepository.Error(ManagementStatus.InvalidQuery, "Query must select status messages", "DeleteByQuery");
                DeleteStatus(c.Ns, q.Run(c.Ns));
            });
            const string raise = "MessageText,MessageType,Win32Error,ProcessID,ThreadId,Time,AttrIDs,AttrValues,TopLevelSiteCode";
            Def("SMS_StatusMessage", "RaiseInformationalStatusMsg", raise, c => StatusMessage(c, 0x40000000, "SMS Provider", 39997));
            Def("SMS_StatusMessage", "RaiseWarningStatusMsg", raise, c => StatusMessage(c, 0x80000000, "SMS Provider", 39998));
            Def("SMS_StatusMessage", "RaiseErrorStatusMsg", raise, c => StatusMessage(c, 0xC0000000, "SMS Provider", 39999));
            Def("SMS_StatusMessage", "RaiseRawStatusMsg", "ModuleName,MessageType,MessageID,Win32Error,ProcessID,ThreadId,Time,AttrIDs,AttrValues,TopLevelSiteCode",
                c => StatusMessage(c, 0x40000000, c.Str("ModuleName"), c.Num("MessageID")));

            // Resources
            Def("SMS_ResourceMap", "GetClassesWithData", "ResourceId,History", c =>
            {
                var rid = c.Num("ResourceId");
                var classes = c.Ns.Instances("SMS_Resource").Concat(c.Ns.Instances("SMS_G_System")).Where(b => Wql.Compare(b.Get("ResourceID"), rid) == 0)
                    .Select(b => b.ClassName).Where(n => c.Flag("History") || !n.EndsWith("_History", StringComparison.OrdinalIgnoreCase)).Distinct().ToArray();
                c.Out.Set("ClassNames", classes);
            });
            Def("SMS_ResourceMap", "Refresh", "", c => c.Out.Set("ReturnValue", true));
            Def("SMS_Site", "ImportMachineEntry", "NetbiosName,MACAddress,SMBIOSGUID,OverwriteExistingRecord", c =>
            {
                var mac = c.Str("MACAddress"); var guid = c.Str("SMBIOSGUID");
                var found = c.Ns.Instances("SMS_R_System").FirstOrDefault(s => (!string.IsNullOrEmpty(mac) && s.Get("MACAddresses") is Array && ((Array)s.Get("MACAddresses")).Cast<object>().Any(m => string.Equals(S(m), mac, StringComparison.OrdinalIgnoreCase)))
                                                                         || (!string.IsNullOrEmpty(guid) && string.Equals(S(s.Get("SMBIOSGUID")), guid, StringComparison.OrdinalIgnoreCase)));
                c.Out.Set("MachineExists", found != null);
                if (found != null && !c.Flag("OverwriteExistingRecord")) { c.Out.Set("ResourceID", found.Get("ResourceID")); c.Out.Set("SMSUniqueIdentifier", found.Get("SMSUniqueIdentifier")); return; }
                var b = found ?? c.Ns.NewInstance("SMS_R_System");
                b.Set("Name", c.Str("NetbiosName")); b.Set("NetbiosName", c.Str("NetbiosName"));
                b.Set("MACAddresses", string.IsNullOrEmpty(mac) ? new string[0] : new[] { mac }); b.Set("SMBIOSGUID", guid);
                if (found == null)
                {
                    b.Set("ResourceType", 5u); b.Set("Client", 0u); b.Set("Active", 0u); b.Set("Obsolete", 0u); b.Set("CreationDate", Now);
                    b.Set("SMSUniqueIdentifier", "GUID:" + Guid.NewGuid().ToString().ToUpperInvariant()); b.Set("SMSAssignedSites", new[] { c.Site });
                    c.Ns.Put(b);
                }
                c.Out.Set("ResourceID", b.Get("ResourceID")); c.Out.Set("SMSUniqueIdentifier", b.Get("SMSUniqueIdentifier"));
            });
            Def("SMS_Site", "GetClientInfo", "", c =>
            {
                var s = One(c.Ns, "SMS_Site", "SiteCode", c.Site);
                c.Out.Set("PublishedClientVersion", s == null ? null : s.Get("ClientVersion") ?? s.Get("Version"));
                c.Out.Set("AvailableClientVersion", s == null ? null : s.Get("ClientVersion") ?? s.Get("Version"));
            });
            Def("SMS_Site", "VerifyNoLoops", "TargetSiteCode,ParentSiteCode", c =>
            {
                var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                var loop = false;
                for (var code = c.Str("ParentSiteCode"); !string.IsNullOrEmpty(code) && seen.Add(code);)
                {
                    if (string.Equals(code, c.Str("TargetSiteCode"), StringComparison.OrdinalIgnoreCase)) { loop = true; break; }
                    var site = One(c.Ns, "SMS_Site", "SiteCode", code);
                    code = site == null ? null : S(site.Get("ReportingSiteCode"));
                }
                c.Out.Set("Result", !loop);
            });

            // Certificates
            Action<SmsCall, string> block = (c, cls) =>
            {
                var cert = One(c.Ns, cls, "SMSID", c.Str("SMSID"));
                if (cert == null) throw Fail("Certificate " + c.Str("SMSID") + " not found", "BlockCertificate");
                cert.Set("IsBlocked", c.Flag("Blocked"));
            };
            Def("SMS_CertificateInfo", "BlockCertificate", "SMSID,Blocked", c => block(c, "SMS_CertificateInfo"));
            Def("SMS_PXECertificateInfo", "BlockCertificate", "SMSID,Blocked", c => block(c, "SMS_PXECertificateInfo"));
            Def("SMS_Site", "IsUsedCert", "Certificate", c => c.Out.Set("ReturnValue", c.Ns.Instances("SMS_CertificateInfo").Any(x => string.Equals(S(x.Get("Certificate")), c.Str("Certificate"), StringComparison.Ordinal))));
            Def("SMS_Site", "SubmitRegistrationRecord", "SMSID,Certificate,CertificatePFX,Type,ServerName", c =>
            {
                if (One(c.Ns, "SMS_CertificateInfo", "SMSID", c.Str("SMSID")) != null) throw WmiRepository.Error(ManagementStatus.AlreadyExists, "SMSID " + c.Str("SMSID") + " is registered", "SubmitRegistrationRecord");
                Add(c.Ns, "SMS_CertificateInfo", "SMSID", c.Str("SMSID"), "Certificate", c.Str("Certificate"), "Type", c.Num("Type"), "IssuedTo", c.Str("ServerName"),
                    "IsBlocked", false, "IsApproved", true, "ValidFrom", Now, "ValidUntil", ManagementDateTimeConverter.ToDmtfDateTime(DateTime.Now.AddYears(1)));
            });

            // Schedules and task sequences
            Def("SMS_ScheduleMethods", "ReadFromString", "StringData", c =>
            {
                var s = c.Str("StringData") ?? "";
                c.Out.Set("TokenData", Enumerable.Range(0, s.Length / 16).Select(i => ReadToken(s.Substring(i * 16, 16))).ToArray());
                if (s.Length == 0 || s.Length % 16 != 0) throw WmiRepository.Error(ManagementStatus.InvalidParameter, "Invalid schedule string " + s, "ReadFromString");
            });
            Def("SMS_ScheduleMethods", "WriteToString", "TokenData", c => c.Out.Set("StringData", string.Concat(c.List("TokenData").Cast<ManagementBaseObject>().Select(t => WriteToken(t.Bag)))));
            Def("SMS_TaskSequence", "LoadFromXml", "XML", c =>
            {
                XElement root;
                try { root = XElement.Parse(c.Str("XML")); } catch (Exception ex) { throw WmiRepository.Error(ManagementStatus.InvalidParameter, "Invalid task sequence XML: " + ex.Message, "LoadFromXml"); }
                var seq = root.Name.LocalName == "sequence" ? root : root.Descendants("sequence").FirstOrDefault();
                if (seq == null) throw WmiRepository.Error(ManagementStatus.InvalidParameter, "No <sequence> element", "LoadFromXml");
                c.Out.Set("TaskSequence", Embedded("SMS_TaskSequence", "SchemaVersion", (string)seq.Attribute("version"),
                    "Steps", seq.Elements().Where(x => x.Name.LocalName == "step" || x.Name.LocalName == "group").Select(Step).ToArray()));
            });

            // State migration
            Def("SMS_StateMigration", "AddAssociation", "SourceClientResourceID,RestoreClientResourceID,UserNames", c =>
            {
                var src = One(c.Ns, "SMS_R_System", "ResourceID", c.Num("SourceClientResourceID"));
                var dst = One(c.Ns, "SMS_R_System", "ResourceID", c.Num("RestoreClientResourceID"));
                if (src == null || dst == null) throw Fail("Source or restore computer not found", "AddAssociation");
                var key = new StringBuilder(); var rnd = new Random();
                for (int i = 0; i < 32; i++) key.Append(rnd.Next(16).ToString("X"));
                Add(c.Ns, "SMS_StateMigration", "SourceClientResourceID", c.Num("SourceClientResourceID"), "RestoreClientResourceID", c.Num("RestoreClientResourceID"),
                    "SourceName", src.Get("Name"), "RestoreName", dst.Get("Name"), "MigrationType", 1u, "EncryptDecryptKey", key.ToString(),
                    "UserNames", c.List("UserNames").Select(u => Embedded("SMS_StateMigrationUserNames", "UserName", u)).ToArray(),
                    "SourceMACAddresses", string.Join(",", ((src.Get("MACAddresses") as string[]) ?? new string[0])), "RestoreMACAddresses", string.Join(",", ((dst.Get("MACAddresses") as string[]) ?? new string[0])));
            });
            Def("SMS_StateMigration", "DeleteAssociation", "SourceClientResourceID,RestoreClientResourceID", c =>
            {
                var a = c.Ns.Instances("SMS_StateMigration").FirstOrDefault(x => Wql.Compare(x.Get("SourceClientResourceID"), c.Num("SourceClientResourceID")) == 0 && Wql.Compare(x.Get("RestoreClientResourceID"), c.Num("RestoreClientResourceID")) == 0);
                if (a == null) throw Fail("Association not found", "DeleteAssociation");
                c.Ns.Remove(a);
            });
            Def("SMS_StateMigration", "GetEncryptDecryptKey", "", c => c.Out.Set("Key", c.Target.Get("EncryptDecryptKey")));

            // Collections
            Def("SMS_Collection", "AddMembershipRule", "collectionRule", c => { c.Out.Set("QueryID", AddRule(c, c.Arg("collectionRule") as ManagementBaseObject)); Evaluate(c.Ns, c.Target); });
            Def("SMS_Collection", "AddMembershipRules", "collectionRules", c => { c.Out.Set("QueryIDs", c.List("collectionRules").Select(r => AddRule(c, r as ManagementBaseObject)).ToArray()); Evaluate(c.Ns, c.Target); });
            Def("SMS_Collection", "DeleteMembershipRule", "collectionRule", c => { DeleteRule(c, (ManagementBaseObject)c.Arg("collectionRule")); Evaluate(c.Ns, c.Target); });
            Def("SMS_Collection", "DeleteMembershipRules", "collectionRules", c => { foreach (ManagementBaseObject r in c.List("collectionRules")) DeleteRule(c, r); Evaluate(c.Ns, c.Target); });
            Def("SMS_Collection", "DeleteAllMembers", "", c =>
            {
                c.Target.Set("CollectionRules", Rules(c.Target).Where(r => !WmiRepository.IsA(r.Bag.ClassName, "SMS_CollectionRuleDirect")).ToArray());
                Evaluate(c.Ns, c.Target);
            });
            // In this stub, the target and, if asked, every sub-collection are evaluated before
            // the method returns. The real RequestRefresh only queues a refresh and returns before
            // membership changes.
            Def("SMS_Collection", "RequestRefresh", "includesubcollections", c =>
            {
                Evaluate(c.Ns, c.Target);
                if (c.Flag("includesubcollections")) foreach (var s in SubCollections(c.Ns, S(c.Target.Get("CollectionID")))) Evaluate(c.Ns, Collection(c.Ns, s, "RequestRefresh"));
            });
            Def("SMS_Collection", "GetNumResults", "Collection", c => c.Out.Set("Result", (uint)MemberIDs(c.Ns, S(Collection(c.Ns, c.Str("Collection"), "GetNumResults").Get("CollectionID"))).Count()));
            Def("SMS_Collection", "GetTotalNumResults", "Collection", c =>
            {
                var id = S(Collection(c.Ns, c.Str("Collection"), "GetTotalNumResults").Get("CollectionID"));
                c.Out.Set("Result", (uint)new[] { id }.Concat(SubCollections(c.Ns, id)).SelectMany(x => MemberIDs(c.Ns, x)).Distinct().Count());
            });
            Def("SMS_Collection", "VerifyNoLoops", "parentCollection,subCollection", c =>
            {
                Func<string, string> idOf = p => { var k = WmiNamespace.ParsePath(p).Value; return k.ContainsKey("CollectionID") ? k["CollectionID"] : p; };
                var parent = idOf(c.Str("parentCollection")); var sub = idOf(c.Str("subCollection"));
                c.Out.Set("Result", !string.Equals(parent, sub, StringComparison.OrdinalIgnoreCase) && !SubCollections(c.Ns, sub).Contains(parent, StringComparer.OrdinalIgnoreCase));
            });
            Def("SMS_Collection", "ApproveClients", "ResourceIDs,Approved", c => { foreach (var s in Systems(c, "ResourceIDs")) s.Set("IsApproved", c.Flag("Approved") ? 1u : 0u); });
            Def("SMS_Collection", "BlockClients", "ResourceIDs,Blocked", c => { foreach (var s in Systems(c, "ResourceIDs")) s.Set("IsBlocked", c.Flag("Blocked")); });
            Def("SMS_Collection", "ClearLastNBSAdvForMachines", "ResourceIDs", c => ClearPxe(c.Ns, c.List("ResourceIDs").Select(S)));
            Def("SMS_Collection", "ClearLastNBSAdvForCollection", "", c => ClearPxe(c.Ns, MemberIDs(c.Ns, S(c.Target.Get("CollectionID")))));
            Def("SMS_CollectionRuleQuery", "ValidateQuery", "WQLQuery", c =>
            {
                bool ok;
                try { var q = Wql.Parse(c.Str("WQLQuery")); ok = WmiRepository.Class(q.From) != null; } catch (ManagementException) { ok = false; }
                c.Out.Set("ReturnValue", ok);
            });

            // Advertisements
            Def("SMS_Advertisement", "GetAdvertisements", "ResourceID", c =>
            {
                var colls = c.Ns.Instances("SMS_FullCollectionMembership").Where(m => Wql.Compare(m.Get("ResourceID"), c.Num("ResourceID")) == 0).Select(m => S(m.Get("CollectionID"))).ToList();
                c.Out.Set("AdvertisementIDs", c.Ns.Instances("SMS_Advertisement").Where(a => colls.Contains(S(a.Get("CollectionID")), StringComparer.OrdinalIgnoreCase)).Select(a => S(a.Get("AdvertisementID"))).ToArray());
            });

            // Packages
            Def("SMS_PackageBaseClass", "AddChangeNotification", "", c => { c.Target.Set("SourceVersion", Convert.ToUInt32(c.Target.Get("SourceVersion") ?? 0u) + 1); c.Target.Set("LastRefreshTime", Now); });
            Def("SMS_PackageBaseClass", "RefreshPkgSource", "", c =>
            {
                c.Target.Set("SourceVersion", Convert.ToUInt32(c.Target.Get("SourceVersion") ?? 0u) + 1); c.Target.Set("SourceDate", Now);
                foreach (var dp in c.Ns.Instances("SMS_DistributionPoint").Where(d => Wql.Compare(d.Get("PackageID"), c.Target.Get("PackageID")) == 0)) dp.Set("LastRefreshTime", Now);
            });
            Def("SMS_PackageBaseClass", "SetSourceSite", "SourceSite", c =>
            {
                if (One(c.Ns, "SMS_Site", "SiteCode", c.Str("SourceSite")) == null) throw Fail("Site " + c.Str("SourceSite") + " not found", "SetSourceSite");
                c.Target.Set("SourceSite", c.Str("SourceSite"));
            });
            Def("SMS_PackageBaseClass", "Unlock", "", c => c.Target.Set("ActionInProgress", 0u));
            Def("SMS_PackageBaseClass", "AddDistributionPoints", "SiteCode,NALPath", c =>
            {
                var sites = c.List("SiteCode").Select(S).ToList(); var paths = c.List("NALPath").Select(S).ToList();
                if (sites.Count != paths.Count) throw WmiRepository.Error(ManagementStatus.InvalidParameter, "SiteCode and NALPath differ in length", "AddDistributionPoints");
                for (int i = 0; i < sites.Count; i++)
                    if (!c.Ns.Instances("SMS_DistributionPoint").Any(d => Wql.Compare(d.Get("PackageID"), c.Target.Get("PackageID")) == 0 && Wql.Compare(d.Get("SiteCode"), sites[i]) == 0 && Wql.Compare(d.Get("ServerNALPath"), paths[i]) == 0))
                        Add(c.Ns, "SMS_DistributionPoint", "PackageID", c.Target.Get("PackageID"), "SiteCode", sites[i], "ServerNALPath", paths[i]);
            });
        }
    }
}
