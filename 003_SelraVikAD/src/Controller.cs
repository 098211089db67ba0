using System;
using System.Collections;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.DirectoryServices;
using System.DirectoryServices.ActiveDirectory;
using NLog;
using SelraVik.Utilities;

namespace SelraVik.AD
{
    /// <summary>
    /// Each instance holds its own domain and credentials, set once by a constructor and changeable
    /// later only through LDAPDomain; no other state is kept between calls, so every method binds
    /// fresh entries for its own use.
    /// </summary>
    public class Controller
    {

        /// <summary>
        /// One NLog logger shared by all instances and by the static helpers; most methods log
        /// Trace lines on entry and exit and Debug lines for each step, so how much is written
        /// depends entirely on the NLog configuration.
        /// </summary>
        private static Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Fallback path for any empty ObjectDN; it may hold a DNS domain name or a distinguished
        /// name such as "DC=a,DC=b", and DomainDN and GetCurrentDomain convert between the two
        /// forms where one of them is needed.
        /// </summary>
        private string _LdapDomain;

        /// <summary>
        /// When this is non-empty, GetDirectoryEntry and GetCurrentDomain pass it with _Password to
        /// every bind; when empty, binds run as the process identity and _Password is ignored.
        /// </summary>
        private string _Username;

        /// <summary>
        /// Only read together with _Username; the static Exists never sees either value, so
        /// existence checks always run as the process identity.
        /// </summary>
        private string _Password;
        /// <summary>
        /// Targets the domain of the current security context; the library throws when the process
        /// is not in a domain, and this constructor does not catch it, so construction itself
        /// fails.
        /// </summary>
        public Controller()
        {
            logger.Trace("entering method");

            _LdapDomain = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain().Name;

            logger.Debug("Created new controller Instance for Domain {0}.", _LdapDomain);
            logger.Trace("leaving method");
        }

        /// <summary>
        /// A null or empty LdapDomain falls back to the current domain as in the parameterless
        /// constructor; any other text is stored unchecked, so both "a.b" and "DC=a,DC=b" are
        /// accepted and interpreted later by each method.
        /// </summary>
        public Controller(string LdapDomain)
        {
            logger.Trace("entering method");

            if (string.IsNullOrEmpty(LdapDomain))
            {
                _LdapDomain = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain().Name;
            }
            else
            {
                _LdapDomain = LdapDomain;
            }

            logger.Debug("Created new controller Instance for Domain {0}.", _LdapDomain);
            logger.Trace("leaving method");
        }

        /// <summary>
        /// Credentials are stored exactly as given; an empty Username later means binds use the
        /// process identity. The log line records the user name but never the password.
        /// </summary>
        public Controller(string LdapDomain, string Username, string Password)
        {
            logger.Trace("entering method");

            if (string.IsNullOrEmpty(LdapDomain))
            {
                _LdapDomain = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain().Name;
            }
            else
            {
                _LdapDomain = LdapDomain;
            }

            _Username = Username;
            _Password = Password;
            logger.Debug("Created new controller Instance for Domain {0} using credentials for User {1}.", _LdapDomain, Username);
            logger.Trace("leaving method");
        }

        /// <summary>
        /// Passes an empty path, which GetDirectoryEntry turns into the configured domain, so the
        /// search covers the whole domain with the searcher's default subtree scope.
        /// </summary>
        public List<string> SearchObject(objectClass objectCls, string AttributeName, string AttributeValue, AttributeType AttrType, SearchType SType = SearchType.Equals)
        {
            logger.Trace("entering method");

            var _Result = SearchObject("", objectCls, AttributeName, AttributeValue, AttrType, SType);

            logger.Trace("leaving method");
            return _Result;
        }
        
        /// <summary>
        /// Returns the distinguished name of each match, or an empty list when the root cannot be
        /// bound, nothing matches, or reading the results throws. The filter is built in two
        /// halves: the class part opens "(&amp;" and leaves it open, and the attribute part always
        /// ends with the extra ")" that closes it.
        /// </summary>
        public List<string> SearchObject(string LDAPPath, objectClass objectCls, string AttributeName, string AttributeValue, AttributeType AttrType, SearchType SType = SearchType.Equals)
        {
            logger.Trace("entering method");

            logger.Debug("Search for Active Directory object. Path = {0}, Class = {1}, Attribute {2} = {3}, SearchType = {4}.", LDAPPath, objectCls.ToString(), AttributeName, AttributeValue, SType.ToString());

            var _Result = new List<string>();

            var _ADObject = string.Empty;

            var _Root = GetDirectoryEntry(LDAPPath);

            if (_Root != null)
            {
                
                logger.Debug("Escaping Attribute value characters if necessary.");

                // Backslash must be escaped first; escaping it after the other characters would
                // turn the backslashes they introduce into "\5c" and corrupt every escape.
                // Example: "a*(b)" becomes "a\2a\28b\29".
                AttributeValue = AttributeValue.Replace(@"\", "\\5c");

                AttributeValue = AttributeValue.Replace("*", "\\2a");

                AttributeValue = AttributeValue.Replace("(", "\\28");

                AttributeValue = AttributeValue.Replace(")", "\\29");

                AttributeValue = AttributeValue.Replace("\0", "\\00");

                // Without a SearchScope setting the searcher keeps its default subtree scope, so
                // matches anywhere below the root are returned.
                var _Searcher = new DirectorySearcher(_Root);

                // Only distinguishedName is requested, which is the one value read from each
                // result below.
                _Searcher.PropertiesToLoad.Add("distinguishedName");

                logger.Debug("Preparing Search string.");
                switch (objectCls)
                {
                    case objectClass.User:
                        // Each class case writes the "(&" group plus one class term and leaves the
                        // group open for the attribute term appended at 172.
                        _Searcher.Filter = "(&(objectClass=user)";
                        break;
                    case objectClass.Group:
                        _Searcher.Filter = "(&(objectClass=group)";
                        break;
                    case objectClass.Computer:
                        _Searcher.Filter = "(&(objectClass=computer)";
                        break;
                    case objectClass.organizationalUnit:
                        _Searcher.Filter = "(&(objectClass=organizationalUnit)";
                        break;
                    case objectClass.All:
                        // objectClass.All adds no class term, so the finished filter is just the
                        // attribute term in the group, for example "(&(cn=web))".
                        _Searcher.Filter = "(&";
                        break;
                }

                var _SType = string.Empty;

                var _AttrValue = string.Empty;

                if (AttrType == AttributeType.GUID)
                {
                    // convert Guids for use within AD search
                    var ConGuid = GUID.ConvertADGuid(AttributeValue).ToString("N");
                    // The "N" format gives the 32 hex digits without hyphens; EscapeGUID's result
                    // replaces the text value in the filter, so a GUID search never uses the raw
                    // AttributeValue.
                    _AttrValue = GUID.EscapeGUID(ConGuid);
                }
                else
                {
                    _AttrValue = AttributeValue;
                }

                // Build search filter for object attribute
                switch (SType)
                {
                    case SearchType.Contains:
                        // Example: class User, attribute "cn", value "web" gives "(cn=*web*))",
                        // and with the opening part the whole filter reads
                        // "(&(objectClass=user)(cn=*web*))".
                        _SType = string.Format("({0}=*{1}*))", AttributeName, _AttrValue);
                        break;
                    case SearchType.NotContains:
                        // The negation sits inside the "(&" group, for example
                        // "(&(objectClass=group)(!(description=*old*)))", so only objects of the
                        // class that lack the text are returned.
                        _SType = string.Format("(!({0}=*{1}*)))", AttributeName, _AttrValue);
                        break;
                    case SearchType.Equals:
                        _SType = string.Format("({0}={1}))", AttributeName, _AttrValue);
                        break;
                    case SearchType.NotEquals:
                        _SType = string.Format("(!({0}={1})))", AttributeName, _AttrValue);
                        break;
                    case SearchType.StartsWith:
                        // The wildcard goes after the value for StartsWith and, at 165, before it
                        // for EndsWith, so "web" becomes "(cn=web*))" or "(cn=*web))".
                        _SType = string.Format("({0}={1}*))", AttributeName, _AttrValue);
                        break;
                    case SearchType.EndsWith:
                        _SType = string.Format("({0}=*{1}))", AttributeName, _AttrValue);
                        break;
                    default:
                        // An unknown search type still ends with "))", so the filter keeps
                        // balanced parentheses whatever the class part was.
                        _SType = "(1=2))";
                        break;
                }

                _Searcher.Filter += _SType;

                logger.Debug("Executing query \"{0}\".", _Searcher.Filter);

                // FindAll returns every match with no size limit set here, each carrying only the
                // loaded distinguishedName.
                var _Objects = _Searcher.FindAll();

                try
                {
                    if (_Objects.Count > 0)
                    {

                        logger.Debug("Found {0} objects.", _Objects.Count);
                        foreach (SearchResult Obj in _Objects)
                        {
                            // distinguishedName has a single value, so index 0 is the whole DN.
                            _ADObject = Obj.Properties["distinguishedName"][0].ToString();
                            _Result.Add(_ADObject);
                            logger.Debug("Adding \"{0}\" to result.", _ADObject);
                        }
                    }
                    else
                    {
                        logger.Debug("No objects found.");
                    }
                }
                catch (Exception ex)
                {
                    // A failure while reading results keeps the DNs already added; the caller
                    // receives a partial list with no error signal.
                    logger.ErrorException("", ex);
                }
            }
            else
            {
                logger.Debug("Unable to get Directory Entry. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Copies with all defaults: same container as the source, a generated name and the default
        /// property set. Returns null when the source path cannot be bound or the copy fails.
        /// </summary>
        public DirectoryEntry CopyObject(string SourceObjectDN)
        {
            logger.Trace("entering method");

            DirectoryEntry _NewEntry = null;

            var _Source = GetDirectoryEntry(SourceObjectDN);

            if (_Source != null)
            {
                // A fresh list is passed because the full overload adds the default property names
                // to the list it receives.
                _NewEntry = CopyObject(_Source, "", null, new List<string>());
            }

            logger.Trace("leaving method");
            return _NewEntry;
        }

        /// <summary>
        /// Same defaults as the DN overload but for an entry the caller already holds; the full
        /// overload closes that entry before returning.
        /// </summary>
        public DirectoryEntry CopyObject(DirectoryEntry SourceObject)
        {
            logger.Trace("entering method");

            var _NewEntry = CopyObject(SourceObject, "", null, new List<string>());

            logger.Trace("leaving method");
            return _NewEntry;
        }

        /// <summary>
        /// An empty NewParentDN leaves the parent null, which the full overload treats as "copy
        /// beside the source".
        /// </summary>
        public DirectoryEntry CopyObject(string SourceObjectDN, string NewName, string NewParentDN, List<string> Properties)
        {
            logger.Trace("entering method");

            DirectoryEntry _NewEntry = null;

            var _Source = GetDirectoryEntry(SourceObjectDN);

            DirectoryEntry _NewParent = null;

            if (_Source != null)
            {
                
                if(!string.IsNullOrEmpty(NewParentDN))
                {
                    _NewParent = GetDirectoryEntry(NewParentDN);
                }

                _NewEntry = CopyObject(_Source, NewName, _NewParent, Properties);
            }

            logger.Trace("leaving method");
            return _NewEntry;
        }


        /// <summary>
        /// Creates a new object of the source's schema class under NewParent, sets sAMAccountName
        /// to the new name, copies the listed properties value by value and commits once. Returns
        /// the new entry, or null when the source is null, the target DN already exists, or any
        /// step throws.
        /// </summary>
        public DirectoryEntry CopyObject(DirectoryEntry SourceObject, string NewName, DirectoryEntry NewParent, List<string> Properties)
        {
            logger.Trace("entering method");

            DirectoryEntry _NewEntry = null;

            try
            {
                if (SourceObject != null)
                {

                    logger.Debug("Copy Active Directory object \"{0}\".", SourceObject.Name);

                    // DirectoryEntry.Name holds the "CN=" prefix; the name is what follows it.
                    var SourceName = SourceObject.Name.Substring(SourceObject.Name.IndexOf('=') + 1);

                    // The block runs when parent or name needs a default; inside, each default is
                    // applied separately. So a new name under the same parent is kept as given,
                    // while a new parent with no name, or with the source's own name, still gets a
                    // generated name.
                    if (NewParent == null || NewParent.Path == SourceObject.Parent.Path || string.IsNullOrEmpty(NewName) || NewName == SourceName)
                    {
                        if (NewParent == null)
                        {
                            logger.Debug("No new parent supplied. Copy object to same location as source object.");
                            NewParent = SourceObject.Parent;
                        }

                        if (string.IsNullOrEmpty(NewName) || NewName == SourceName)
                        {
                            logger.Debug("No new Name supplied or identical to SourceObject name. Creating new name based on name of SourceObject.");
                            // Example: source "CN=WorkstationTemplate" gives SourceName
                            // "WorkstationTemplate" (19 characters), cut to "Workstatio" and
                            // followed by "-" and the result of RandomString(4); a short name such
                            // as "Tmpl" is kept whole before the suffix.
                            if (SourceName.Length >= 10)
                            {
                                NewName = SourceName.Substring(0, 10);
                            }
                            else
                            {
                                NewName = SourceName;
                            }
                            NewName = NewName + "-" + SelraVik.Utilities.Random.RandomString(4);
                        }
                    }

                    logger.Debug("Using \"{0}\" as new Target path.", NewParent.Path);
                    logger.Debug("Using \"{0}\" as new name.", NewName);

                    // Checks the exact DN the copy would receive; if it exists nothing is created
                    // and the method returns null. The static Exists binds as the process
                    // identity, not with the stored credentials.
                    if (!Controller.Exists($"CN={NewName},{StripLDAP(NewParent.Path)}"))
                    {

                        // Children.Add only prepares the new object in memory; nothing reaches the
                        // directory until CommitChanges below.
                        var _Target = NewParent.Children.Add("CN=" + NewName, SourceObject.SchemaClassName);

                        if (_Target != null)
                        {

                            logger.Debug("Creating new {0} {1}",SourceObject.SchemaClassName, NewName);
                            logger.Debug("SchemaClassName: {0}.", SourceObject.SchemaClassName);
                            // sAMAccountName is set for every copied object regardless of its
                            // schema class.
                            _Target.Properties["sAMAccountName"].Add(NewName);

                            // An empty list, or one holding a single empty name, selects
                            // description, member and userAccountControl; the names are added to
                            // the caller's list, so the caller sees them afterwards.
                            if (Properties.Count == 0 || (Properties.Count == 1 && string.IsNullOrEmpty(Properties[0])))
                            {
                                // Set defaults
                                logger.Debug("No properties supplied. Using default properties");
                                Properties.Add("description");
                                Properties.Add("member");
                                Properties.Add("userAccountControl");
                            }

                            foreach (var Property in Properties)
                            {

                                // Properties absent on the source are skipped silently; a
                                // multi-valued property is copied value by value in source order.
                                if (SourceObject.Properties.Contains(Property))
                                {
                                    logger.Debug("Copying Property {0}.", Property);
                                    for (int i = 0, loopTo = SourceObject.Properties[Property].Count - 1; i <= loopTo; i++)
                                        _Target.Properties[Property].Add(SourceObject.Properties[Property][i]);
                                }
                            }

                            // One commit writes the object and all copied values together; if the
                            // server refuses any of them the exception goes to the catch below and
                            // the method returns null.
                            _Target.CommitChanges();

                            logger.Debug("Changes commited to Active Directory.");

                            _NewEntry = _Target;

                            logger.Debug("Distinguished name of new object is {0}.", _NewEntry);

                            // The returned entry is this same instance after Close.
                            _Target.Close();
                        }
                    }
                    else
                    {
                        logger.Debug("{0} exists already. Skipping further processing.", NewName);
                    }

                    // The source entry is closed whether or not a copy was made, including an
                    // entry the caller passed in.
                    SourceObject.Close();
                }
                else
                {
                    logger.Warn("No SourceObject for CopyObject supplied. Skipping further processing.");
                }
            }
            catch (Exception ex)
            {
                // Copy failures are logged only at Debug level, so with a stricter NLog level a
                // null result carries no logged reason.
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            if (_NewEntry != null)
            {
                logger.Debug("Created new {0} {1} at {2}", _NewEntry.SchemaClassName,_NewEntry.Name, _NewEntry.Path);
            }

            logger.Trace("leaving method");
            return _NewEntry;
        }

        /// <summary>
        /// Deletes only the object itself; a container that still has children is not removed.
        /// </summary>
        public bool DeleteObject(string ObjectDN)
        {
            logger.Trace("entering method");

            var _Result = DeleteObject(ObjectDN, false);

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns true only when the delete call returned without an exception. Both delete paths
        /// act on the directory immediately, so no CommitChanges is needed.
        /// </summary>
        public bool DeleteObject(string ObjectDN, bool DeleteChildren)
        {
            logger.Trace("entering method");
            logger.Debug("Delete Active Directory object \"{0}\". DeleteChildren = {1}.", ObjectDN, DeleteChildren);

            var _Result = false;

            if (!string.IsNullOrEmpty(ObjectDN))
            {

                var _Entry = GetDirectoryEntry(ObjectDN);

                if (_Entry != null)
                {

                    // A single object is removed through its parent's Children collection, so the
                    // parent is fetched before the delete.
                    var _Parent = _Entry.Parent;

                    try
                    {
                        if (DeleteChildren)
                        {
                            logger.Debug("Deleting object \"{0}\" with all child objects.", _Entry.Name);
                            // DeleteTree removes the object together with all of its descendants.
                            _Entry.DeleteTree();
                        }
                        else
                        {
                            logger.Debug("Deleting object \"{0}\".", _Entry.Name);
                            // Removes just this entry; the directory refuses to delete an object
                            // that still has children, which ends in the catch and a false result.
                            _Parent.Children.Remove(_Entry);
                        }

                        _Result = true;
                    }
                    catch (Exception ex)
                    {
                        logger.DebugException($"Exception: {ex.Message}.", ex);
                    }
                }
                else
                {
                    logger.Warn("Unable to get Directory Entry. Skipping further processing.");
                }
            }
            else
            {
                logger.Warn("No ObjectDN supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Both paths must be non-empty; each is bound separately and the object is moved under the
        /// destination container. Returns true only if the move, commit and refresh all succeeded.
        /// </summary>
        public bool MoveObject(string ObjectDN, string DestinationDN)
        {
            logger.Trace("entering method");
            logger.Debug("Move Active Directory object \"{0}\" to \"{1}\".", ObjectDN,DestinationDN);

            bool _Result = false;

            if (!string.IsNullOrEmpty(ObjectDN) && !string.IsNullOrEmpty(DestinationDN))
            { 
                var _Entry = GetDirectoryEntry(ObjectDN);

                var _Destination = GetDirectoryEntry(DestinationDN);

                if (_Entry != null && _Destination != null)
                {
                    logger.Debug("Moving object \"{0}\" from \"{1}\" to \"{2}\"", _Entry.Name, _Entry.Parent.Path, _Destination.Path);

                    try
                    {
                        // Move and commit run inside the same try, so a refusal from the server,
                        // such as a name clash in the destination, comes back as false.
                        _Entry.MoveTo(_Destination);

                        _Entry.CommitChanges();

                        // RefreshCache reloads the entry so the Parent in the next log line shows
                        // the new container.
                        _Entry.RefreshCache();

                        logger.Debug("Moved object \"{0}\" to Destination \"{1}\"", _Entry.Name, _Entry.Parent.Path);

                        _Result = true;
                    }
                    catch (Exception ex)
                    {
                        logger.DebugException($"Exception: {ex.Message}.", ex);
                    }

                    // Both entries are released whether the move succeeded or not.
                    _Entry.Close();
                    _Entry.Dispose();
                    _Destination.Dispose();

                }
                else
                {
                    logger.Debug("Unable to get Directory Entries for object and destination. Skipping further processing.");
                }
            }
            else
            {
                logger.Warn("No path for Object and/or Destination supplied. Skipping further processing");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        public bool MoveObject(string ObjectDN, string DestinationDN, string Server)
        {
            logger.Trace("entering method");

            bool _Result = false;

            if (!string.IsNullOrEmpty(Server))
            {
                _Result = MoveObject(Server + "/" + ObjectDN, Server + "/" + DestinationDN);
            }
            else
            {
                _Result = MoveObject(ObjectDN, DestinationDN);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Creates the object with no extra attributes by passing an empty Hashtable.
        /// </summary>
        public string CreateObject(string objName, objectClass objClass, string DestinationDN)
        {
            logger.Trace("entering method");
            var _Result = this.CreateObject(objName, objClass, DestinationDN, new Hashtable());
            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns the new object's distinguished name, or an empty string when the destination or
        /// name is empty, the destination cannot be bound, the DN already exists, or the write
        /// throws.
        /// </summary>
        public string CreateObject(string objName, objectClass objClass, string DestinationDN, Hashtable Properties)
        {
            logger.Trace("entering method");

            logger.Debug("Create new Active Directory object. Class = {0}, Name = {1}, Destination = {2}, Property count = {3}",objClass.ToString(),objName,DestinationDN, Properties.Count);

            var _Result = string.Empty;

            if (!string.IsNullOrEmpty(DestinationDN))
            {
                
                var _Destination = GetDirectoryEntry(DestinationDN);

                if (_Destination != null)
                {

                    if (!string.IsNullOrEmpty(objName))
                    {
                        try
                        {
                            // The existence check uses the same "CN=name,destination" DN the
                            // object would get, so an existing object is left untouched and the
                            // result stays empty.
                            if (!Controller.Exists($"CN={objName},{StripLDAP(_Destination.Path)}"))
                            {
                                // The enum member's name is passed as the schema class name, so
                                // objectClass.User gives "User" and organizationalUnit gives
                                // "organizationalUnit"; the object exists only in memory until
                                // CommitChanges.
                                var _Target = _Destination.Children.Add("CN=" + objName, objClass.ToString());

                                if (_Target != null)
                                {
                                    logger.Debug("Creating new {0} {1}", objClass, objName);

                                    // Each entry sets the attribute's whole value through Value,
                                    // replacing rather than appending; all entries are written by
                                    // the single commit at 558, so Hashtable order does not
                                    // matter.
                                    foreach (DictionaryEntry obj in Properties)
                                    {

                                        logger.Debug("Adding Property {0} with value {1}", obj.Key, obj.Value);

                                        // The static Equals compares the key by string value,
                                        // case-sensitively, so only the exact key "netbootGuid" is
                                        // turned into a byte array through
                                        // ParseAttributeObjectValue; every other value is stored
                                        // as the object given.
                                        if (Equals(obj.Key, "netbootGuid"))
                                        {
                                            _Target.Properties[Conversions.ToString(obj.Key)].Value = ParseAttributeObjectValue(Conversions.ToString(obj.Value), AttributeType.GUID);
                                        }
                                        else
                                        {
                                            _Target.Properties[Conversions.ToString(obj.Key)].Value = obj.Value;
                                        }
                                    }

                                    _Target.CommitChanges();

                                    logger.Debug("Changes commited to Active Directory.");

                                    // The DN is read back from the entry after the commit and
                                    // becomes the method's result.
                                    _Result = Conversions.ToString(_Target.Properties["distinguishedName"].Value);

                                    logger.Debug("Distinguished name of new object is {0}.", _Result);

                                    _Target.Close();
                                }
                            }
                            else
                            {
                                logger.Debug("{0} {1} exists already. Skipping further processing.", objClass, objName);
                            }

                            _Destination.Close();
                        }
                        catch (Exception ex)
                        {
                            logger.DebugException($"Exception: {ex.Message}.", ex);
                        }

                        logger.Debug("Created new {0} {1} at {2}", objClass, objName, DestinationDN);
                    }
                    else
                    {
                        logger.Warn("No object name supplied. Skipping further processing.");
                    }

                }
                else
                {
                    logger.Debug("Unable to get Directory Entry for Destination. Skipping further processing.");
                }
            }
            else
            {
                logger.Warn("No DestinationDN supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }


        /// <summary>
        /// Lists only the direct child OUs of the domain root, since Levels 0 stops all recursion.
        /// </summary>
        public List<OU> GetOUs()
        {
            logger.Trace("entering method");

            var _Result = GetOUs("", 0);
            
            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Lists only the direct child OUs of the given path; see the full overload for how the
        /// path is interpreted.
        /// </summary>
        public List<OU> GetOUs(string LDAPPath)
        {
            logger.Trace("entering method");

            var _Result = GetOUs(LDAPPath, 0);

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Starts at the domain root and descends Levels extra levels below the first.
        /// </summary>
        public List<OU> GetOUs(int Levels)
        {
            logger.Trace("entering method");

            var _Result = GetOUs("", Levels);

            logger.Trace("leaving method");
            return _Result;
        }


        /// <summary>
        /// Resolves a root entry from LDAPPath, lists its organizationalUnit children one level
        /// down, and recurses for each child while Levels is above zero. Example: Levels 1 returns
        /// the root's OUs each with its own child OUs, whose ChildOUs are not filled. Errors during
        /// the search return the OUs gathered so far.
        /// </summary>
        public List<OU> GetOUs(string LDAPPath, int Levels)
        {
            logger.Trace("entering method");

            var _Result = new List<OU>();

            logger.Debug("Get a list of OUs on path \"{0}\". Recursion level {1}.", LDAPPath, Levels);

            DirectoryEntry _Root;

            if (!string.IsNullOrEmpty(LDAPPath))
            {
                // Check, if path is LDAPPath
                if (LDAPPath.ToUpper().Contains("DC="))
                {
                    //Interpretation as LDAP
                    _Root = GetDirectoryEntry(LDAPPath);
                    logger.Debug("path contains \"DC=\" elements. Use as Root entry.");
                }
                else
                {
                    // Interpretation as OU
                    logger.Debug("No \"DC=\" element available. Interpreting supplied path.");
                    if (!LDAPPath.Contains(",") && !LDAPPath.ToUpper().Contains("OU"))
                    {
                        // Example: "Servers" becomes "OU=Servers" and then "OU=Servers,DC=a,DC=b"
                        // below; a relative path such as "OU=Web,OU=Servers" keeps its text and
                        // only gets the domain appended.
                        LDAPPath = "OU=" + LDAPPath;
                        logger.Debug("Just a simple name has been supplied. Try as OU name on Root.");
                    }

                    // DomainDN turns a DNS domain such as "a.b" into "DC=a,DC=b" so the relative
                    // path can be completed.
                    var _RootEntry = GetDirectoryEntry(LDAPPath + "," + DomainDN(_LdapDomain));

                    if (_RootEntry != null)
                    {
                        _Root = _RootEntry;
                        logger.Debug("Found OU at {0}.", _RootEntry.Path);
                    }
                    else
                    {
                        _Root = GetDirectoryEntry(LDAPPath);
                    }

                    if (_Root == null)
                    {
                        // Last fallback: an empty path binds the configured domain itself.
                        _Root = GetDirectoryEntry("");
                        logger.Debug("Using \"{0}\" as root path.", _Root.Path);
                    }
                }
            }
            else
            {
                _Root = GetDirectoryEntry("");
                logger.Debug("No path supplied. Using Domain Root.");
            }

            if (_Root != null)
            {
                var _Searcher = new DirectorySearcher(_Root);

                _Searcher.Filter = "(objectClass=organizationalUnit)";

                // OneLevel returns only immediate children; deeper levels come from the recursion
                // below, not from the scope.
                _Searcher.SearchScope = SearchScope.OneLevel;

                _Searcher.PropertiesToLoad.Add("name");

                try
                {
                    logger.Debug("Executing query \"{0}\".", _Searcher.Filter);

                    var _Results = _Searcher.FindAll();

                    if (_Results.Count > 0)
                    {
                        logger.Debug("Found {0} OUs.", _Results.Count);

                        foreach (SearchResult Lst in _Results)
                        {
                            var _OU = new OU();

                            _OU.Name = (string)Lst.Properties["name"][0].ToString();

                            _OU.Path = StripLDAP(Lst.Path);

                            if (Levels > 0)
                            {
                                logger.Debug("Getting child OUs");
                                // Passes the child's full LDAP path and Levels - 1, so the
                                // recursion ends after the requested depth; each level runs one
                                // search per OU found.
                                _OU.ChildOUs = this.GetOUs(Lst.Path, Levels - 1);
                            }

                            _Result.Add(_OU);
                            logger.Debug("Adding OU \"{0}\" to list of OUs.", _OU.Name);
                        }
                    }
                    else
                    {
                        logger.Debug("No OUs found.");
                    }
                }
                catch (Exception ex)
                {
                    logger.DebugException($"Exception: {ex.Message}.", ex);
                }

                // Searcher and root are released once, after all children and their recursive
                // calls are built.
                _Searcher.Dispose();

                _Root.Dispose();

            }
            else
            {
                logger.Debug("Unable to get valid path. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Builds one Site per site in the forest from the Forest API with its name, location,
        /// servers, bridgehead servers, subnets and domains. Each collection is read in its own
        /// try, so a failure in one leaves the others filled and the site is still added.
        /// </summary>
        public List<Site> GetSites()
        {
            logger.Trace("entering method");

            logger.Debug("Get list of all Active Directory sites in the current forest");

            var _Result = new List<Site>();

            try
            {
                // If GetCurrentForest returns null, reading Sites throws and the outer catch
                // returns an empty list.
                var _Sites = GetCurrentForest().Sites;

                if (_Sites.Count > 0)
                {
                    logger.Debug("Current Forest has {0} sites. Getting Site information.", _Sites.Count);
                    foreach (ActiveDirectorySite site in _Sites)
                    {
                        logger.Debug("Retrieving information for site {0}.", site.Name);

                        var _Site = new Site();

                        _Site.Name = site.Name;
                        _Site.Location = site.Location;

                        if (site.Servers != null && site.Servers.Count > 0)
                        {
                            logger.Debug("Site contains {0} servers/Domaincontrollers. Getting server names.", site.Servers.Count);
                            try
                            {
                                foreach (DirectoryServer DC in site.Servers)
                                {
                                    _Site.DomainControllers.Add(DC.Name);
                                    logger.Debug("Adding server {0}.", DC.Name);
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.DebugException($"Exception: {ex.Message}.", ex);
                            }
                        }

                        if (site.BridgeheadServers != null && site.BridgeheadServers.Count > 0)
                        {
                            logger.Debug("Site contains {0} Bridgehead servers. Getting server names.", site.BridgeheadServers.Count);
                            try
                            {
                                foreach (DirectoryServer svr in site.BridgeheadServers)
                                {
                                    _Site.BridgeheadServers.Add(svr.Name);
                                    logger.Debug("Adding server {0}.", svr.Name);
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.DebugException($"Exception: {ex.Message}.", ex);
                            }
                        }

                        if (site.Subnets != null && site.Subnets.Count > 0)
                        {
                            logger.Debug("Site contains {0} subnets. Getting subnets.", site.Subnets.Count);
                            try
                            {
                                foreach (ActiveDirectorySubnet subnet in site.Subnets)
                                {
                                    _Site.Subnets.Add(subnet.Name);
                                    logger.Debug("Adding subnet {0}.", subnet.Name);
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.DebugException($"Exception: {ex.Message}.", ex);
                            }
                        }


                        if (site.Domains != null && site.Domains.Count > 0)
                        {
                            logger.Debug("Site contains {0} domains. Getting domains.", site.Domains.Count);
                            try
                            {
                                foreach (System.DirectoryServices.ActiveDirectory.Domain dom in site.Domains)
                                {
                                    _Site.Domains.Add(dom.Name);
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.DebugException($"Exception: {ex.Message}.", ex);
                            }
                        }
                        _Result.Add(_Site);
                        logger.Debug("Adding site {0} to Result.", _Site.Name);
                    }
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Reads site names by an LDAP search of the configuration container rather than through
        /// the Forest API used by GetSites; the searcher's default subtree scope finds site objects
        /// at any depth.
        /// </summary>
        public List<string> GetSiteNames()
        {
            logger.Trace("entering method");

            logger.Debug("Get list of all Active Directory sites in the current forest");

            var _Result = new List<string>();

            DirectoryEntry _ConfigContainer;

            try
            {
                _ConfigContainer = GetConfigurationContainer();

                if (_ConfigContainer != null)
                {
                    var _Ldap = "objectClass=site";

                    var _Searcher = new DirectorySearcher(_ConfigContainer,_Ldap);

                    logger.Debug("Executing query \"{0}\" on configuration container {1}.", _Searcher.Filter.ToString(), _ConfigContainer.Name);


                    foreach (SearchResult Rst in _Searcher.FindAll())
                    {
                        // Each site's name comes from its cn; an error while reading ends in the
                        // catch and keeps the names already added.
                        _Result.Add(Rst.Properties["cn"][0].ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Same configuration-container search as GetSiteNames, but each result becomes an
        /// ADSiteInfo with name, and with location and description only when the result carries
        /// them.
        /// </summary>
        public List<ADSiteInfo> GetSiteInfos()
        {
            logger.Trace("entering method");

            logger.Debug("Get list of all Active Directory sites in the current forest");

            var _Result = new List<ADSiteInfo>();

            DirectoryEntry _ConfigContainer;

            try
            {
                _ConfigContainer = GetConfigurationContainer();

                if (_ConfigContainer != null)
                {
                    var _Ldap = "objectClass=site";

                    var _Searcher = new DirectorySearcher(_ConfigContainer, _Ldap);

                    logger.Debug("Executing query \"{0}\" on configuration container {1}.", _Searcher.Filter.ToString(), _ConfigContainer.Name);


                    foreach (SearchResult Rst in _Searcher.FindAll())
                    {
                        ADSiteInfo _ADSite = new ADSiteInfo();

                        _ADSite.Name = Rst.Properties["cn"][0].ToString();
                        if (Rst.Properties.Contains("location"))
                        {
                            _ADSite.Location = Rst.Properties["location"][0].ToString();
                        }
                        if (Rst.Properties.Contains("Description"))
                        {
                            _ADSite.Description = Rst.Properties["Description"][0].ToString();
                        }
                        _Result.Add(_ADSite);
                    }
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Describes each domain of the current forest: name, forest, parent, child domains, domain
        /// controllers, mode and the three domain role owners. Returns an empty list when the
        /// forest cannot be reached.
        /// </summary>
        public List<Domain> GetDomains()
        {
            logger.Trace("entering method");
            logger.Debug("Get list of domains in the current forest.");
            var _Result = new List<Domain>();

            try
            {
 
                logger.Debug("Getting all domains from current forest.");

                var _CurrForest = GetCurrentForest();

                if (_CurrForest != null)
                {

                    foreach (System.DirectoryServices.ActiveDirectory.Domain _Dom in _CurrForest.Domains)
                    {
                        logger.Debug("Found Domain {0}.", _Dom.Name);

                        var _Domain = new Domain();

                        logger.Debug("Retrieving additional information.");

                        _Domain.Name = _Dom.Name;

                        _Domain.Forest = _Dom.Forest.Name;

                        // The forest root domain has no parent, so Parent is null and the
                        // null-conditional leaves the field null.
                        _Domain.Parent = _Dom.Parent?.Name;


                        // Child domains and domain controllers are each read in their own try, so
                        // an unreachable controller list does not drop the domain from the result.
                        try
                        {
                            if (_Dom.Children != null && _Dom.Children.Count > 0)
                            {
                                logger.Debug("Domain has children. Getting Childdomains.");
                                foreach (System.DirectoryServices.ActiveDirectory.Domain _Child in _Dom.Children)
                                {
                                    _Domain.Children.Add(_Child.Name);
                                    logger.Debug("Found Childdomain {0}.", _Child.Name);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            logger.DebugException($"Exception: {ex.Message}.", ex);
                        }


                        try
                        {
                            if (_Dom.DomainControllers != null && _Dom.DomainControllers.Count > 0)
                            {
                                logger.Debug("Getting DomainController.");
                                foreach (DomainController _DomCtrl in _Dom.DomainControllers)
                                {
                                    _Domain.DomainControllers.Add(_DomCtrl.Name);
                                    logger.Debug("Found Domaincontroller {0}.", _DomCtrl.Name);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            logger.DebugException($"Exception: {ex.Message}.", ex);
                        }


                        // Mode and role owners are read outside the inner tries; a failure here
                        // goes to the outer catch, ends the loop and returns only the domains
                        // added before.
                        _Domain.DomainMode = _Dom.DomainMode.ToString();

                        _Domain.InfrastructureRoleOwner = _Dom.InfrastructureRoleOwner.Name;
                        _Domain.PdcRoleOwner = _Dom.PdcRoleOwner.Name;
                        _Domain.RidRoleOwner = _Dom.RidRoleOwner.Name;

                        _Result.Add(_Domain);
                        logger.Debug("Adding Domain to Result.");
                    }
                }
                else
                {
                    logger.Debug("No current Forest found. Skipping further processing.");
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Always returns a Forest object; when the forest cannot be reached its fields stay as the
        /// Forest constructor left them.
        /// </summary>
        public Forest GetForest()
        {
            logger.Trace("entering method");
            logger.Debug("Get Forest");
            var _Result = new Forest();

            try
            {

                var _CurrForest = GetCurrentForest();

                if (_CurrForest != null)
                {

                    _Result.Name = _CurrForest.Name;

                    _Result.RootDomain = _CurrForest.RootDomain.Name;

                    _Result.SchemaRoleOwner = _CurrForest.SchemaRoleOwner.Name;

                    _Result.NamingRoleOwner = _CurrForest.NamingRoleOwner.Name;
                    foreach (System.DirectoryServices.ActiveDirectory.Domain _Dom in _CurrForest.Domains)
                    {
                        _Result.Domains.Add(_Dom.Name);
                    }
                }
                else
                {
                    logger.Warn("Unable to get current Forest. Skipping further processing.");
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Maps an IPv4 address to the name of the Active Directory site whose subnet object covers
        /// it most specifically. Candidate subnets come from GetPossibleSubnets, are matched by cn
        /// in the configuration naming context, and the chosen subnet's siteObject gives the site.
        /// Returns an empty string when nothing matches.
        /// </summary>
        public string GetSite(string IPAddress)
        {
            logger.Trace("entering method");


            logger.Debug("Get Active Directory Site for IP Address {0}.", IPAddress);

            DirectoryEntry _Configuratoin = null;
            DirectoryEntry _Result = null;
            string _ResultName = string.Empty;
            var _Root = GetDirectoryEntry("LDAP://rootDSE");

            if (_Root != null)
            {
                // A null or empty address, any text starting with "127", or anything containing
                // ":" is rejected before any directory access, so loopback and IPv6 addresses
                // never produce a site.
                if (string.IsNullOrEmpty(IPAddress) || IPAddress.StartsWith("127") || IPAddress.Contains(":"))
                {
                    // No valid V4 IP address. Skipping further processing.
                    logger.Warn("No valid IPv4 Address supplied. Skipping further processing");
                }
                else
                {
                    try
                    {

                        var _Subnets = new List<string>();
                        var _IP = new SelraVik.Utilities.Net.IP();

                        // Check for matching subnets
                        _Subnets = _IP.GetPossibleSubnets(IPAddress);
                        if (_Subnets.Count > 0)
                        {
                            // Example: candidates "x/16" and "x/24" give
                            // "(&(objectClass=subnet)(|(cn=x/16)(cn=x/24)))"; empty candidates add
                            // no term.
                            var _Ldap = "(&(objectClass=subnet)";
                            _Ldap += "(|";
                            foreach (string _Net in _Subnets)
                            {
                                if (!string.IsNullOrEmpty(_Net))
                                {
                                    _Ldap += "(cn=" + _Net + ")";
                                }
                            }

                            _Ldap += "))";

                            if (_Root.Properties.Contains("configurationNamingContext"))
                            {
                                logger.Debug("ConfigurationNamingCOntext: {0}.", _Root.Properties["configurationNamingContext"][0].ToString());
                                // Subnet objects live under the configuration naming context,
                                // whose DN rootDSE publishes.
                                _Configuratoin = GetDirectoryEntry(_Root.Properties["configurationNamingContext"][0].ToString());
                            }


                            if (_Configuratoin != null)
                            {
                                var _Searcher = new DirectorySearcher(_Configuratoin, _Ldap);

                                logger.Debug("Executing query \"{0}\" on configuration container {1}.", _Searcher.Filter.ToString(), _Configuratoin.Name);

                                foreach (SearchResult _ResultEntry in _Searcher.FindAll())
                                {
                                    if (_Result == null)
                                    {
                                        _Result = _ResultEntry.GetDirectoryEntry();
                                        logger.Debug("Found Subnet {0}.", _Result.Properties["cn"][0].ToString());
                                    }
                                    else
                                    {
                                        var _BestNet = _Result.Properties["cn"][0].ToString();
                                        var _NextNet = _ResultEntry.Properties["cn"][0].ToString();
                                        logger.Debug("Found additional subnets. Catch all subnets configured. Getting best match.");
                                        logger.Debug("Current Best Match = {0}. Compare to new Subnet {1}.", _BestNet, _NextNet);

                                        // Keeps the subnet with the longer prefix, the number
                                        // after "/" in its cn. Example: a /16 found first and then
                                        // a /24 gives 16 < 24, so the /24 replaces it; a later /20
                                        // would not replace the /24.
                                        if (Convert.ToInt16(_BestNet.Split('/')[1]) < Convert.ToInt16(_NextNet.Split('/')[1]))
                                        {
                                            _Result = _ResultEntry.GetDirectoryEntry();
                                            logger.Debug("Found closer match. Using Subnet {0} now.", _Result.Properties["cn"][0].ToString());
                                        }
                                    }
                                }

                                if (_Result != null)
                                {

                                    if (_Result.Properties.Contains("siteObject"))
                                    {
                                        logger.Debug("Getting Site based on siteObject property of selected subnet.");

                                        // siteObject holds the DN of the site the subnet belongs
                                        // to; that site's cn becomes the result.
                                        var _SiteObject = GetDirectoryEntry(_Result.Properties["siteObject"][0].ToString());

                                        if (_SiteObject != null)
                                        {
                                            _ResultName = _SiteObject.Properties["cn"][0].ToString();

                                            logger.Debug("Found site {0}.", _ResultName);
                                        }
                                        else
                                        {
                                            logger.Debug("Unable to get site object. Skipping further processing.");
                                        }
                                    }
                                    else
                                    {
                                        logger.Debug("Subnet does not contain a siteObject property. Skipping further processing.");
                                    }
                                }
                            }
                            else
                            {
                                logger.Debug("Unable to get configuration container. Skipping further processing.");
                            }
                        }
                        else
                        {
                            logger.Debug("No subnets could be calculated based on the current IP Address. Skipping further processing.");
                        }
                    }
                    catch (Exception ex)
                    {
                        logger.DebugException($"Exception: {ex.Message}.", ex);
                    }
                }
            }
            else
            {
                logger.Debug("Unable to get valid root. Skipping further processing.");
            }

            if (string.IsNullOrEmpty(_ResultName))
            {
                logger.Debug("Unable to find Active Directory Site for IP Address {0}.", IPAddress);
            }

            logger.Trace("leaving method");
            return _ResultName;
        }

        /// <summary>
        /// Returns the name of the first server listed for the site whose name equals SiteCode
        /// exactly, with case; an empty string when the code is empty, no site matches, or the site
        /// has no servers.
        /// </summary>
        public string GetDCForSiteCode(string SiteCode)
        {
            logger.Trace("entering method");
            logger.Debug("Get Domain Controler for Site {0}.", SiteCode);

            string _Result = string.Empty;

            if (!string.IsNullOrEmpty(SiteCode))
            {
                try
                {
                    var _CurrForest = GetCurrentForest();
                    if (_CurrForest != null)
                    {

                        foreach (ActiveDirectorySite Site in _CurrForest.Sites)
                        {
                            logger.Trace("Checking site {0}.", Site.Name);
                            if (Site.Name == SiteCode)
                            {
                                logger.Debug("Found site {0}. Get Domain Controller.", Site.Name);
                                if (Site.Servers.Count > 0)
                                {
                                    _Result = Site.Servers[0].Name;
                                    logger.Debug("Found Domain Controller {0} for site {1}.", _Result, SiteCode);
                                    break;
                                }
                                else
                                {
                                    logger.Debug("No Domain Controller available for Site {0}.", SiteCode);
                                }
                            }
                        }
                    }
                    else {
                        logger.Debug("No current Forest found. Skipping further processing.");
                    }
                }
                catch (Exception ex)
                {
                    logger.DebugException($"Exception: {ex.Message}.", ex);
                }
            }
            else
            {
                logger.Debug("No SiteCode supplied. Skipping further processing");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns every value of the group's member attribute as text, or an empty list when the
        /// group has no members or cannot be bound.
        /// </summary>
        public List<string> GetGroupMembers(string ObjectDN)
        {
            logger.Trace("entering method");
            logger.Debug("Get list of members in Group \"{0}\".", ObjectDN);

            var _Result = new List<string>();

            if (!string.IsNullOrEmpty(ObjectDN))
            {

                var _Members = GetAttributeValuesObject("member", ObjectDN);

                foreach (var obj in _Members)
                {
                    var _Member = Conversions.ToString(obj);
                    _Result.Add(_Member);
                    logger.Debug("Adding {0} to list.", _Member);
                }

                if (_Result.Count == 0)
                {
                    logger.Debug("Group \"{0}\" does not have any members.", ObjectDN);
                }
            }
            else
            {
                logger.Warn("No ObjectDN supplied. Skipping further procssing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns every value of the object's memberOf attribute as text; an object with no group
        /// membership yields an empty list.
        /// </summary>
        public List<string> GetGroupMemberships(string ObjectDN)
        {
            logger.Trace("entering method");
            logger.Debug("Get list of groups for object \"{0}\".", ObjectDN);
            var _Result = new List<string>();

            if (!string.IsNullOrEmpty(ObjectDN))
            {
                var _Groups = GetAttributeValuesObject("memberOf", ObjectDN);

                foreach (var obj in _Groups)
                {
                    var _Group = Conversions.ToString(obj);
                    _Result.Add(_Group);
                    logger.Debug("Adding {0} to list.", _Group);
                }

                if (_Result.Count == 0)
                {
                    logger.Debug("Object \"{0}\" does not have any group membership.", ObjectDN);
                }
            }
            else
            {
                logger.Warn("No ObjectDN supplied. Skipping further procssing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Appends the member through SetAttributeValue with Add set; a DN already present makes
        /// the directory refuse the commit, which comes back as false.
        /// </summary>
        public bool AddGroupMember(string GroupDN, string MemberDN)
        {

            logger.Trace("entering method");
            logger.Debug("Add \"{0}\" to Group \"{1}\".", MemberDN, GroupDN);
            bool _Result = false;

            if (!string.IsNullOrEmpty(GroupDN) && !string.IsNullOrEmpty(MemberDN))
            {
                _Result = SetAttributeValue("member", MemberDN, AttributeType.String, GroupDN, true);

                if (_Result)
                {
                    logger.Debug("Added \"{0}\" to Group \"{1}\".", MemberDN, GroupDN);
                }
                else
                {
                    logger.Debug("Unable to add \"{0}\" to Group \"{1}\".", MemberDN, GroupDN);
                }
            }
            else
            {
                logger.Warn("No GroupDN/MemberDN supplied. Skipping further procssing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Three string arguments select the overload that removes a value by its text; if the
        /// group has no member attribute at all the call still reports true.
        /// </summary>
        public bool RemoveGroupMember(string GroupDN, string MemberDN)
        {
            logger.Trace("entering method");
            logger.Debug("Remove \"{0}\" from Group \"{1}\".", MemberDN, GroupDN);

            bool _Result = false;

            if (!string.IsNullOrEmpty(GroupDN) && !string.IsNullOrEmpty(MemberDN))
            {
                _Result = DeleteAttributeValue("member", MemberDN, GroupDN);

                if (_Result)
                {
                    logger.Debug("Removed \"{0}\" from Group \"{1}\".", MemberDN, GroupDN);
                }
                else
                {
                    logger.Debug("Unable to remove \"{0}\" from Group \"{1}\".", MemberDN, GroupDN);
                }
            }
            else
            {
                logger.Warn("No GroupDN/MemberDN supplied. Skipping further procssing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Reads the first value (index 0) from the default bind path and returns it as text.
        /// </summary>
        public string GetAttributeValue(string attributeName, string ObjectDN)
        {

            logger.Trace("entering method");
            var _Result = GetAttributeValue(attributeName, ObjectDN, 0, "");
            logger.Trace("leaving method");
            return _Result;
        }

        public string GetAttributeValue(string attributeName, string ObjectDN, string Server)
        {

            logger.Trace("entering method");
            var _Result = GetAttributeValue(attributeName, ObjectDN, 0, Server);
            logger.Trace("leaving method");
            return _Result;
        }

        public string GetAttributeValue(string attributeName, string ObjectDN, int Index)
        {
            logger.Trace("entering method");
            var _Result = GetAttributeValue(attributeName, ObjectDN, Index, "");
            logger.Trace("leaving method");
            return _Result;
        }


        /// <summary>
        /// Returns the value at index as text through ParseAttributeValueObject, or an empty string
        /// when the object or attribute is missing; an empty Server uses the default bind path.
        /// </summary>
        public string GetAttributeValue(string attributeName, string ObjectDN, int index, string Server)
        {
            logger.Trace("entering method");

            string _Result = string.Empty;

            var _AttrVal = GetAttributeValueObject(attributeName, ObjectDN, index, Server);
            if (_AttrVal != null)
            {
                _Result = this.ParseAttributeValueObject(_AttrVal);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns the raw value at index, or null when ObjectDN is empty or the object lacks the
        /// attribute.
        /// </summary>
        public object GetAttributeValueObject(string attributeName, string ObjectDN, int index, string Server)
        {

            logger.Trace("entering method");

            logger.Debug("Get value for attribute \"{0}\" of object \"{1}\".", attributeName, ObjectDN);


            object _Result = null;
            if (!string.IsNullOrEmpty(ObjectDN))
            {
                var _ADObject = GetDirectoryEntry(ObjectDN,Server);

                if (_ADObject != null)
                {

                    if (this.ContainsAttribute(attributeName, _ADObject))
                    {

                        var _AttrVal = (PropertyValueCollection)_ADObject.Properties[attributeName];
                        // An index past the end returns the last value. Example: three values and
                        // index 5 returns the value at position 2.
                        if (index > _AttrVal.Count - 1)
                        {
                            _Result = _AttrVal[_AttrVal.Count - 1];
                            logger.Debug("Requested Index of \"{0}\" is higher than the count of values ({1}). Returning last value \"{2}\".", index, _AttrVal.Count, _Result.ToString()); 
                        }
                        else
                        {
                            _Result = _AttrVal[index];
                        }

                        logger.Debug("Returning Attribute Value \"{0}\" for object \"{1}\"", _Result, ObjectDN);
                    }
                    else
                    {
                        logger.Debug("Object does not contain the attribute \"{0}\". Skipping further processing.", attributeName);
                    }

                    _ADObject.Dispose();
                }
            }
            else
            {
                logger.Warn("No ObjectDN supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns all values converted with Conversions.ToString, unlike GetAttributes, which
        /// renders byte arrays as GUIDs through ParseAttributeValueObject.
        /// </summary>
        public List<string> GetAttributeValues(string attributeName, string ObjectDN)
        {
            logger.Trace("entering method");
            logger.Debug("Get list of values for attribute \"{0}\" of object \"{1}\".", attributeName, ObjectDN);

            var _Result = new List<string>();

            if (!string.IsNullOrEmpty(ObjectDN))
            {


                var _ADObject = GetDirectoryEntry(ObjectDN);

                if (_ADObject != null)
                {
                    if (this.ContainsAttribute(attributeName, _ADObject))
                    {

                        var _AttrVal = (PropertyValueCollection)_ADObject.Properties[attributeName];
                        foreach (var val in _AttrVal)
                        {
                            var _Val = Conversions.ToString(val);
                            _Result.Add(_Val);
                            logger.Debug("Added Value \"{0}\" to List of Values",_Val);
                        }
                    }
                    else
                    {
                        logger.Debug("Object does not contain the attribute \"{0}\". Skipping further processing.", attributeName);
                    }

                    _ADObject.Dispose();
                }
            }
            else
            {
                logger.Warn("No ObjectDN supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns the values as the directory delivered them, so byte arrays and other non-string
        /// types reach the caller unchanged.
        /// </summary>
        public List<object> GetAttributeValuesObject(string attributeName, string ObjectDN)
        {
            logger.Trace("entering method");
            logger.Debug("Get list of values for attribute \"{0}\" of object \"{1}\".", attributeName, ObjectDN);

            var _Result = new List<object>();

            if (!string.IsNullOrEmpty(ObjectDN))
            {


                var _ADObject = GetDirectoryEntry(ObjectDN);

                if (_ADObject != null)
                {
                    if (this.ContainsAttribute(attributeName, _ADObject))
                    {
                        var _AttrVal = (PropertyValueCollection)_ADObject.Properties[attributeName];
                        foreach (var val in _AttrVal)
                        {
                            var _Val = val;
                            _Result.Add(_Val);
                            logger.Debug("Added Value \"{0}\" to List of Values",_Val.ToString());
                        }
                    }
                    else
                    {
                        logger.Debug("Object does not contain the attribute \"{0}\". Skipping further processing.", attributeName);
                    }

                    _ADObject.Dispose();
                }
            }
            else
            {
                logger.Warn("No ObjectDN supplied. Skipping further processing");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// The overloads up to 1623 fill Add with false, Index with 0 and Server with "" as needed
        /// and forward to the seven-argument version.
        /// </summary>
        public bool SetAttributeValue(string attributeName, string attributeValue, AttributeType attributeType, string ObjectDN)
        {
            logger.Trace("entering method");

            var _Result = SetAttributeValue(attributeName, attributeValue, attributeType, ObjectDN, false, 0);

            logger.Trace("leaving method");
            return _Result;
        }

        public bool SetAttributeValue(string attributeName, string attributeValue, AttributeType attributeType, string ObjectDN, string Server)
        {

            logger.Trace("entering method");

            var _Result = SetAttributeValue(attributeName, attributeValue, attributeType, ObjectDN, false, 0, Server);

            logger.Trace("leaving method");
            return _Result;
        }

        public bool SetAttributeValue(string attributeName, string attributeValue, AttributeType attributeType, string ObjectDN, bool Add)
        {

            logger.Trace("entering method");

            var _Result = SetAttributeValue(attributeName, attributeValue, attributeType, ObjectDN, Add, 0);

            logger.Trace("leaving method");
            return _Result;
        }
        public bool SetAttributeValue(string attributeName, string attributeValue, AttributeType attributeType, string ObjectDN, bool Add, string Server)
        {

            logger.Trace("entering method");

            var _Result = SetAttributeValue(attributeName, attributeValue, attributeType, ObjectDN, Add, 0, Server);

            logger.Trace("leaving method");
            return _Result;
        }

        public bool SetAttributeValue(string attributeName, string attributeValue, AttributeType attributeType, string ObjectDN, int Index)
        {

            logger.Trace("entering method");

            var _Result = SetAttributeValue(attributeName, attributeValue, attributeType, ObjectDN, false, Index);

            logger.Trace("leaving method");
            return _Result;
        }

        public bool SetAttributeValue(string attributeName, string attributeValue, AttributeType attributeType, string ObjectDN, int Index, string Server)
        {

            logger.Trace("entering method");

            var _Result = SetAttributeValue(attributeName, attributeValue, attributeType, ObjectDN, false, Index, Server);

            logger.Trace("leaving method");
            return _Result;
        }

        public bool SetAttributeValue(string attributeName, string attributeValue, AttributeType attributeType, string ObjectDN, bool Add, int Index)
        {
            logger.Trace("entering method");
            var _Result = SetAttributeValue(attributeName, attributeValue, attributeType, ObjectDN, Add, Index, "");
            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Writes one value and commits. If the attribute exists, the value is appended or replaces
        /// the value at Index; if it does not, it becomes the attribute's only value. Returns true
        /// only when the commit succeeded.
        /// </summary>
        public bool SetAttributeValue(string attributeName, string attributeValue, AttributeType attributeType, string ObjectDN, bool Add, int Index, string Server)
        {
            logger.Trace("entering method");

            bool _Result = false;
            if (!string.IsNullOrEmpty(ObjectDN))
            {

                var _Object = GetDirectoryEntry(ObjectDN, Server);

                if (_Object != null)
                {
                    logger.Debug("Set value \"{0}\" for Attribute \"{1}\"({2}) of object \"{3}\"", attributeName, attributeValue, Index, ObjectDN);

                    if (this.ContainsAttribute(attributeName, _Object))
                    {
                        var _Attr = (PropertyValueCollection)_Object.Properties[attributeName];

                        // Example with two existing values: Index 0 and Add false replaces the
                        // first value; Index 2 or Add true appends. Both operands of the
                        // non-short-circuit | are always evaluated.
                        if (Index > _Attr.Count - 1 | Add)
                        {
                            // An empty value on the append path adds nothing, yet the commit below
                            // still runs and the method reports true.
                            if (!string.IsNullOrEmpty(attributeValue))
                            {
                                _Object.Properties[attributeName].Add(this.ParseAttributeObjectValue(attributeValue, attributeType));
                                logger.Debug("Adding value \"{0}\" as additional Value to Attribute \"{1}\"", attributeValue, attributeName); 
                            }
                        }
                        else
                        {
                            logger.Debug("Replace Value \"{0}\" with \"{1}\" of Attribute \"{2}\"", _Object.Properties[attributeName][Index].ToString(), attributeValue, attributeName);
                            _Object.Properties[attributeName][Index] = this.ParseAttributeObjectValue(attributeValue, attributeType);
                        }
                    }
                    else
                    {
                        // A missing attribute is created with this single value; Index and Add
                        // have no effect on this path.
                        _Object.Properties[attributeName].Value = ParseAttributeObjectValue(attributeValue, attributeType);
                        logger.Debug("Set Value \"{0}\" of Attribute \"{1}\"", attributeValue, attributeName);
                    }

                    try
                    {
                        //Commit changes. Otherwise changes are not written!
                        _Object.CommitChanges();

                        logger.Debug("Changes commited to Active Directory.");

                        _Result = true; 
                    }
                    catch (Exception ex)
                    {
                        logger.DebugException($"Exception: {ex.Message}.", ex);
                    }

                    _Object.Dispose();
                }
            }
            else
            {
                logger.Warn("No ObjectDN supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Removes all values, or the value at Index, and commits. An object without the attribute
        /// counts as success and returns true; a failed commit returns false.
        /// </summary>
        public bool DeleteAttributeValue(string attributeName, string ObjectDN, bool DeleteAll = false, int Index = 0)
        {
            logger.Trace("entering method");
            bool _Result = false;
            if (!string.IsNullOrEmpty(ObjectDN))
            {
                var _Object = GetDirectoryEntry(ObjectDN);

                if (_Object != null)
                {
                    if (this.ContainsAttribute(attributeName, _Object))
                    {

                        if (DeleteAll)
                        {
                            logger.Debug("Deleting all values of attribute \"{0}\" for object \"{1}\"", attributeName, ObjectDN);
                            // The values are copied first because removing from the live
                            // collection while enumerating it would invalidate the enumeration.
                            foreach (var Val in new ArrayList(_Object.Properties[attributeName]))
                            {
                                string V = Conversions.ToString(Val);
                                _Object.Properties[attributeName].Remove(V);
                            }
                        }
                        else if (Index > _Object.Properties[attributeName].Count - 1)
                        {
                            logger.Debug("Selected index {0} is higher than the count of values for attribute \"{1}\". Skipping further processing.", Index, attributeName);

                        }
                        else
                        {
                            // Removal is by value: the value at Index is read as text and that
                            // text is removed from the attribute.
                            var _Val = _Object.Properties[attributeName][Index].ToString();
                            _Object.Properties[attributeName].Remove(_Val);
                            logger.Debug("Deleting value \"{0}\" from attribute \"{1}\".", _Val, attributeName);
                        }

                        try
                        {
                            //Commit changes. Otherwise changes are not written!
                            _Object.CommitChanges();

                            logger.Debug("Changes commited to Active Directory.");

                            _Result = true; 
                        }
                        catch (Exception ex)
                        {
                            logger.DebugException($"Exception: {ex.Message}.", ex);
                        }
                    }
                    else
                    {
                        logger.Debug("Object \"{0}\" does not contain the attribute \"{1}\". Skipping further processing.", ObjectDN, attributeName);
                        _Result = true;
                    }

                    _Object.Close();
                    _Object.Dispose();
                }
            }
            else
            {
                logger.Warn("No object supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Removes the value equal to the given text and commits; an object that lacks the
        /// attribute returns true without any write.
        /// </summary>
        public bool DeleteAttributeValue(string attributeName, string AttributeValue, string ObjectDN)
        {
            logger.Trace("entering method");
            logger.Debug("Delete value \"{0}\" of attribute \"{1}\" of object \"{2}\".", AttributeValue, attributeName, ObjectDN);

            bool _Result = false;

            if (!string.IsNullOrEmpty(ObjectDN))
            {
                var _ADObject = GetDirectoryEntry(ObjectDN);

                if (_ADObject != null)
                {
                    if (this.ContainsAttribute(attributeName, _ADObject))
                    {
                        _ADObject.Properties[attributeName].Remove((object)AttributeValue);
                        logger.Debug("Deleting value \"{0}\" from attribute \"{1}\".", AttributeValue, attributeName);

                        try
                        {
                            //Commit changes. Otherwise changes are not written!
                            _ADObject.CommitChanges();

                            logger.Debug("Changes commited to Active Directory.");

                            _Result = true; 
                        }
                        catch (Exception ex)
                        {
                            logger.DebugException($"Exception: {ex.Message}.", ex);
                        }
                    }
                    else
                    {
                        logger.Debug("Object {0} does not contain attribute {1}. Skipping further processing.", ObjectDN, attributeName);
                        _Result = true;
                    }

                    _ADObject.Close();
                    _ADObject.Dispose();
                }
            }
            else
            {
                logger.Warn("No object supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns every attribute the object carries as name and text pairs. Single COM-object
        /// values and multi-valued byte arrays are left out; other multi-valued attributes are
        /// joined with commas, and single values go through ParseAttributeValueObject.
        /// </summary>
        public SerializableNameValueCollection GetAttributes(string objectDn)
        {
            logger.Trace("entering method");

            logger.Debug("Get list of used attributes for Active directory object \"{0}\".", objectDn);

            SerializableNameValueCollection _Result = new SerializableNameValueCollection();

            if (!string.IsNullOrEmpty(objectDn))
            {
                var objDE = GetDirectoryEntry(StripLDAP(objectDn));

                if (objDE != null)
                {
                    foreach (var tmpObj in objDE.Properties)
                    {
                        var Properties = (PropertyValueCollection)tmpObj;
                        // Ignore Properties containing the value of System.__ComObject
                        if (Properties.Count == 1 && Properties[0].ToString() == "System.__ComObject")
                        {
                            logger.Debug("Skipping attribute \"{0}\" as value is a ComObject.", Properties.PropertyName);
                        }
                        else if (Properties.Count > 1 && Properties[0] is byte[])
                        {
                            // ignore all array of byte entries
                            logger.Debug("Skipping property {0}", Properties.PropertyName);
                        }
                        else if (Properties.Count > 1)
                        {
                            // Values are joined in order without a trailing comma, for example "A"
                            // and "B" give "A,B".
                            bool _First = true;
                            string _Values = null;
                            for (int i = 0, loopTo = Properties.Count - 1; i <= loopTo; i++)
                            {
                                if (_First)
                                {
                                    _Values = ParseAttributeValueObject(Properties[i]);
                                    _First = false;
                                }
                                else
                                {
                                    _Values = _Values + "," + ParseAttributeValueObject(Properties[i]);
                                }
                            }

                            _Result.Properties.Add(Properties.PropertyName, _Values);
                            logger.Debug("Added \"{0}\" with multivalue of \"{1}\" to list of used Attributes.", Properties.PropertyName, _Values);
                        }
                        else
                        {
                            // A single byte-array value, such as a GUID attribute, is shown in
                            // GUID form through ParseAttributeValueObject.
                            _Result.Properties.Add(Properties.PropertyName, ParseAttributeValueObject(Properties[0]));
                            logger.Debug("Added \"{0}\" with value of \"{1}\" to list of used Attributes.", Properties.PropertyName, Properties[0]);
                        }
                    }
                }
            }
            else
            {
                logger.Warn("No object supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Turns a directory value into text: strings unchanged, every byte array treated as a GUID
        /// and shown upper-case in hyphenated "D" form, anything else through ToString. If the GUID
        /// conversion throws, the result keeps the intermediate string from HexEncoding.ToString;
        /// if that call throws too, it stays empty.
        /// </summary>
        public string ParseAttributeValueObject(object AttributeValue)
        {
            logger.Trace("entering method");

            logger.Debug("Parse AttributeValue.");

            var _Result = string.Empty;

            try
            {
                if (AttributeValue is string)
                {
                    _Result = AttributeValue.ToString();
                }
                else if (AttributeValue is byte[])
                {
                    logger.Debug("AttributeValue is an arrray of Byte. Interpret as GUID.");
                    _Result = HexEncoding.ToString((byte[])AttributeValue);
                    _Result = GUID.ConvertADGuid(_Result).ToString("D").ToUpper();
                }
                else
                {
                    _Result = AttributeValue.ToString();
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            logger.Debug("AttributeValue is {0}.", AttributeValue);

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Turns text into a value to store: GUID-typed text becomes a byte array, String and every
        /// other type stay as the given string. A failed conversion is logged and returns null.
        /// </summary>
        public object ParseAttributeObjectValue(string AttrValue, AttributeType AttryType)
        {
            object _Result = null;
            logger.Trace("entering method");

            logger.Debug("Parse Attribute object value \"{0}\".", AttrValue);

            try
            {
                switch (AttryType)
                {
                    case AttributeType.String:
                        {
                            _Result = AttrValue;
                            break;
                        }

                    case AttributeType.GUID:
                        {
                            var _Guid = GUID.ConvertADGuid(AttrValue).ToString();
                            int _Size = 0;
                            // _Size is filled by reference but not used here; only the returned
                            // byte array is stored.
                            _Result = HexEncoding.GetBytes(_Guid, ref _Size);
                            logger.Debug("Convert supplied GUID into byte Array.");
                            break;
                        }

                    default:
                        {
                            _Result = AttrValue;
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            logger.Debug("AttributeValue is {0}.", AttrValue);

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Finds the mSSMS* object covering an IPv4 address in three stages, each run only when the
        /// previous found nothing: IP range objects, then boundary values on site objects, then the
        /// address's Active Directory site name. Returns the matching entry or null.
        /// </summary>
        private DirectoryEntry SearchSCCMBoundaries(string IPAddress)
        {
            logger.Trace("entering method");
            logger.Debug("Searching SCCM Boundaries for IP Address {0}.", IPAddress);
            DirectoryEntry _Result = null;

            bool _Found = false;

            if (string.IsNullOrEmpty(IPAddress) || IPAddress.StartsWith("127") || IPAddress.Contains(":"))
            {
                // No valid V4 IP address. Skipping further processing.
                logger.Debug("No valid IPv4 Address supplied. Skipping further processing.");
            }
            else
            {
                try
                {
                    // IPToDecimal yields the single number the range bounds are compared against.
                    var _Decimal = SelraVik.Utilities.Net.IP.IPToDecimal(IPAddress);

                    var _SysMgt = GetSystemManagement();

                    if (_SysMgt != null)
                    {
                        // First search ranges for perfect matches
                        try
                        {
                            logger.Debug("Search for IP Ranges first.");

                            var _Searcher = new DirectorySearcher(_SysMgt, "(objectClass=mSSMSRoamingBoundaryRange)");

                            logger.Debug("Executing query \"{0}\".", _Searcher.Filter.ToString());

                            foreach (SearchResult _ResultEntry in _Searcher.FindAll())
                            {
                                // mSSMSRangedIPLow and mSSMSRangedIPHigh are read as parallel
                                // lists, so Low[i] and High[i] form one range.
                                for (int i = 0, loopTo = _ResultEntry.Properties["mSSMSRangedIPLow"].Count - 1; i <= loopTo; i++)
                                {
                                    var _Low = Convert.ToInt64(_ResultEntry.Properties["mSSMSRangedIPLow"][i]);
                                    var _High = Convert.ToInt64(_ResultEntry.Properties["mSSMSRangedIPHigh"][i]);

                                    // Both bounds are inclusive: low 100, high 200 matches 100,
                                    // 150 and 200, not 201.
                                    if (_Decimal >= _Low && _Decimal <= _High)
                                    {
                                        _Found = true;
                                        _Result = _ResultEntry.GetDirectoryEntry();
                                        logger.Debug("Found Range {0} for IP Address {1}.", _Result.Name, IPAddress);
                                        break;
                                    }

                                    // RangedIPLow/RangedIPHigh do not have to match cn of Roaming Boundaries entry. Do interpret name as Ipaddresses. 
                                    var _Names = _ResultEntry.Properties["cn"][0].ToString().Split('-');
                                    // Only a cn with exactly four dash-separated parts is used;
                                    // its third and fourth parts are read as low and high bounds
                                    // when they differ from the attribute values.
                                    if (_Names.GetUpperBound(0) == 3)
                                    {
                                        var _Decimal2 = Convert.ToInt64(_Names[2]);
                                        var _Decimal1 = Convert.ToInt64(_Names[3]);
                                        if (_Decimal2 != _Low || _Decimal1 != _High)
                                        {
                                            logger.Debug("Value of mSSMSRangedIPLow ({0}) and mSSMSRangedIPHigh ({1}) differ from RoamingBoundaryRange name ({2}). Interpreting name to get Range.", _Low, _High, _Names[2] + "-" + _Names[3]);

                                            if (_Decimal >= _Decimal2 && _Decimal <= _Decimal1)
                                            {
                                                _Found = true;
                                                _Result = _ResultEntry.GetDirectoryEntry();
                                                logger.Debug("Found Range {0} for IP Address {1}.", _Result.Name, IPAddress);
                                                break;
                                            }
                                        }
                                    }
                                }

                                // Ends the search over range objects once a match was found inside
                                // the inner loop.
                                if (_Found)
                                {
                                    break;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            logger.DebugException($"Exception: {ex.Message}.", ex);
                        }


                        if (!_Found)
                        {
                            logger.Debug("Not found within IP Ranges.");
                            logger.Debug("Search on Subnets.");

                            // Create typical subnets for the IP Address at /24
                            var _IpVal = IPAddress.Split('.');
                            // The last octet is replaced by 0, so w.x.y.z gives the boundary text
                            // w.x.y.0.
                            string _Net = string.Format("{0}.{1}.{2}.0", _IpVal[0], _IpVal[1], _IpVal[2]);
                            logger.Debug("Using C-Class Subnet {0}.", _Net);

                            
                            try
                            {
                                var _Searcher = new DirectorySearcher(_SysMgt, "(&(objectClass=mSSMSSite)(mSSMSRoamingBoundaries=" + _Net + "))");

                                logger.Debug("Executing query \"{0}\".", _Searcher.Filter.ToString());

                                foreach (SearchResult _ResultEntry in _Searcher.FindAll())
                                {
                                    try
                                    {
                                        foreach (object obj in _ResultEntry.Properties["mSSMSRoamingBoundaries"])
                                        {
                                            String _Boundary = Conversions.ToString(obj);
                                            // Only an exact text match of a boundary value counts,
                                            // so the search filter's hit is checked again against
                                            // every value the object holds.
                                            if (_Boundary == _Net)
                                            {
                                                // Perfect match
                                                _Found = true;
                                                _Result = _ResultEntry.GetDirectoryEntry();
                                                System.Diagnostics.Trace.WriteLine("Found SMS Site " + _Result.Name + " for IP Subnet " + _Net, "SearchSCCMBoundaries");
                                                break;
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        logger.DebugException($"Exception: {ex.Message}.", ex);
                                    }

                                    if (_Found)
                                    {
                                        break;
                                    }
                                }


                                if (!_Found)
                                {
                                    logger.Debug("IP Subnet not found with C-Class mask.");
                                    logger.Debug("Extend search to additional possible subnet masks.");

                                    _IpVal = IPAddress.Split('.');

                                    ArrayList _Masks = new ArrayList ();

                                    // The list starts with the /24, /16 and /8 style networks:
                                    // w.x.y.0, w.x.0.0 and w.0.0.0.
                                    _Masks.Add(_IpVal[0] + "." + _IpVal[1] + "." + _IpVal[2] + ".0");
                                    _Masks.Add(_IpVal[0] + "." + _IpVal[1] + ".0.0");
                                    _Masks.Add( _IpVal[0] + ".0.0.0");

                                    // For i = 2 to 7 the last octet minus one is rounded down to a
                                    // multiple of 256/i. Example, last octet 57: i = 2, 3, 4 give
                                    // 0 (already listed), i = 5 gives 51, i = 6 gives 43, i = 7
                                    // gives 37, so w.x.y.51, w.x.y.43 and w.x.y.37 are added. A
                                    // last octet of 0 stays 0.
                                    for (int i = 2; i <= 7; i++)
                                    {
                                        var _SubMask = Convert.ToInt32(_IpVal[3]);
                                        if (_SubMask > 0)
                                        {
                                            _SubMask -= 1;
                                            _SubMask = (int)System.Math.Round(Math.Floor(_SubMask / (256.0d / i)) * (256.0d / i));
                                        }
                                        var _Mask = _IpVal[0] + "." + _IpVal[1] + "." + _IpVal[2] + "." + Conversions.ToString(_SubMask);
                                        if (!_Masks.Contains(_Mask))
                                        {
                                            _Masks.Add(_Mask);
                                        }

                                    }

                                    // One OR filter covers every candidate network, so a single
                                    // search returns all site objects listing any of them.
                                    string ldap = "(&(objectClass=mSSMSSite)(|";

                                    foreach (string _Net2 in _Masks)
                                    {
                                        logger.Debug("Adding subnet {0}.");
                                        ldap = ldap + "(mSSMSRoamingBoundaries=" + _Net2 + ")";
                                    }

                                    ldap = ldap + "))";

                                    _Searcher = new DirectorySearcher(_SysMgt, ldap);

                                    logger.Debug("Executing query \"{0}\".", _Searcher.Filter.ToString());

                                    foreach (SearchResult _ResultEntry in _Searcher.FindAll())
                                    {

                                        try
                                        {
                                            foreach (object obj in _ResultEntry.Properties["mSSMSRoamingBoundaries"])
                                            {
                                                String _Boundary = Conversions.ToString(obj);
                                                // Masks are checked in list order for each boundary
                                                // value, so the first candidate matching a value
                                                // wins.
                                                foreach (string _Net2 in _Masks)
                                                {
                                                    if (_Boundary == _Net2)
                                                    {
                                                        _Found = true;
                                                        _Result = _ResultEntry.GetDirectoryEntry();
                                                        logger.Debug("Found SMS Site {0} for IP Subnet {1}.", _Result.Name, _Net2);
                                                        break;
                                                    }
                                                }

                                                if (_Found)
                                                {
                                                    break;
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            logger.DebugException($"Exception: {ex.Message}.", ex);
                                        }

                                        if (_Found)
                                        {
                                            break;
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.DebugException($"Exception: {ex.Message}.", ex);
                            }

                        }

                        if (!_Found)
                        {
                            logger.Debug("Not found in Subnets.");
                            logger.Debug("Search on Active Directory sites.");
                            try
                            {
                                // The last stage reuses GetSite; its site name, upper-cased, is
                                // searched as a boundary value, and the first matching site object
                                // is taken.
                                var _DCSite = GetSite(IPAddress);

                                if (!string.IsNullOrEmpty(_DCSite))
                                {

                                    // Check on AD Sites
                                    var _Searcher = new DirectorySearcher(_SysMgt, "(&(objectClass=mSSMSSite)(mSSMSRoamingBoundaries=" + _DCSite.ToUpper() + "))");

                                    logger.Debug("Executing query \"{0}\".", _Searcher.Filter.ToString());

                                    foreach (SearchResult _ResultEntry in _Searcher.FindAll())
                                    {
                                        _Found = true;
                                        _Result = _ResultEntry.GetDirectoryEntry();
                                        logger.Debug("Found SMS Site {0} for Active Directory site {1}.", _Result.Name, _DCSite);
                                        break;
                                    }
                                }
                                else
                                {
                                    logger.Debug("No Active Directory site found.");
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.DebugException($"Exception: {ex.Message}.", ex);
                            }
                        }

                    }
                    else
                    {
                        logger.Debug("No System Management Object available. Skipping further processing.");
                    }

                }
                catch (Exception ex)
                {
                    logger.DebugException($"Exception: {ex.Message}.", ex);
                }
            }

            if (!_Found)
            {
                System.Diagnostics.Trace.WriteLine("Unable not find SCCM Boundary for IP Address " + IPAddress, "SearchSCCMBoundaries");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns mSSMSSiteCode of the object found by SearchSCCMBoundaries, or an empty string
        /// when none matches.
        /// </summary>
        public string GetSCCMSiteCode(string IPAddress)
        {
            logger.Trace("entering method");
            logger.Debug("Get SCCM site code for IP Address {0}.", IPAddress);
            var _Result = string.Empty;
            if (!string.IsNullOrEmpty(IPAddress))
            {
                var _Site = SearchSCCMBoundaries(IPAddress);

                if (_Site != null)
                {
                    _Result = _Site.Properties["mSSMSSiteCode"][0].ToString();
                    logger.Debug("Found site code {0} for IP Address {1}.", _Result, IPAddress);
                }
            }
            else
            {
                logger.Warn("No IP Address supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Same lookup as GetSCCMSiteCode but reads mSSMSAssignmentSiteCode of the found object.
        /// </summary>
        public string GetSCCMAssignedSiteCode(string IPAddress)
        {
            logger.Trace("entering method");
            logger.Debug("Get SCCM Assigned Site Code for IP Address {0}.", IPAddress);

            var _Result = string.Empty;
            if (!string.IsNullOrEmpty(IPAddress))
            {
                var _Site = SearchSCCMBoundaries(IPAddress);

                if (_Site != null)
                {
                    _Result = _Site.Properties["mSSMSAssignmentSiteCode"][0].ToString();
                    logger.Debug("Found assigned site code {0} for IP Address {1}.", _Result, IPAddress);
                }
                else
                {
                    logger.Debug("No Site Code found.");
                }
            }
            else
            {
                logger.Warn("No IP Address supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns mSSMSMPName of the first mSSMSManagementPoint marked as default for the site
        /// code; the code is escaped before it enters the filter.
        /// </summary>
        public string GetSCCMSiteServer(string siteCode)
        {
            logger.Trace("entering method");
            logger.Debug("Get SCCM Site Server for site {0}.", siteCode);

            var _Result = "";
            if (!string.IsNullOrEmpty(siteCode))
            {
                var _SysMgt = GetSystemManagement();

                if (_SysMgt != null)
                {
                    try
                    {
                        // EscapeFilterValue keeps characters such as "*" or ")" in the code from
                        // changing the filter's structure.
                        var _Searcher = new DirectorySearcher(_SysMgt, "(&(objectClass=mSSMSManagementPoint)(mSSMSDefaultMP=TRUE)(mSSMSSiteCode=" + EscapeFilterValue(siteCode) + "))");

                        logger.Debug("Executing query \"{0}\".", _Searcher.Filter);

                        var _SiteServer = _Searcher.FindOne();

                        if (_SiteServer != null)
                        {
                            _Result = _SiteServer.Properties["mSSMSMPName"][0].ToString();
                            logger.Debug("Found Site Server {0} for site {1}.", _Result, siteCode);
                        }
                    }
                    catch (Exception ex)
                    {
                        logger.DebugException($"Exception: {ex.Message}.", ex);
                    }
                }
                else
                {
                    logger.Debug("No System Management Object available. Skipping further processing.");
                }
            }
            else
            {
                logger.Warn("No site code supplied. Skipping further processing.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns mSSMSMPName of every mSSMSServerLocatorPoint object under the System Management
        /// container; errors keep the names gathered so far.
        /// </summary>
        public List<string>  GetSCCMServerLocatorPoints()
        {
            logger.Trace("entering method");
            logger.Debug("Get ConfigMgr Server Locator Points from Active Directory.");

            List<string> _Result = new List<string>();
            var _SysMgt = GetSystemManagement();

            if (_SysMgt != null)
            {
                try
                {
                    var _Searcher = new DirectorySearcher(_SysMgt, "(objectClass=mSSMSServerLocatorPoint)");

                    logger.Debug("Executing query \"{0}\".", _Searcher.Filter);

                    foreach (SearchResult _Slp in _Searcher.FindAll())
                    {
                        _Result.Add(_Slp.Properties["mSSMSMPName"][0].ToString());
                        logger.Debug("Adding SLP {0} to Resultset.", _Slp.Properties["mSSMSMPName"][0].ToString());
                    }
                }
                catch (Exception ex)
                {
                    logger.DebugException($"Exception: {ex.Message}.", ex);
                }
            }
            else
            {
                logger.Debug("No System Management Object available. Skipping further processing.");
            }

            logger.Debug("leaving method");
            return _Result;
        }

        /// <summary>
        /// Binds the configured domain and returns the first object named "System Management" below
        /// it, or null when there is none or the search throws.
        /// </summary>
        private DirectoryEntry GetSystemManagement()
        {
            logger.Trace("entering method");

            logger.Debug("Get \"System Management\" Directory Entry.");

            DirectoryEntry _Result = null;

            var _Root = GetDirectoryEntry(_LdapDomain);
            if (_Root != null)
            {
                try
                {

                    var _Searcher = new DirectorySearcher(_Root, "(CN=System Management)");

                    logger.Debug("Executing query \"{0}\".", _Searcher.Filter);

                    var _SysMgt = _Searcher.FindOne();

                    if (_SysMgt != null)
                    {
                        _Result = _SysMgt.GetDirectoryEntry();
                        logger.Debug("Found \"System Management\" Container at \"{0}\".", _Result.Path);
                    }
                    else
                    {
                        logger.Warn("\"System Management\" Container not found. Active Directory not extended for ConfigMgr?");
                    }

                }
                catch (Exception ex)
                {
                    logger.DebugException($"Exception: {ex.Message}.", ex);
                }

            }

            logger.Debug("leaving method");
            return _Result;
        }

        /// <summary>
        /// Uses the domain root and limits computer names to 15 characters.
        /// </summary>
        public string GetObjectDistinguishedName(objectClass objectCls, string objectName)
        {
            logger.Trace("entering method");

            var _Result = GetObjectDistinguishedName(objectCls, objectName, "", true);

            logger.Trace("leaving method");
            return _Result;
        }

        public string GetObjectDistinguishedName(objectClass objectCls, string objectName, bool LimitedLenght)
        {
            logger.Trace("entering method");

            var _Result = GetObjectDistinguishedName(objectCls, objectName, "", LimitedLenght);

            logger.Trace("leaving method");
            return _Result;
        }

        public string GetObjectDistinguishedName(objectClass objectCls, string objectName, string Server)
        {
            logger.Trace("entering method");

            var _Result = GetObjectDistinguishedName(objectCls, objectName, Server, true);

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Searches from the domain or server root for the first object of the class whose name or
        /// DN matches, and returns its distinguished name, or an empty string when nothing matches
        /// or the search throws.
        /// </summary>
        public string GetObjectDistinguishedName(objectClass objectCls, string objectName, string Server, bool LimitedLength)
        {
            logger.Trace("entering method");

            logger.Debug("Get distinguished name for {0} \"{1}\" on Server \"{2}\".",objectCls.ToString(), objectName,Server);

            DirectoryEntry _Root;

            // An empty Server binds the configured domain; a Server alone binds that server's
            // default root.
            _Root = GetDirectoryEntry("", Server);

            string _Result = string.Empty;

            logger.Debug("Preparing AD Search.");
            var _Searcher = new DirectorySearcher(_Root);

            logger.Debug("Search Root is \"{0}\".", _Searcher.SearchRoot.Path);

            _Searcher.PropertiesToLoad.Add("distinguishedName");

            objectName = StripLDAP(objectName);

            switch (objectCls)
            {
                case objectClass.User:
                    _Searcher.Filter = "(&(objectClass=user)(|(cn=" + EscapeFilterValue(objectName) + ")(sAMAccountName=" + EscapeFilterValue(objectName) + ")(distinguishedName=" + EscapeFilterValue(objectName) + ")))";
                    break;
                case objectClass.Group:
                    _Searcher.Filter = "(&(objectClass=group)(|(cn=" + EscapeFilterValue(objectName) + ")(distinguishedName=" + EscapeFilterValue(objectName) + ")))";
                    break;
                case objectClass.Computer:
                    // Example: "WORKSTATION-ACCOUNTING01" (24 characters) becomes
                    // "WORKSTATION-ACC" when LimitedLength is set; otherwise the full name is
                    // searched.
                    if (objectName.Length > 15)
                    {
                        if (LimitedLength)
                        {
                            objectName = objectName.Substring(0, 15);
                            logger.Debug("Limited object name to \"{0}\".", objectName);
                        }
                    }
                    // A computer's sAMAccountName is its name followed by "$", so the filter adds
                    // the "$" itself.
                    _Searcher.Filter = "(&(objectClass=computer)(|(cn=" + EscapeFilterValue(objectName) + ")(distinguishedName=" + EscapeFilterValue(objectName) + ")(sAMAccountName=" + EscapeFilterValue(objectName) + "$)))";
                    break;
                // organizationalUnit matches only by DN; objectClass.All has no case here, so the
                // searcher keeps its default "(objectClass=*)" filter.
                case objectClass.organizationalUnit:
                    _Searcher.Filter = "(&(objectClass=organizationalUnit)(distinguishedName=" + EscapeFilterValue(objectName) + "))";
                    break;
            }

            logger.Debug("Executing query \"{0}\".", _Searcher.Filter.ToString());

            SearchResult _Found = null;

            try
            {
                // FindOne returns the first match only; when several objects share the name, which
                // one is returned depends on the server's result order.
                _Found = _Searcher.FindOne();
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message} .", ex);
            }

            if (_Found != null)
            {
                logger.Debug("Found object at path {0}. Get Directory Entry.", _Found.Path);
                var _DirObj = _Found.GetDirectoryEntry();

                if (_DirObj != null)
                {
                    // Try to get the distinguished name to see if the object has been found
                    _Result = Conversions.ToString(_DirObj.Properties["distinguishedName"].Value);
                    logger.Debug("Found distinguished name \"{0}\".", _Result);
                }
                else
                {
                    logger.Debug("Unable to get Directory Entry from Search Result. Skipping further processing.");
                }
            }
            else
            {
                logger.Debug("No object found. Unable to get distinguished name.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        public DirectoryEntry GetDirectoryEntry(string ObjectDN)
        {
            DirectoryEntry _Result = default;

            logger.Trace("entering method");

            logger.Debug("Get Directory Entry for ObjectDN \"{0}\".", ObjectDN);

            string _Path;

            if (string.IsNullOrEmpty(ObjectDN))
            {
                _Path = _LdapDomain;
                logger.Debug("No ObjectDN supplied. Using Domain {0}.", _Path);
            }
            else
            {
                _Path = ObjectDN;
            }

            try
            {
                if (!string.IsNullOrEmpty(_Username))
                {
                    logger.Debug("Getting Directory Entry for object {0} using configured credentials for user {1}.", _Path, _Username);
                    _Result = new DirectoryEntry(AddLDAP(_Path), _Username, _Password);
                }
                else
                {
                    logger.Debug("Getting Directory Entry for object {0}.", ObjectDN);
                    _Result = new DirectoryEntry(AddLDAP(_Path));
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception occured! Unable to get Directory Entry for ObjectDN \"{_Path}\".", ex);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Both values give "Server/ObjectDN", Server alone gives that server's root, and otherwise
        /// only ObjectDN is used, empty meaning the configured domain.
        /// </summary>
        public DirectoryEntry GetDirectoryEntry(string ObjectDN, string Server)
        {
            logger.Trace("entering method");

            DirectoryEntry _Result;

            if (!string.IsNullOrEmpty(Server) && !string.IsNullOrEmpty(ObjectDN))
            {
                logger.Debug("Getting Directory Entry for object {0} from Server {1}", ObjectDN, Server);
                _Result = GetDirectoryEntry(Server + "/" + ObjectDN);
            }
            else if (!string.IsNullOrEmpty(Server))
            {
                logger.Debug("Getting Root Entry for Server {0}.", Server);
                _Result = GetDirectoryEntry(Server);
            }
            else
            {
                _Result = GetDirectoryEntry(ObjectDN);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// The forest is taken from the domain returned by GetCurrentDomain, so it follows the
        /// configured domain and credentials; null when that domain is unavailable.
        /// </summary>
        public System.DirectoryServices.ActiveDirectory.Forest GetCurrentForest()
        {
            logger.Trace("entering method");

            logger.Debug("Get current Forest");

            System.DirectoryServices.ActiveDirectory.Forest _Result = null;

            try
            {
                var _CurrDomain = GetCurrentDomain();

                if (_CurrDomain != null)
                {
                    _Result = _CurrDomain.Forest;
                    logger.Debug("Found Forest {0} for Domain {1}.", _Result.Name, _CurrDomain.Name);
                }
                else
                {
                    logger.Warn("Unable to get current Domain.");
                }
            }
            catch (Exception ex)
            {
                logger.DebugException($"Exception: {ex.Message}.", ex);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Resolves a Domain object for the configured domain with the stored credentials when set.
        /// An empty _LdapDomain uses the process's current domain; any error returns null without
        /// logging.
        /// </summary>
        public System.DirectoryServices.ActiveDirectory.Domain GetCurrentDomain()
        {
            logger.Trace("entering method");

            System.DirectoryServices.ActiveDirectory.Domain _Result = null;

            try
            {
                if (!string.IsNullOrEmpty(_LdapDomain))
                {
                    var _DomainName = string.Empty;
                    if (_LdapDomain.Contains("DC="))
                    {
                        // Example: "DC=a,DC=b" becomes "a,b" after removing "DC=" and then "a.b"
                        // after replacing commas.
                        _DomainName = _LdapDomain.Replace("DC=", "").Replace(",", ".");
                    }
                    else
                    {
                        _DomainName = _LdapDomain;
                    }

                    if (!string.IsNullOrEmpty(_Username))
                    {
                        _Result = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(new DirectoryContext(DirectoryContextType.Domain, _DomainName, _Username, _Password));
                    }
                    else
                    {
                        _Result = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(new DirectoryContext(DirectoryContextType.Domain, _DomainName));
                    }
                }
                else
                {
                    _Result = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain();
                }
            }
            catch (Exception)
            {
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// rootDSE publishes the naming contexts of the server reached; GetConfigurationContainer
        /// reads from it.
        /// </summary>
        public DirectoryEntry GetRootEntry()
        {
            var _Root = GetDirectoryEntry("LDAP://rootDSE");
            return _Root;
        }

        /// <summary>
        /// Returns the configuration naming context entry, or null when rootDSE cannot be bound or
        /// lacks that property.
        /// </summary>
        public DirectoryEntry GetConfigurationContainer()
        {
            DirectoryEntry _Result = null;

            var _Root = GetRootEntry();

            if (_Root != null && _Root.Properties.Contains("configurationNamingContext"))
            {
                logger.Debug("ConfigurationNamingCOntext: {0}.", _Root.Properties["configurationNamingContext"][0].ToString());
                _Result = GetDirectoryEntry(_Root.Properties["configurationNamingContext"][0].ToString());
            }

            return _Result;
        }

        /// <summary>
        /// Returns the object's GUID as lower-case hyphenated text, or an empty string when the
        /// object does not exist; ParseAttributeValueObject instead returns upper case.
        /// </summary>
        public string ConvertDNtoGUID(string ObjectDN)
        {
            logger.Trace("entering method");

            logger.Debug("Get GUID of object \"{0}\".", ObjectDN);

            var _Result = string.Empty;
            // The existence check is static and runs as the process identity before the
            // credentialed bind below.
            if (Controller.Exists(ObjectDN))
            {
                var _ADObject = GetDirectoryEntry(ObjectDN);

                _Result = _ADObject.Guid.ToString();
                _ADObject.Dispose();
            }

            if (!string.IsNullOrEmpty(_Result))
            {
                logger.Debug("Returning GUID {0}.", _Result);
            }
            else
            {
                logger.Debug("No GUID found.");
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Returns the GUID as "\xx" pairs for use in LDAP filters, byte by byte in ToByteArray
        /// order, where the first three groups come out reversed. Example:
        /// "01020304-0506-0708-090a-0b0c0d0e0f10" gives
        /// "\04\03\02\01\06\05\08\07\09\0a\0b\0c\0d\0e\0f\10". Text that is not a GUID throws from
        /// the Guid constructor.
        /// </summary>
        public static string ConvertGuidToOctetString(string objectGuid)
        {
            byte[] guidInBytes;

            Guid objectGuidAsGuid = new Guid(objectGuid);
            guidInBytes = objectGuidAsGuid.ToByteArray();

            string convertedGuid = string.Empty;

            foreach (byte newByte in guidInBytes)
            {

                convertedGuid = convertedGuid + @"\" + newByte.ToString("x2");
            }

            return convertedGuid;

        }

        /// <summary>
        /// Binds by GUID and returns the object's distinguished name; there is no catch, so an
        /// unknown GUID throws out of this method when the property is read.
        /// </summary>
        public string ConvertGuidToDn(string GUID)
        {
            logger.Trace("entering method");
            String _Dn;

            _Dn = GUID;
            var _ADObject = GetDirectoryEntry("LDAP://<GUID=" + _Dn + ">");

            logger.Trace("leaving method");
            return _ADObject.Properties["distinguishedName"].Value.ToString();
        }

        /// <summary>
        /// Binds the object first; a bind failure returns false exactly like a missing attribute.
        /// </summary>
        public bool ContainsAttribute(string attributeName, string ObjectDN)
        {
            logger.Trace("entering method");

            bool _Result = false;

            var _Entry = GetDirectoryEntry(ObjectDN);
            if (_Entry != null)
            {

                _Result = ContainsAttribute(attributeName, _Entry);
            }
            else
            {
                logger.Warn("No Directory Entry found for object \"{0}\". Skipping further processing.", ObjectDN);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        /// <summary>
        /// Checks only the entry's property cache; a null entry returns false.
        /// </summary>
        public bool ContainsAttribute(string attributeName, DirectoryEntry Entry)
        {
            logger.Trace("entering method");

            bool _Result = false;

            if (Entry != null)
            {
                if (Entry.Properties.Contains(attributeName))
                {
                    _Result = true;
                    logger.Debug("Object \"{0}\" does contain attribute \"{1}\".", Entry.Name, attributeName);
                }
                else
                {
                    logger.Debug("Object \"{0}\" does not contain attribute \"{1}\".", Entry.Name, attributeName);
                }
            }
            else
            {
                logger.Warn("DirectoryEntry is empty. Skipping further processing.");
            }
            logger.Trace("leaving method");
            return _Result;
        }


        /// <summary>
        /// Binds a well-known container of the domain by its fixed WKGUID and returns its
        /// distinguished name, or an empty string for an unknown type.
        /// </summary>
        public string GetWellKnownObject(WKOType WellKnownObject, string Domain)
        {
            logger.Trace("entering method");

            var _Result = string.Empty;

            string _ObjectGuid;

            switch (WellKnownObject)
            {
                case WKOType.Computers:
                    // Each case supplies the fixed 32-digit, hyphen-free GUID text that the WKGUID
                    // binding syntax takes for that container.
                    _ObjectGuid = ("AA312825768811D1ADED00C04FD8D5CD");
                    break;
                case WKOType.DeletedObjects:
                    _ObjectGuid = "18E2EA80684F11D2B9AA00C04F79F805";
                    break;
                case WKOType.Users:
                    _ObjectGuid = "A9D1CA15768811D1ADED00C04FD8D5CD";
                    break;
                case WKOType.DomainControllers:
                    _ObjectGuid = "A361B2FFFFD211D1AA4B00C04FD7D83A";
                    break;
                case WKOType.LostAndFound:
                    _ObjectGuid = "AB8153B7768811D1ADED00C04FD8D5CD";
                    break;
                case WKOType.Systems:
                    _ObjectGuid = "AB1D30F3768811D1ADED00C04FD8D5CD";
                    break;
                case WKOType.Quotas:
                    _ObjectGuid = "6227F0AF1FC2410D8E3BB10615BB5B0F";
                    break;
                case WKOType.Infrastructure:
                    _ObjectGuid = "2FBAC1870ADE11D297C400C04FD8D5CD";
                    break;
                case WKOType.ProgramData:
                    _ObjectGuid = "09460C08AE1E4A4EA0F64AEE7DAA1E5A";
                    break;
                default:
                    logger.Warn("Supplied WellKnownObjectType {0} is invalid.", WellKnownObject.ToString());
                    return _Result;
            }


            if (string.IsNullOrEmpty(Domain))
            {
                // An empty Domain uses the configured domain converted by DomainDN.
                Domain = DomainDN(_LdapDomain);
            }

            DirectoryEntry _Wko = null;
            var _Str = string.Format("<WKGUID={0},{1}>", _ObjectGuid, Domain);

            _Wko = GetDirectoryEntry(_Str);

            if (_Wko != null)
            {

                _Result = _Wko.Properties["distinguishedName"][0].ToString();
                logger.Debug("Found WellKnownObject. Returning DN {0}.", _Result);
            }



            logger.Trace("leaving method");
            return _Result;
        }


        /// <summary>
        /// Static, so it binds as the process identity and ignores any instance credentials; a null
        /// or empty path is logged and returns false.
        /// </summary>
        public static bool Exists(string objectPath)
        {
            logger.Trace("entering method");

            logger.Debug("Check if object \"{0}\" exists in AD.", objectPath);

            bool _Result = false;

            if (!string.IsNullOrEmpty(objectPath))
            {
                if (DirectoryEntry.Exists(AddLDAP(objectPath)))
                {
                    _Result = true;
                }
            }
            else
            {
                logger.Warn("No path supplied. Skipping further processing.");
            }

            if (_Result)
            {
                logger.Debug("Object {0} does exist.", objectPath);
            }
            else
            {
                logger.Debug("Object {0} does not exist.", objectPath);
            }

            logger.Trace("leaving method");
            return _Result;
        }

        private static string StripLDAP(string LDAPPath)
        {
            logger.Trace("entering method");
            var _Result = LDAPPath;

            if (LDAPPath.StartsWith("LDAP://"))
            {
                _Result = LDAPPath.Substring(7, Strings.Len(LDAPPath) - 7);
                logger.Debug("Stripped LDAP:// from supplied LDAP Path \"{0}\".", LDAPPath);
            }
            logger.Trace("leaving method");
            return _Result;
        }

        private static string AddLDAP(string Path)
        {
            logger.Trace("entering method");
            var _Result = Path;

            if (!Path.StartsWith("LDAP://"))
            {
                _Result = "LDAP://" + Path;
                logger.Debug("Added LDAP:// to supplied Path \"{0}\".", Path);
            }
            logger.Trace("leaving method");
            return _Result;
        }

        // The domain as a distinguished name: the DNS name the constructors take from the current
        // domain (selravik.test) gives DC=selravik,DC=test; a distinguished name stays as it is.
        private static string DomainDN(string Domain)
        {
            return Domain.Contains("DC=") ? Domain : "DC=" + Domain.Replace(".", ",DC=");
        }

        /// <summary>
        /// Escapes the characters special in LDAP filters, backslash first for the same reason as
        /// in SearchObject; a null or empty value is returned unchanged.
        /// </summary>
        private static string EscapeFilterValue(string Value)
        {
            if (string.IsNullOrEmpty(Value))
            {
                return Value;
            }

            return Value.Replace(@"\", "\\5c").Replace("*", "\\2a").Replace("(", "\\28").Replace(")", "\\29").Replace("\0", "\\00");
        }

        /// <summary>
        /// Setting this changes the domain every later empty-path bind and domain lookup uses; the
        /// value is stored without any check.
        /// </summary>
        public string LDAPDomain
        {
            get
            {
                return _LdapDomain;
            }

            set
            {
                _LdapDomain = value;
            }
        }
    }
}
