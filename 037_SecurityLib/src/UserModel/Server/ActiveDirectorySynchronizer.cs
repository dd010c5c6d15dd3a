/*
 * Synchronizes users and groups held by a CUserManager with Active Directory: it renames,
 * re-describes or deletes users to match their AD accounts, and rebuilds group membership from AD
 * group nesting. The constructor takes a system-wide named semaphore, then caches every manager
 * group and user that has an AD ID in _adMembers and preloads their directory entries by
 * objectSid. AssociateAndSynchronizeUsers and SynchronizeGroupMembership then run against that
 * cache, the second recursing through AD parents and memoizing results in _processedMembers.
 * Changes stay pending in the manager until SaveChanges, CancelChanges or Dispose, which saves
 * only when no bulk pass failed.
 */
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Linq;
using Seer.BaseLibCS;
using Seer.DirectoryServices.ActiveDirectory;
using UserModel;
using System.Threading;

namespace UserModel.Server
{
    /// <summary>
    /// Holds a named semaphore for its lifetime so that only one instance at a time gets CanRun
    /// true; dispose it to release the name.
    /// </summary>
    class ActiveDirectorySynchronizer : IDisposable
    {
        private CUserManager _userManager;
        private DirectoryEntry _root;
        /// <summary>
        /// Local cache of directory entries, filled on demand by Populate calls and looked up by
        /// SID, account name or distinguished name.
        /// </summary>
        private Directory _directory;
        private Logger _logger;
        private Semaphore m_semaphore;
        /// <summary>
        /// True only when this instance's constructor created the named semaphore; false means
        /// another live instance already holds it.
        /// </summary>
        private bool m_canRun;
        /// <summary>
        /// Maps an AD SID to the manager user or group that carries it; groups are added before
        /// users, and the first member claiming a SID wins.
        /// </summary>
        private Dictionary<string, CUserModelBase> _adMembers = new Dictionary<string, CUserModelBase>();
        /// <summary>
        /// Memo of resolved parent lists keyed by AD SID, shared across every
        /// SynchronizeGroupMembership call on this instance; it is what stops the recursion from
        /// revisiting or looping on nested groups.
        /// </summary>
        private Dictionary<string, List<CUserGroupBase>> _processedMembers = new Dictionary<string, List<CUserGroupBase>>();
        /// <summary>
        /// Set only by the parameterless constructor, so changes are saved or cancelled on Dispose
        /// only when this instance created its own CUserManager.
        /// </summary>
        private bool _saveOnDispose;
        /// <summary>
        /// Records the exception from a failed bulk pass; Dispose cancels pending changes instead
        /// of saving when it is set.
        /// </summary>
        private Exception _ex;

        public ActiveDirectorySynchronizer(CUserManager userManager)
        {
            _logger = new Logger(this, FunctionalArea.FA_DATABASE);
            // Initial count 0 and maximum 1; the out flag reports whether the named semaphore was
            // newly created, and that flag alone decides CanRun.
            m_semaphore = new Semaphore(0, 1, "ValbenixADSync", out m_canRun);
            if (!this.m_canRun)
            {
                // Leaves _userManager, _root and _directory unset, so callers must check CanRun
                // first; Dispose skips saving because _userManager is null.
                return;
            }

            if (userManager == null)
            {
                _userManager = new CUserManager();
                // A manager created here is loaded before use so GetGroupList and GetUserList
                // return stored data.
                _userManager.Refresh();
            }
            else
            {
                _userManager = userManager;
            }

            _adMembers.Clear();

            using (CActiveDirectory adDirEntry = new CActiveDirectory())
            {
                _root = adDirEntry.Root;
            }

            _directory = new Directory();

            // Produces the filter template "(objectSid={0})"; the inner "{0}" is inserted
            // literally and filled later, giving e.g. "(objectSid=S-1-5-21-1-2-3-1105)".
            string format = String.Format("({0}={1})", "objectSid", @"{0}");
            foreach (var g in _userManager.GetGroupList(false))
            {
                if (g.HasActiveDirectoryAssociation)
                {
                    // quick check here to make sure we don`t try to associate to the same AD group twice
                    if (!_adMembers.ContainsKey(g.ActiveDirectoryID))
                    {
                        // If Add succeeds but Populate throws, the member stays in _adMembers and
                        // its directory entry is simply not preloaded; the error is logged and the
                        // loop continues.
                        try
                        {
                            _adMembers.Add(g.ActiveDirectoryID, _userManager.GetGroup(g.SecurityId));
                            _directory.Populate(_root, String.Format(format, g.ActiveDirectoryID));
                        }
                        catch (Exception ex)
                        {
                            AILog.Log(ex);
                        }
                    }
                    else
                    {
                        CUserModelBase cachedItem = _adMembers[g.ActiveDirectoryID];
                        // The later group with the same AD ID is left out of _adMembers, so it is
                        // never matched during membership synchronization.
                        AILog.Log(LogLevels.logERROR, "ActiveDirectorySynchronizer::ActiveDirectorySynchronizer", String.Format("The group {0} is already in the list of active directory members and has the same active directory ID as {1}. Group {1} won't be synchronized.", cachedItem.Name, g.Name));
                    }
                }
            }

            // Users are scanned after groups, so a user sharing an AD ID with a group is the one
            // logged and skipped.
            foreach (var u in _userManager.GetUserList())
            {
                if (u.HasActiveDirectoryAssociation)
                {
                    // quick check here to make sure we don`t try to associate to the same AD user twice
                    if (!_adMembers.ContainsKey(u.ActiveDirectoryID))
                    {
                        try
                        {
                            _adMembers.Add(u.ActiveDirectoryID, _userManager.GetUser(u.SecurityId));
                            _directory.Populate(_root, String.Format(format, u.ActiveDirectoryID));
                        }
                        catch (Exception ex)
                        {
                            AILog.Log(ex);
                        }
                    }
                    else
                    {
                        CUserModelBase cachedItem = _adMembers[u.ActiveDirectoryID];
                        AILog.Log(LogLevels.logERROR, "ActiveDirectorySynchronizer::ActiveDirectorySynchronizer", String.Format("The user {0} is already in the list of active directory members and has the same active directory ID as {1}.  User {1} won't be synchronized.", cachedItem.Name, u.Name));
                    }
                }
            }
            
        }

        public bool CanRun
        {
            // Reflects only the semaphore check made in the constructor.
            get { return m_canRun; }
        }

        public ActiveDirectorySynchronizer() : this (null)
        {
            // Runs after this(null) completes, so the instance owns the manager it created and
            // commits or discards its changes on Dispose.
            _saveOnDispose = true;
        }

        public void AssociateAndSynchronizeUsers()
        {
            _logger.Log(LogLevels.logINFORMATION, "AssociateAndSynchronizeUsers", "Preparing to synchronize users with Active Directory");
            if (this.CanRun)
            {
                try
                {
                    // Each call may delete the user or change its AD ID, Name, FullName and
                    // Description, and may add or remove _adMembers entries, which a later
                    // SynchronizeGroupMembership pass will see.
                    foreach (var user in this._userManager.GetUserList())
                    {
                        AssociateAndSynchronizeUser(user);
                    }
                }
                catch (Exception ex)
                {
                    // The failure is logged and kept in _ex before rethrowing, so Dispose will
                    // cancel rather than save the partial changes.
                    _logger.Log(LogLevels.logERROR, "AssociateAndSynchronizeUsers", "Error synchronizing user properties with Active Directory: {0}", ex);
                    _ex = ex;
                    throw;
                }
                this._logger.Log(LogLevels.logINFORMATION, "AssociateAndSynchronizeUsers", "Completed synchronizing users with Active Directory");
            }
            else
            {
                this._logger.BasicInfo("Not syncing users with AD because process is already running");
            }
        }

        /// <summary>
        /// Go through all of the user groups in the database and read the delegation AD group information.
        /// Add or remove the user or group to each AD delegation group.
        /// </summary>
        public void SynchronizeGroupMembership()
        {
            _logger.Log(LogLevels.logINFORMATION, "SynchronizeGroupMembership", "Preparing to synchronize group membership with Active Directory");
            if (this.CanRun)
            {
                // Go through all of the user groups (by looking at the cache built up in the constructor), and
                // make EVERYONE who should be in a delegation group a part of it.
                try
                {
                    // Iterates every cached member, mapped users and groups alike; nested AD
                    // groups without a mapping are reached through recursion in
                    // DetermineSeerParents.
                    foreach (var parent in _adMembers.Values)
                    {
                        var parentUser = parent as CUserBase;
                        // Mapped groups and non-admin users are processed; administrator users are
                        // skipped entirely, so their memberships are left as they are.
                        if (parentUser == null || !this._userManager.IsUserAdmin(parentUser))
                        {
                            // Looks only in the local cache; entries whose Populate failed in the
                            // constructor return null and are skipped.
                            DirectoryEntryInfo entry = _directory.GetEntryBySID(parent.ActiveDirectoryID);
                            if (entry != null)
                            {
                                // The returned parent list is not needed here; the call's side
                                // effect of updating the member's manager memberships is what
                                // matters.
                                this.SynchronizeGroupMembership(entry);
                                this.CacheGroupName(parent, entry);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    _logger.Log(LogLevels.logERROR, "SynchronizeGroupMembership", "Error synchronizing group membership with Active Directory: {0}", ex);
                    _ex = ex;
                    throw;
                }
                this._logger.Log(LogLevels.logINFORMATION, "SynchronizeGroupMembership", "Completed synchronizing group membership with Active Directory");
            }
            else
            {
                this._logger.BasicInfo("Not syncing groups with AD because process is already running");
            }
        }

        public void SaveChanges()
        {
            try
            {
                // SaveChanges(false) returns true when something was written and false when there
                // was nothing to save; any exception is logged and swallowed, not rethrown.
                if (this._userManager.SaveChanges(false))
                {
                    this._logger.Log(LogLevels.logINFORMATION, "SaveChanges", "Saved changes");
                }
                else
                {
                    this._logger.Log(LogLevels.logINFORMATION, "SaveChanges", "No changes required");
                }
            }
            catch (Exception e)
            {
                _logger.Log(LogLevels.logERROR, "SaveChanges", "Error saving changes: {0}", e);
            }
        }

        public void CancelChanges()
        {
            try
            {
                // Discards every pending change in the manager, including deletions and membership
                // edits made by earlier passes.
                this._userManager.CancelChanges();
                this._logger.Log(LogLevels.logINFORMATION, "CancelChanges", "Changes cancelled");
            }
            catch (Exception e)
            {
                _logger.Log(LogLevels.logERROR, "CancelChanges", "Error cancelling changes: {0}", e);
            }
        }

        public DirectoryEntryInfo AssociateAndSynchronizeUser(CUserBase user)
        {
            // Works on one user: refreshes its AD account by name, deletes it from the manager if
            // AD has no such account, otherwise copies the AD SID and attributes onto it; returns
            // the entry, or null after a deletion.
            this._logger.Log(LogLevels.logUSER, "AssociateAndSynchronizeUser", "AssociateAndSynchronizeUser called for {0}", user);

            // check to see if we're currently populated with a matching entry
            this._directory.PopulateUsers(this._root, user.Name, true);   //(PROD-2359) bool indicating that a user should be refreshed
            // Matches on the manager's current user name, so a renamed AD account is not found by
            // its old name.
            DirectoryEntryInfo entry = this._directory.GetEntryByAccountName(user.Name);

            if (entry == null)
            {
                this._logger.Log(LogLevels.logINFORMATION, "AssociateAndSynchronizeUser", "Deleting user {0} as it does not exist in AD", user);

                // Removes the SID key so a later SynchronizeGroupMembership pass does not process
                // a deleted user.
                if (user.ActiveDirectoryID != null)
                {
                    this._adMembers.Remove(user.ActiveDirectoryID);
                }
                // The deletion stays pending until the manager's changes are saved.
                this._userManager.DeleteUser(user);
                return null;
            }

            // The result only decides whether an update is logged; the entry is returned either
            // way.
            if (AssociateUserWithActiveDirectory(user, entry))
            {
                this._logger.Log(LogLevels.logINFORMATION, "AssociateAndSynchronizeUser", "Updated Active Directory association for {0}", user);
            }
            return entry;
        }

        /// <summary>
        /// Returns the mapped manager groups that should be the direct parents of the member behind
        /// this AD entry, and updates that member's memberships if it is mapped; results are
        /// memoized per SID, so each entry is resolved at most once per instance.
        /// </summary>
        public List<CUserGroupBase> SynchronizeGroupMembership(DirectoryEntryInfo entry)
        {
            List<CUserGroupBase> currentSeerParents;
            CUserModelBase seerMember = null;
            if (entry == null)
            {
                _logger.Log(LogLevels.logERROR, "SynchronizeGroupMembership", "Active Directory entry is null.");
                // A null entry yields an empty parent list, which callers treat as no mapped
                // parents.
                return new List<CUserGroupBase>();
            }

            if (_processedMembers.TryGetValue(entry.SID, out currentSeerParents))
            {
                this._logger.Log(LogLevels.logVERBOSE, "SynchronizeGroupMembership", "Member {0} already processed", entry.DistinguishedName);
                // Also catches cycles: DetermineSeerParents registers the SID before recursing, so
                // a group reached again through its own ancestors gets its partly built list
                // instead of recursing forever.
                return currentSeerParents;
            }

            this._logger.Log(LogLevels.logVERBOSE, "SynchronizeGroupMembership", "Processing member {0}", entry.DistinguishedName);

            // Find the associated seer member (if any)
            this._adMembers.TryGetValue(entry.SID, out seerMember);

            // build a list of the current seer parents that should be in AD
            currentSeerParents = this.DetermineSeerParents(entry);

            // Runs after the full parent list is built; for an unmapped entry seerMember is null
            // and nothing changes, but its parents still flow up to the caller.
            this.UpdateSymphonyMembership(seerMember, currentSeerParents);
            this._logger.Log(LogLevels.logVERBOSE, "SynchronizeGroupMembership", "Done processing member {0}", entry.DistinguishedName);
            return currentSeerParents;
        }

        /// <summary>
        /// Stores the AD display name on mapped groups only; users and null entries are ignored.
        /// </summary>
        public void CacheGroupName(CUserModelBase member, DirectoryEntryInfo entry)
        {
            var seerGroup = member as CUserGroup;
            if (seerGroup != null && entry != null)
            {
                seerGroup.ActiveDirectoryName = entry.Name;
                this._logger.Log(LogLevels.logVERBOSE, "CacheGroupName", "Cached group name for {0}", entry.DistinguishedName);
            }
        }

        /// <summary>
        /// Return the enumerator that contains the current membership list for the specified entry.
        /// </summary>
        private string[] GetAllAncestors(DirectoryEntryInfo entry)
        {
            // The list doubles as the visited set for the recursive walk, so each distinguished
            // name appears once and cycles terminate.
            List<string> ancestors = new List<string>();
            this.GetAllAncestors(entry.DistinguishedName, ancestors);

            // Adds the primary group and its own ancestors, which are not reached through the
            // parent lists the recursive walk follows, skipping any name already collected.
            List<string> ancestorsIncludingPrimaryGroup = this.GetPrimaryGroupAndAncestors(entry);
            AddToItemsListIfNotInList(ancestors, ancestorsIncludingPrimaryGroup);

            AILog.Log(LogLevels.logVERBOSE, "ActiveDirectorySynchronizer.GetAllAncestors " + entry.DistinguishedName + " Parents: ", String.Join("\n", ancestors));
            return ancestors.ToArray();
        }

        /// <summary>
        /// Depth-first walk that appends every transitive parent distinguished name of the named
        /// entry to ancestors.
        /// </summary>
        private void GetAllAncestors(String name, List<string> ancestors)
        {
            DirectoryEntryInfo entry = this._directory.GetEntry(name);
            if (entry == null)
            {
                // populate and try again
                this._directory.Populate(this._root, String.Format("({0}={1})", "distinguishedName", EscapeFilterValue(name)));
                entry = this._directory.GetEntry(name);
            }

            if (entry == null)
            {
                this._logger.Log(LogLevels.logERROR, "GetAllAncestors", "Could not find AD entry for {0}", name);
                // An entry that cannot be found ends this branch only; ancestors already collected
                // are kept.
                return;
            }

            foreach (string parent in entry.Parents)
            {
                // Checking before recursing means a parent reached by two paths is walked once.
                if (!ancestors.Contains(parent))
                {
                    ancestors.Add(parent);
                    GetAllAncestors(parent, ancestors);
                }
            }
        }

        /// <summary>
        /// Escapes LDAP filter specials as hex codes per RFC 4515; the backslash is replaced first
        /// so the backslashes added by later replacements are not escaped again, e.g. "a(b)"
        /// becomes "a\28b\29".
        /// </summary>
        private static string EscapeFilterValue(string value)
        {
            return value.Replace("\\", "\\5c").Replace("*", "\\2a").Replace("(", "\\28").Replace(")", "\\29").Replace("\0", "\\00");
        }

        /// <summary>
        /// Appends items missing from the list while keeping existing order; List.Contains makes
        /// this linear per item.
        /// </summary>
        private void AddToItemsListIfNotInList<T>(List<T> list, IEnumerable<T> itemsToAdd)
        {
            foreach (var item in itemsToAdd)
            {
                if (!list.Contains(item))
                {
                    list.Add(item);
                }
            }
        }

        private List<string> GetPrimaryGroupAndAncestors(DirectoryEntryInfo entry)
        {
            // A PrimaryGroupId of 0 means no primary group, giving an empty list.
            if (entry.PrimaryGroupId == 0) return new List<string>();
            DirectoryEntryInfo primaryGroup = GetPrimaryGroup(entry);
            if (primaryGroup == null)
            {
                AILog.Log(LogLevels.logERROR, "ActiveDirectorySynchronizer.GetPrimaryGroupAndAncestors", "Unable to find primary group for " + entry.DistinguishedName + " primaryGroupId " + entry.PrimaryGroupId);
                return new List<string>();
            }
            var list = new List<string> { primaryGroup.DistinguishedName };
            // Recursion continues through GetAllAncestors on the primary group, so its primary
            // group and nested parents are included too.
            list.AddRange(GetAllAncestors(primaryGroup));
            return list;
        }

        private DirectoryEntryInfo GetPrimaryGroup(DirectoryEntryInfo entry)
        {
            var primaryGroupSid = GetPrimaryGroupSid(entry.PrimaryGroupId, entry.SID);
            return GetDirectoryEntryInfoBySid(primaryGroupSid);
        }

        /// <summary>
        /// Builds the primary group's SID by keeping the user's SID up to its last hyphen and
        /// appending the group's relative ID, e.g. "S-1-5-21-1-2-3-1105" with 513 gives
        /// "S-1-5-21-1-2-3-513".
        /// </summary>
        private string GetPrimaryGroupSid(int primaryGroupId, string userSid)
        {
            //try to get domain SID minus the domain's RID
            if (string.IsNullOrEmpty(userSid) || !userSid.Contains("-"))
            {
                // An empty result makes GetDirectoryEntryInfoBySid return null, so callers treat
                // the primary group as not found.
                return String.Empty;
            }
            var lastHyphen = userSid.LastIndexOf("-");
            return userSid.Substring(0, lastHyphen + 1) + primaryGroupId;
        }

        private DirectoryEntryInfo GetDirectoryEntryInfoBySid(string sid)
        {
            if (string.IsNullOrEmpty(sid))
            {
                return null;
            }
            // Checks the local cache first and only queries the directory by objectSid when the
            // SID is not cached yet.
            var dirEntry = this._directory.GetEntryBySID(sid);
            if (dirEntry == null)
            {
                string filter = String.Format("({0}={1})", "objectSid", sid);
                _directory.Populate(this._root, filter);
                dirEntry = _directory.GetEntryBySID(sid);
            }
            return dirEntry;
        }
        
        /// <summary>
        /// Node parenting further in the chain that don`t have association should be ignored,
        /// Node parenting have association should be ignored if its unassociated parent has no association
        /// </summary>
        private List<CUserGroupBase> DetermineSeerParents(DirectoryEntryInfo entry)
        {
            // Collects the mapped groups this entry belongs to: a mapped AD parent is taken
            // directly, while an unmapped parent is passed through, contributing its own mapped
            // parents in its place.
            List<CUserGroupBase> currentSeerParents = new List<CUserGroupBase>();
            // Registered before any recursion so that cycles return this same list from
            // _processedMembers; the list is filled in place. A SID already registered here would
            // make Add throw, which SynchronizeGroupMembership prevents by checking the memo
            // first.
            this._processedMembers.Add(entry.SID, currentSeerParents);

            List<string> ancestors = entry.Parents.Cast<string>().ToList();
            // Only direct parents and the primary group are visited here; deeper levels are
            // reached through the recursive SynchronizeGroupMembership call on unmapped parents.
            DirectoryEntryInfo primaryGroup = entry.PrimaryGroupId == 0 ? null : this.GetPrimaryGroup(entry);
            if (primaryGroup != null && !ancestors.Contains(primaryGroup.DistinguishedName))
            {
                ancestors.Add(primaryGroup.DistinguishedName);
            }

            foreach (string parent in ancestors)
            {
                // A parent is looked up by distinguished name, then matched to a manager group by
                // SID.
                DirectoryEntryInfo adGroup = this._directory.GetEntry(parent);

                if (adGroup == null)
                {
                    // AD group down in the hierarchy of ActiveDirectoryEntry wasn`t yet populated. Populate and try again.
                    this._logger.Log(LogLevels.logVERBOSE, "DetermineSeerParents", "Populating directory with member {0}", parent);
                    string filter = String.Format("({0}={1})", "distinguishedName", EscapeFilterValue(parent));
                    this._directory.Populate(this._root, filter);

                    adGroup = this._directory.GetEntry(parent);
                    if (adGroup == null)
                    {
                        this._logger.Log(LogLevels.logERROR, "DetermineSeerParents", "Could not find AD entry for {0}", parent);
                        // An unresolvable parent is skipped; the remaining parents are still
                        // processed.
                        continue;
                    }
                    else
                    {
                        this._logger.Log(LogLevels.logVERBOSE, "DetermineSeerParents", "Found AD entry {0}", adGroup.CommonName);
                    }
                }

                CUserModelBase parentMember;
                // A mapped parent stops the walk on this branch, since that group's own parents
                // are resolved when it is processed in its own right.
                if (this._adMembers.TryGetValue(adGroup.SID, out parentMember))
                {
                    // This is one of the existing groups in the ad membership list
                    this._logger.Log(LogLevels.logVERBOSE, "DetermineSeerParents", "Adding cached Seer group {0} ({1}) as parent of {2}", parentMember.Name, adGroup.DistinguishedName, entry.DistinguishedName);
                    if (!currentSeerParents.Contains(parentMember as CUserGroup))
                    {
                        currentSeerParents.Add(parentMember as CUserGroup);
                    }
                }
                else
                {
                    // Process this group and all of its parents
                    foreach (var seerParent in this.SynchronizeGroupMembership(adGroup))
                    {
                        this._logger.Log(LogLevels.logVERBOSE, "DetermineSeerParents", "Adding Seer group {0} ({1}) as parent of {2}", seerParent.Name, adGroup.DistinguishedName, entry.DistinguishedName);
                        // Duplicate checks keep a group reachable through several paths from being
                        // listed twice.
                        if (!currentSeerParents.Contains(seerParent))
                        {
                            currentSeerParents.Add(seerParent);
                        }
                    }
                }
            }

            return currentSeerParents;
        }

        private void UpdateSymphonyMembership(CUserModelBase member, List<CUserGroupBase> parentList)
        {
            // Membership is changed only for members that have a manager counterpart.
            if (member == null)
            {
                return; // possible for this to be null when dealing with unmapped parents
            }

            // Compares current AD-associated direct parents (list 1) with the parents derived from
            // AD (list 2); parents without an AD association are excluded, so they are never
            // removed here.
            var listComparator = new ListComparator<CUserGroupBase>(member.DirectParents.OfType<CUserGroupBase>().Where(parent => parent.HasActiveDirectoryAssociation).ToList(), parentList);

            // The concrete type chooses the overload: users and groups use different manager calls
            // and rules.
            if (member is CUserBase)
            {
                this.UpdateSymphonyMembership(member as CUserBase, listComparator);
            }
            else
            {
                this.UpdateSymphonyMembership(member as CUserGroupBase, listComparator);
            }
        }

        private void UpdateSymphonyMembership(CUserBase user, ListComparator<CUserGroupBase> listComparator)
        {
            // remove user from any groups that they shouldn't be in
            foreach (CUserGroupBase group in listComparator.OnlyInList1)
            {
                this._logger.Log(LogLevels.logUSER, "UpdateSymphonyMembership", "{0} left group {1}", user, group);
                this._userManager.RemoveUserFromGroup(user, group);
            }

            // Administrators are never added to further groups, only removed from ones they no
            // longer belong to in AD.
            if (!this._userManager.IsUserAdmin(user))
            {
                // add user to any groups that they should be in
                foreach (CUserGroupBase group in listComparator.OnlyInList2)
                {
                    this._logger.Log(LogLevels.logUSER, "UpdateSymphonyMembership", "{0} joined group {1}", user, group);
                    this._userManager.AddUserToGroup(user, group);
                }                
            }
            else
            {
                this._logger.Log(LogLevels.logUSER, "UpdateSymphonyMembership", "{0} is an Administrator. Not joining any other groups.", user);
            }
        }

        private void UpdateSymphonyMembership(CUserGroupBase group, ListComparator<CUserGroupBase> listComparator)
        {
            // remove group from any groups that they shouldn't be in
            foreach (CUserGroupBase parent in listComparator.OnlyInList1)
            {
                this._logger.Log(LogLevels.logUSER, "UpdateSymphonyMembership", "{0} left group {1}", group, parent);
                this._userManager.RemoveGroupFromGroup(group, parent);
            }

            // add group to any groups that they should be in
            foreach (CUserGroupBase parent in listComparator.OnlyInList2)
            {
                this._logger.Log(LogLevels.logUSER, "UpdateSymphonyMembership", "{0} joined group {1}", group, parent);
                this._userManager.AddGroupToGroup(group, parent);
            }

            // A group mapped to AD keeps only AD-associated members, so any direct child user or
            // group without an AD association is removed from it.
            foreach (var child in group.DirectChildren)
            {
                var childMember = child as CUserModelBase;
                if (childMember.HasActiveDirectoryAssociation == false)
                {
                    if(childMember is CUserBase)
                    {
                        this._logger.Log(LogLevels.logUSER, "UpdateSymphonyMembership", "Removing user {0} from {1}", childMember, group);
                        this._userManager.RemoveUserFromGroup(childMember as CUserBase, group);
                    }
                    else if(childMember is CUserGroupBase)
                    {
                        this._logger.Log(LogLevels.logUSER, "UpdateSymphonyMembership", "Removing group {0} from {1}", childMember, group);
                        this._userManager.RemoveGroupFromGroup(childMember as CUserGroupBase, group);
                    }
                }
            }
        }

        public void Dispose()
        {
            // Runs the save-or-cancel step before the semaphore is released, so the next instance
            // cannot start until these changes are settled.
            this.Dispose(true);
            this.m_semaphore.Dispose();
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Only instances built with the parameterless constructor commit here, and only when
            // the constructor got past the semaphore check and set _userManager.
            if (disposing && this._saveOnDispose && this._userManager != null)
            {
                // A failure in either bulk pass sets _ex, so partial results are cancelled rather
                // than saved; SaveChanges and CancelChanges log their own errors and do not throw.
                if (_ex == null)
                {
                    SaveChanges();
                }
                else
                {
                    CancelChanges();
                }
            }
        }
        
        /// <summary>
        /// Copies the AD SID, account name, display name and description onto the user, changing
        /// only the properties that differ; returns the user's IsModified flag, which the caller
        /// uses only to decide whether to log.
        /// </summary>
        private bool AssociateUserWithActiveDirectory(CUserBase user, DirectoryEntryInfo entry)
        {
            // The logger wraps the property updates below and is disposed once they are done.
            using (new PropertyChangeLogger(user, this._logger, false))
            {
                // update the current association
                // Check only against modified in case value is still empty so it won`t update the hashmap _adMembers and use the previous key 
                if (String.Compare(user.ActiveDirectoryID, entry.SID) != 0)
                {
                    user.ActiveDirectoryID = entry.SID;
                    if (!this._adMembers.ContainsKey(user.ActiveDirectoryID))
                    {
                        this._adMembers.Add(user.ActiveDirectoryID, user);
                    }
                }
                // Name and FullName are compared ignoring case, so a case-only difference does not
                // mark the user modified.
                if (!String.Equals(user.Name, entry.AccountName, StringComparison.OrdinalIgnoreCase))
                {
                    user.Name = entry.AccountName;
                }
                if (!String.Equals(user.FullName, entry.Name, StringComparison.OrdinalIgnoreCase))
                {
                    user.FullName = entry.Name;
                }
                // Description uses a case-sensitive comparison, so a change in case alone is
                // copied over.
                if (String.Compare(user.Description, entry.Description) != 0)
                {
                    user.Description = entry.Description;
                }
            }
            return user.IsModified;
        }
    }
}
