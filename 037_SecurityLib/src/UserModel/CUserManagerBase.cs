/*
 * Keeps users and groups from a DataSet of user, group, link, settings and report tables, and
 * mirrors them as nodes in the directed graph held by the base CGraphManager, with each membership
 * an edge from member to containing group. LoadData gets the DataSet from the derived GetData,
 * adds every group and user node, then adds every membership edge. Edits check rights through
 * SecurityManager and change the graph inside a GraphTransaction. The overridden
 * InternalAssociateNodes, InternalDisassociateNodes, InternalAddNode and InternalRemoveNode keep
 * the link tables and the m_allUsers and m_allGroups caches in step with the graph. Pending row
 * and claim changes stay in memory until SaveChanges passes them to the derived SaveData and
 * SecurityClaimMaker, or CancelChanges rolls them back.
 */
using Seer.BaseLibCS;
using Seer.BaseLibCS.Graph;
using Seer.DataExtensions;
using Seer.Internationalization;
using Seer.Utilities;
using SecurityLib;
using SecurityLib.Server;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;

namespace UserModel
{
    #region Manager

    /// <summary>
    /// Abstract implementation of the user and group administration manager.
    /// This class was not designed to be instantiated either individually or
    /// from derivatives. The designers expect that managers will be 
    /// attained by using a service provider. 
    /// </summary>
    public abstract class CUserManagerBase : CGraphManager, ITrackChanges, ISecurityObjectManager, IResourceManager
    {
        #region Public static members.

        #region Table names and the like.
        /// <summary>
        /// These names are keys into the DataSet returned by GetData; LoadData looks up each table
        /// by name, so the data source must use the same names.
        /// </summary>
        protected const string TABLE_USER = "users";
        protected const string TABLE_USERGROUP = "UserGroup";
        protected const string TABLE_USERTOGROUP = "UserToUserGroup";
        protected const string TABLE_GROUPTOGROUP = "UserGroupToUserGroup";
        protected const string TABLE_SYSTEM_SETTINGS = "Settings";
        protected const string TABLE_REPORTS = "Reports";
        #endregion
        
        /// <summary>
        /// Resolved through GetGroup on every read. This loads the group with RootGroupID into the
        /// graph if it is not already there, and yields null when the group table has no row with
        /// that key.
        /// </summary>
        public UserModel.CUserGroupBase RootGroup { get { return GetGroup(RootGroupID); } }

        #endregion

        #region Static members.

        /// <summary>
        /// Gets the SecurityID of the root group.
        /// </summary>
        public static Guid RootNodeID
        {
            // A fixed GUID is parsed on every read. RootGroupID returns it, GetGroupList leaves
            // that group out, and AddGroupToGroup lets the admin group sit only under it.
            get
            {
                return Guid.Parse("55736572-7300-0000-0000-000000000000");
            }
        }

        #endregion

        #region Public members

        /// <summary>
        /// Starts with an empty delegate so OnReload can raise the event without a null check even
        /// when nobody has subscribed.
        /// </summary>
        public event EventHandler<EventArgs> Reload = delegate {};

        /// <summary>
        /// Loaded lazily from the AdminUserGroupID setting. When the setting is missing or does not
        /// parse, the id is Guid.Empty, the getter returns null, and the lookup is tried again on
        /// the next read. ClearData resets the cache so the first read after a reload reads the
        /// setting again.
        /// </summary>
        public CUserGroupBase AdministratorGroup
        {
            get
            {
                if (m_adminGroup == null)
                {
                    var groupId = GetAdminUserGroupID();
                    if (groupId != Guid.Empty)
                    {
                        using (var graphWriter = GetGraphWriter())
                        {
                            m_adminGroup = LoadUserGroup(graphWriter, groupId);
                        }
                    }
                }
                return m_adminGroup;
            }
            set
            {
                m_adminGroup = value;
                // The value must be non-null because its ID is read here. The setting row lives in
                // the DataSet, so it is persisted only when SaveChanges saves m_userData.
                SetManagerSetting("AdminUserGroupID", m_adminGroup.ID.ToString());
            }
        }

        /// <summary>
        /// Same lazy pattern as AdministratorGroup, driven by the DefaultUserGroupID setting;
        /// returns null until that setting names a group that exists.
        /// </summary>
        public CUserGroupBase SymphonyUsersGroup
        {
            get
            {
                if (m_nonAdminGroup == null)
                {
                    var groupId = GetDefaultUserGroupID();
                    if (groupId != Guid.Empty)
                    {
                        using (var graphWriter = GetGraphWriter())
                        {
                            m_nonAdminGroup = LoadUserGroup(graphWriter, groupId);
                        }
                    }
                }
                return m_nonAdminGroup;
            }
            set
            {
                m_nonAdminGroup = value;
                // Writes the DefaultUserGroupID setting that GetDefaultUserGroupID later reads;
                // the value must be non-null.
                SetManagerSetting("DefaultUserGroupID", m_nonAdminGroup.ID.ToString());
            }
        }

        /// <summary>
        /// Copies RootGroup.ImmediateChildren into a new list so callers can change the list
        /// without touching the graph; throws if RootGroup is null.
        /// </summary>
        public List<IDirectedGraphNode> TopLevelMembers
        {
            get
            {
                var members = new List<IDirectedGraphNode>();
                members.AddRange(RootGroup.ImmediateChildren);
                return members;
            }
        }

        #endregion

        #region Virtual members.

        public abstract CSecurityManagerBase SecurityManager { get; }
        /// <summary>
        /// SaveChanges, CancelChanges and LoadData set this to null to drop pending claims. Code
        /// here reads it again afterwards, so what a read returns after that is up to the derived
        /// class.
        /// </summary>
        public abstract ClaimMakerBase SecurityClaimMaker { get; set; }

        /// <summary>
        /// Retrieves the user and group data set.
        /// </summary>
        protected abstract DataSet GetData();

        /// <summary>
        /// Wraps a DataRow in a user object. It is called both for rows already in m_userTable and
        /// for detached rows from NewRow that CreateUser adds to the table afterwards.
        /// </summary>
        internal abstract CUserBase InstantiateUser(DataRow row);
        internal abstract CUserGroupBase InstantiateUserGroup(DataRow row);

        #endregion

        #region Protected virtual members.

        protected Seer.BaseLibCS.Logger m_logger;

        protected UserModel.CUserGroupBase m_adminGroup;
        protected UserModel.CUserGroupBase m_nonAdminGroup;

        /// <summary>
        /// LoadData gives this table a primary key on its first column so Find can look a key up;
        /// values are read and written in columns "K" and "V".
        /// </summary>
        protected DataTable m_managerSettings; //Used for internally stored admin and default group settings

        /// <summary>
        /// Replaced on every LoadData; ClearData disposes the previous instance first.
        /// </summary>
        protected DataSet m_userData;
        protected DataTable m_userTable;
        protected DataTable m_groupTable;
        protected DataTable m_userToGroupTable;
        protected DataTable m_groupToGroupTable;
        protected DataTable m_reportsTable;

        /// <summary>
        /// Keyed by SecurityId and filled by InternalAddNode. LoadUser and LoadUserGroup check
        /// these dictionaries first, so a node already here is reused rather than built again from
        /// its row.
        /// </summary>
        private Dictionary<Guid, CUserBase> m_allUsers = new Dictionary<Guid, CUserBase>();
        private Dictionary<Guid, CUserGroupBase> m_allGroups = new Dictionary<Guid, CUserGroupBase>();

        #endregion

        /// <summary>
        /// Constructs a new user manager.
        /// </summary>
        protected CUserManagerBase(NodeTypeDescriptor[] supportedTypes) : base (supportedTypes)
        {
            // Log lines from this class are tagged with the Security functional area.
            m_logger = new Seer.BaseLibCS.Logger(this, FunctionalArea.Security);

        }

        public virtual void Refresh()
        {
            // Discards all in-memory state, including unsaved changes and pending claims, before
            // raising Reload.
            LoadData();
            OnReload();
        }

        /// <summary>
        /// Saves any changes made by the current user and manager.
        /// </summary>
        public bool SaveChanges()
        {
            // Saves asynchronously by default.
            return SaveChanges(true);
        }

        public virtual bool SaveChanges(bool performAsynchronously)
        {
            // Table changes are written first, then pending claims are saved. The claim maker is
            // then set to null so the next edit starts with an empty set of claims.
            Boolean saved = SaveData(performAsynchronously);
            SecurityClaimMaker.Save(null, null);
            SecurityClaimMaker = null;
            return saved;
        }

        /// <summary>
        /// Cancels any changes made by the current user and manager
        /// </summary>
        public virtual void CancelChanges()
        {
            // The write lock keeps readers from seeing a half rolled-back state. Graph changes are
            // rejected first, then row changes, so both return to their last accepted state.
            using (GetWriteLock())
            {
                RejectChanges();
                SecurityClaimMaker = null;

                m_userData.RejectChanges();
            }
        }

        /// <summary>
        /// Copies the values under a read lock so callers can enumerate them while InternalAddNode
        /// or InternalRemoveNode changes the dictionary.
        /// </summary>
        protected CUserBase[] GetAllUsersSnapshot()
        {
            using (GetReadLock(false))
            {
                return m_allUsers.Values.ToArray();
            }
        }

        /// <summary>
        /// Returns a list of all users in the system.
        /// </summary>
        /// <returns>A list of all users in the system</returns>
        public IList<CUserBase> GetAllUsers()
        {
            return GetAllUsers(true, true);
        }

        /// <summary>
        /// With checkPermissions false the ViewUser check is skipped; ReassignUserReports uses this
        /// to find an administrator whatever the caller may see. With includeAdministrators false,
        /// users whose Parents contain AdministratorGroup are dropped.
        /// </summary>
        public IList<CUserBase> GetAllUsers(bool includeAdministrators, bool checkPermissions = true)
        {
            var users = new List<CUserBase>();
            foreach (var user in GetAllUsersSnapshot())
            {
                if (checkPermissions && !SecurityManager.HasRight(user, UserRight.ViewUser)) continue;
                if (!includeAdministrators && user.Parents.Contains(AdministratorGroup)) continue;
                users.Add(user);
            }
            return users;
        }

        protected CUserGroupBase[] GetAllGroupsSnapshot()
        {
            using (GetReadLock(false))
            {
                return m_allGroups.Values.ToArray();
            }
        }

        /// <summary>
        /// The root group is always left out. The admin group and SymphonyUsersGroup are left out
        /// unless includeSpecialGroups is true. A group the caller may not view is skipped, and
        /// when SecurityManager is null every group is skipped, so the result is empty.
        /// </summary>
        public IList<CUserGroupBase> GetAllGroups(bool includeSpecialGroups)
        {
            var groups = new List<CUserGroupBase>();
            foreach (var group in GetAllGroupsSnapshot())
            {
                if (group.Equals(RootGroup)) continue;
                if (!includeSpecialGroups && group.Equals(AdministratorGroup)) continue;
                if (!includeSpecialGroups && group.Equals(SymphonyUsersGroup)) continue;
                if (SecurityManager == null || !SecurityManager.HasRight(group, UserGroupRight.ViewGroup)) continue;
                groups.Add(group);
            }
            return groups;
        }

        /// <summary>
        /// Returns a list of all groups in the system.
        /// </summary>
        /// <returns>A list of all groups in the system</returns>
        public IList<CUserGroupBase> GetAllGroups()
        {
            return GetAllGroups(false);
        }


        /// <summary>
        /// Attempts to load user and group information from the database, including membership.
        /// This is normally done for tasks that need access to the entire dataset. 
        /// </summary>
        public void ForceLoadAllData()
        {
            m_logger.Log(LogLevels.Info, "ForceLoadAllData", "Loading all user and group information");

            //Start a session that we can use while we're cycling through all of the
            //users and groups to load their data.
            using (var graphWriter = GetGraphWriter())
            {
                // Group and user objects come from fresh rows filtered by view rights. Each load
                // adds a node only when IsInGraph says it is not already present, and also links
                // its neighbours.
                var groups = GetGroupList(true);
                var users = GetUserList();

                foreach (var group in groups)
                {
                    LoadUserGroup(graphWriter, group);
                }

                foreach (var user in users)
                {
                    LoadUser(graphWriter, user);
                }
            }
            m_logger.Log(LogLevels.Trace, "ForceLoadAllData", "Done loading all user and group information");
        }

        public virtual CUserBase CreateAdmin()
        {
            // Places the new user directly in the admin group, so the caller needs
            // AddMembersToGroup on that group.
            return CreateUser(AdministratorGroup);
        }


        /// <summary>
        /// Creates a new user and adds it to this manager.
        /// Call SaveChanges() to persist the new data to the database.
        /// </summary>
        /// <returns>The new user, if successful; null otherwise.</returns>
        public virtual CUserBase CreateUser(CUserGroupBase group)
        {
            // NewRow gives a detached row with the table schema; CreateUser adds it to
            // m_userTable.
            return CreateUser(InstantiateUser(m_userTable.NewRow()), group);
        }

        /// <summary>
        /// Copies every column of the current table schema by name from the given user's row, so
        /// that row must have each of those columns. The returned object is new and is not newUser
        /// itself.
        /// </summary>
        public virtual CUserBase RecreateUser(CUserBase newUser, CUserGroupBase group)
        {
            DataRow row = m_userTable.NewRow();
            foreach (DataColumn col in row.Table.Columns)
            {
                row[col.ColumnName] = newUser.RowData[col.ColumnName];
            }
            return CreateUser(InstantiateUser(row), group);
        }

        protected virtual CUserBase CreateUser(CUserBase newUser, CUserGroupBase group)
        {
            using (var graphWriter = GetGraphWriter())
            {
                // The right on the target group is checked before the row is added, so an
                // unauthorized call leaves the table and graph untouched.
                SecurityManager.DemandRight(group, UserGroupRight.AddMembersToGroup);

                m_userTable.Rows.Add(newUser.RowData);

                using (new GraphTransaction(this))
                {
                    AddUserToGraph(graphWriter, newUser);
                }

                // AddUserToGroup runs its own checks; because the user is new, it skips the
                // EditMembership check on the user.
                if (group != null)
                {
                    AddUserToGroup(newUser, group);
                }

                // Self-rights claims are queued in SecurityClaimMaker and are only written when
                // SaveChanges saves the claims.
                SetUserSelfRights(newUser);

                return newUser;
            }
        }

        public virtual CUserBase CreateUser()
        {
            // A null group means the user is created with no membership.
            return CreateUser((CUserGroupBase)null);
        }

        /// <summary>
        /// Deletes the specified user. 
        /// Call SaveChanges() to commit the changes in the database.
        /// </summary>
        /// <param name="user">The user to delete.</param>
        public virtual void DeleteUser(CUserBase user)
        {
            using (var graphWriter = GetGraphWriter())
            {

                // The DeleteUser right is demanded even when the user is already deleted; in that
                // case nothing else happens.
                SecurityManager.DemandRight(user, UserRight.DeleteUser);

                if (!user.IsDeleted)
                {
                    using (new GraphTransaction(this))
                    {
                        RemoveUserFromGraph(graphWriter, user);
                    }
                    // Only users that have already been saved can own stored reports, so new users
                    // skip the report cleanup.
                    if (user.IsNewUser == false)
                    {
                        RemoveUnusedUserReports(user);
                    }

                    SecurityClaimMaker.RemoveClaimsAgainstResource(user.SecurityId);

                    // Marks the row Deleted so the next save removes it; for a row added since the
                    // last AcceptChanges, DataRow.Delete removes it from the table outright.
                    user.RowData.Delete();
                }
            }
        }

        public virtual void ReassignUserReports(CUserBase user, CUserBase newUser)
        {
            using (GetWriteLock())
            {
                // Only reports that are scheduled or shared are handed over; the others are left
                // for DeleteUserReports.
                string sel = string.Format("Owner='{0}' AND (Scheduled = 1 OR Shared = 1)", user.SecurityId);
                DataRow[] rows = m_reportsTable.Select(sel);

                if (rows.Length > 0 && newUser == null)
                {
                    // When reports need a new owner and none was given, the first administrator
                    // found among all users is chosen, with no view-permission filtering.
                    newUser = GetAllUsers(true, false).Where((u) => IsUserAdmin(u)).FirstOrDefault();
                }

                foreach (DataRow user_data in rows)
                {
                    user_data["Owner"] = newUser.SecurityId;
                    // The translated format takes the report's old name as {0} and the departing
                    // user's name as {1}.
                    user_data["Name"] = String.Format(Translator.GetString(ResourceID.T_Reassigned_Reports_When_User_Deleted), user_data["Name"], user.Name);
                }
            }
        }

        public virtual void DeleteUserReports(CUserBase user)
        {
            using (GetWriteLock())
            {
                // Select skips rows already marked Deleted. When called after ReassignUserReports,
                // the reassigned rows now name a different owner, so only the non-scheduled,
                // non-shared reports remain here to delete.
                string sel = string.Format("Owner='{0}'", user.SecurityId);
                DataRow[] rows = m_reportsTable.Select(sel);

                foreach (DataRow user_data in rows)
                {
                    user_data.Delete();
                }
            }
        }

        /// <summary>
        /// Creates a new group and adds it to this manager.
        /// Call SaveChanges() to persist the new data to the database.
        /// </summary>
        /// <returns>The new group, if successful; null otherwise.</returns>
        public virtual CUserGroupBase CreateGroup(CUserGroupBase parentGroup)
        {
            // Same pattern as CreateUser: a detached row is wrapped, then added to m_groupTable.
            return CreateGroup(InstantiateUserGroup(m_groupTable.NewRow()), parentGroup);
        }

        public virtual CUserGroupBase RecreateGroup(CUserGroupBase newGroup, CUserGroupBase parentGroup)
        {
            // Copies every column by name from the given group's row into a fresh row, as
            // RecreateUser does for users.
            DataRow row = m_groupTable.NewRow();
            foreach (DataColumn col in row.Table.Columns)
            {
                row[col.ColumnName] = newGroup.RowData[col.ColumnName];
            }
            return CreateGroup(InstantiateUserGroup(row), parentGroup);
        }

        protected virtual CUserGroupBase CreateGroup(CUserGroupBase newGroup, CUserGroupBase parentGroup)
        {
            using (var graphWriter = GetGraphWriter())
            {
                try
                {
                    //	If you don't have explicit parent, then it's the root
                    if (parentGroup == null)
                    {
                        // When RootGroup is also null, the group is added with no parent and
                        // without self rights.
                        parentGroup = RootGroup;
                    }

                    // The row and graph node are added before the right on the parent is demanded,
                    // so a refusal relies on the catch below to undo them.
                    m_groupTable.Rows.Add(newGroup.RowData);

                    using (new GraphTransaction(this))
                    {
                        AddGroupToGraph(graphWriter, newGroup);
                    }

                    if (parentGroup != null)
                    {

                        SecurityManager.DemandRight(parentGroup, UserGroupRight.AddMembersToGroup);

                        // AddGroupToGroup checks rights again and enforces the admin-group
                        // placement rules.
                        AddGroupToGroup(newGroup, parentGroup);

                        SetGroupSelfRights(newGroup);
                    }
                }
                catch (UnauthorizedAccessException)
                {
                    // CancelChanges rolls back every pending change in the manager, not only this
                    // group, before the exception is passed on.
                    CancelChanges();
                    throw;
                }

                return newGroup;
            }
        }

        /// <summary>
        /// Deletes the specified group. 
        /// Call SaveChanges() to commit the changes to the database.
        /// </summary>
        /// <param name="group">The group to delete.</param>
        public virtual void DeleteGroup(CUserGroupBase group)
        {
            using (var graphWriter = GetGraphWriter())
            {
                // A group that is already deleted returns without any right check.
                if (!group.IsDeleted)
                {
                    SecurityManager.DemandRight(group, UserGroupRight.DeleteGroup);

                    using (new GraphTransaction(this))
                    {
                        RemoveGroupFromGraph(graphWriter, group);
                    }

                    // Claims that name this group as the resource are dropped; the change is saved
                    // with the next SaveChanges.
                    SecurityClaimMaker.RemoveClaimsAgainstResource(group.SecurityId);

                    group.RowData.Delete();
                }
            }
        }

        /// <summary>
        /// Adds the specified user to the specified group.
        /// </summary>
        /// <param name="user">User to add</param>
        /// <param name="group">Group to add them to</param>
        public virtual void AddUserToGroup(CUserBase user, CUserGroupBase group)
        {
            using (var graphWriter = GetGraphWriter())
            {
                // Both ends are loaded first so that both are nodes in the graph before the edge
                // is made.
                LoadUser(graphWriter, user.SecurityId);
                LoadUserGroup(graphWriter, group.SecurityId);

                SecurityManager.DemandRight(group, UserGroupRight.AddMembersToGroup);

                // A new user has no stored membership yet, so only saved users need EditMembership
                // on themselves.
                if (user.IsNewUser == false)
                {
                    SecurityManager.DemandRight(user, UserRight.EditMembership);
                }

                using (new GraphTransaction(this))
                {
                    // The association ends in InternalAssociateNodes, which adds the matching
                    // UserToUserGroup row.
                    graphWriter.AssociateNodes(user, group);
                }
            }
        }

        /// <summary>
        /// Removes the specified user from the specified group.
        /// </summary>
        /// <param name="user">User to remove</param>
        /// <param name="group">Group to remove them from</param>
        public virtual void RemoveUserFromGroup(CUserBase user, CUserGroupBase group)
        {
            using (var graphWriter = GetGraphWriter())
            {
                LoadUser(graphWriter, user.SecurityId);
                LoadUserGroup(graphWriter, group.SecurityId);

                // Removal needs rights on both ends, whether or not the user is new.
                SecurityManager.DemandRight(group, UserGroupRight.RemoveMembersFromGroup);
                SecurityManager.DemandRight(user, UserRight.EditMembership);

                using (new GraphTransaction(this))
                {
                    graphWriter.DisassociateNodes(user, group);
                }
            }
        }

        public virtual void MakeUserAdmin(CUserBase user)
        {
            using (var graphWriter = GetGraphWriter())
            {
                LoadUser(graphWriter, user.SecurityId);

                // EditMembership is demanded even when the user is already an admin and nothing
                // else changes.
                SecurityManager.DemandRight(user, UserRight.EditMembership);

                try
                {
                    //	If you're not an admin, you will be
                    if (!IsUserAdmin(user))
                    {
                        // Promotion also needs EditSecurity because all existing claims held by
                        // the user are cleared and self rights are applied again.
                        SecurityManager.DemandRight(user, UserRight.EditSecurity);

                        RemoveExistingSecurity(user);

                        SetUserSelfRights(user);

                        // Every direct group membership is removed, and each removal needs
                        // RemoveMembersFromGroup on that group, so the user ends up only in the
                        // admin group.
                        foreach (var group in user.ImmediateParents)
                        {
                            LoadUserGroup(graphWriter, group.SecurityId);
                            SecurityManager.DemandRight(group, UserGroupRight.RemoveMembersFromGroup);
                            using (new GraphTransaction(this))
                            {
                                graphWriter.DisassociateNodes(user, group);
                            }
                        }

                        SecurityManager.DemandRight(AdministratorGroup, UserGroupRight.AddMembersToGroup);

                        using (new GraphTransaction(this))
                        {
                            graphWriter.AssociateNodes(user, AdministratorGroup);
                        }

                    }
                }
                catch (UnauthorizedAccessException)
                {
                    // Any refusal partway through rolls back all pending manager changes,
                    // including claims and memberships already changed in this call.
                    CancelChanges();
                    throw;
                }
            }
        }

        private void RemoveExistingSecurity(CUserBase user)
        {
            // For each profile, every claim the user holds as principal is queued again as
            // Unspecified. This clears each allow or deny without removing the claim entry, until
            // the claim maker is saved.
            var claimMaker = new ClaimMaker();
            //Clear existing securities 
            foreach (var profile_id in SecurityManager.GetProfileIds())
            {
                var claims = SecurityManager.GetClaimsForPrincipal(user.ID, profile_id);

                foreach (var claim in claims)
                {
                    SecurityClaimMaker.MakeClaim(user.ID, claim.ResourceID, profile_id, claim.Right.ID, Permission.Unspecified);
                }
            }
        }

        /// <summary>
        /// Removes the admin group affiliation from this user. The user
        /// will only get added to a standard user branch of the group hierarchy.
        /// </summary>
        /// <param name="user"></param>
        public virtual void MakeUserNonAdmin(CUserBase user)
        {
            // All direct memberships are removed, not only the admin one, and the user is then
            // placed in SymphonyUsersGroup; that group must be non-null.
            using (var graphWriter = GetGraphWriter())
            {
                LoadUser(graphWriter, user.SecurityId);

                SecurityManager.DemandRight(user, UserRight.EditMembership);

                try
                {
                    //	If you are an admin
                    if (IsUserAdmin(user))
                    {
                        //	Remove all group affiliations.
                        foreach (var group in user.ImmediateParents)
                        {
                            LoadUserGroup(graphWriter, group.SecurityId);
                            SecurityManager.DemandRight(group, UserGroupRight.RemoveMembersFromGroup);
                            using (new GraphTransaction(this))
                            {
                                graphWriter.DisassociateNodes(user, group);
                            }
                        }

                        SecurityManager.DemandRight(SymphonyUsersGroup, UserGroupRight.AddMembersToGroup);
                        //Add to the Symphony users group so that they still have the default roles. 
                        using (new GraphTransaction(this))
                        {
                            graphWriter.AssociateNodes(user, SymphonyUsersGroup);
                        }
                    }
                }
                catch (UnauthorizedAccessException)
                {
                    CancelChanges();
                    throw;
                }
            }
        }

        public bool IsUserAdmin(CUserBase user)
        {
            // Null user or no configured admin group means not an admin.
            if (user == null)
            {
                return false;
            }
            if (AdministratorGroup == null)
            {
                return false;
            }
            // Only direct membership counts. A user in a subgroup of the admin group yields false
            // here.
            return IsUserInGroup(user, AdministratorGroup);
        }

        public bool IsGroupAdmin(CUserGroupBase group)
        {
            if (group == null)
            {
                return false;
            }
            if (AdministratorGroup == null)
            {
                return false;
            }
            // True for the admin group itself or a direct child of it; a grandchild of the admin
            // group yields false.
            if (group.ID == AdministratorGroup.ID)
            {
                return true;
            }
            return IsGroupInGroup(group, AdministratorGroup);
        }

        /// <summary>
        /// Affiliates this group with the specified parent group.
        /// </summary>
        /// <param name="group"></param>
        /// <param name="parentGroup"></param>
        public virtual void AddGroupToGroup(CUserGroupBase group, CUserGroupBase parentGroup)
        {
            using (var graphWriter = GetGraphWriter())
            {
                LoadUserGroup(graphWriter, group.SecurityId);
                LoadUserGroup(graphWriter, parentGroup.SecurityId);

                SecurityManager.DemandRight(parentGroup, UserGroupRight.AddMembersToGroup);

                //Some groups are new and don't have ids yet
                if (!group.IsNewGroup)
                {
                    SecurityManager.DemandRight(group, UserGroupRight.EditMembership);
                }


                //Symphony users group can't be in the admin group				
                if (SymphonyUsersGroup != null)
                {
                    if (group.ID.Equals(SymphonyUsersGroup.ID))
                    {
                        if (AdministratorGroup != null)
                        {
                            if (parentGroup.ID.Equals(AdministratorGroup.ID))
                            {
                                throw new UnauthorizedAccessException(Translator.GetString(ResourceID.T_Global_AccessExceptionUsersCantBeAddedToAdminGroup));
                            }
                        }
                    }
                }

                //Admin group can only go in root. 
                if (AdministratorGroup != null)
                {
                    if (group.ID.Equals(AdministratorGroup.ID))
                    {
                        if (!parentGroup.ID.Equals(RootGroupID))
                        {
                            throw new InvalidOperationException(Translator.GetString(ResourceID.T_Global_OperationExceptionRootGroup));
                        }
                    }
                }

                // Both placement rules are checked after the rights, so a caller without rights
                // gets the rights failure first.
                using (new GraphTransaction(this))
                {
                    graphWriter.AssociateNodes(group, parentGroup);
                }
            }
        }

        /// <summary>
        /// Removes membership of this group from the specified parent group.
        /// </summary>
        /// <param name="group"></param>
        /// <param name="parentGroup"></param>
        public virtual void RemoveGroupFromGroup(CUserGroupBase group, CUserGroupBase parentGroup)
        {
            using (var graphWriter = GetGraphWriter())
            {
                LoadUserGroup(graphWriter, group.SecurityId);
                LoadUserGroup(graphWriter, parentGroup.SecurityId);

                // Needs rights on both the parent and the member group, whether or not the group
                // is new.
                SecurityManager.DemandRight(parentGroup, UserGroupRight.RemoveMembersFromGroup);
                SecurityManager.DemandRight(group, UserGroupRight.EditMembership);

                using (new GraphTransaction(this))
                {
                    graphWriter.DisassociateNodes(group, parentGroup);
                }
            }
        }

        /// <summary>
        /// Returns the list of users managed by this manager.
        /// The list is a snapshot of the data at the time of the call. It is not updated if members are added or removed.
        /// </summary>
        /// <returns></returns>
        public CUserBase[] GetUserList()
        {
            // Builds a new user object from every row rather than reusing graph nodes. Objects the
            // caller may not view are disposed, so each returned object is separate from the
            // graph's nodes.
            using (GetReadLock(true))
            {
                var list = new List<CUserBase>();

                foreach (DataRow row in m_userTable.Rows)
                {
                    var user = InstantiateUser(row);

                    if (SecurityManager.HasRight(user, UserRight.ViewUser))
                    {
                        list.Add(user);
                    }
                    else
                    {
                        user.Dispose();
                    }
                }

                return list.ToArray();
            }
        }

        /// <summary>
        /// Returns the list of groups managed by this manager.
        /// The list is a snapshot of the data at the time of the call. It is not updated if members are added or removed.
        /// </summary>
        /// <returns></returns>
        public CUserGroupBase[] GetGroupList(bool filterByUserAccess)
        {
            // With filterByUserAccess false, every group except the root is returned; the root
            // object is disposed when it is reached.
            using (GetReadLock(true))
            {
                var list = new List<CUserGroupBase>();

                foreach (DataRow row in m_groupTable.Rows)
                {
                    var group = InstantiateUserGroup(row);

                    if (!filterByUserAccess || SecurityManager.HasRight(group, UserGroupRight.ViewGroup))
                    {
                        if (group.ID != RootGroupID)
                        {
                            list.Add(group);
                        }
                        else
                        {
                            group.Dispose();
                        }
                    }
                }

                return list.ToArray();
            }
        }


        /// <summary>
        /// Attempt to create and return a CUserInfo object for 
        /// the specified userID. If there is no such user, then 
        /// null is returned. If a user is returned, then it is
        /// the caller's responsibility to dispose the object properly.
        /// </summary>
        /// <param name="userID"></param>
        /// <returns></returns>
        internal UserModel.CUserBase GetUser(System.Guid userID)
        {
            // Returns the cached node when present, otherwise loads it from its row; yields null
            // when no row has that SecurityID.
            using (var graphWriter = GetGraphWriter())
            {
                return LoadUser(graphWriter, userID);
            }
        }

        /// <summary>
        /// Attempt to create and return a CUserGroupInfo object for 
        /// the specified groupID. If there is no such group, then 
        /// null is returned. If a group is returned, then it is
        /// the caller's responsibility to dispose the object properly.
        /// </summary>
        /// <param name="groupID"></param>
        /// <returns></returns>
        internal UserModel.CUserGroupBase GetGroup(System.Guid groupID)
        {
            using (var graphWriter = GetGraphWriter())
            {
                return LoadUserGroup(graphWriter, groupID);
            }

        }

        public bool DoesUserExist(string userName)
        {
            // Looks the name up in the LoginId column; a match also loads the user into the graph.
            return GetUser(userName) != null;
        }
        public bool DoesUserExist(Guid userId)
        {
            return GetUser(userId) != null;
        }
        public bool DoesGroupExist(Guid groupId)
        {
            return GetGroup(groupId) != null;
        }

        /// <summary>
        /// Tests whether the specified user is a member of the specified group.
        /// </summary>
        /// <param name="user"></param>
        /// <param name="group"></param>
        /// <returns></returns>
        public bool IsUserInGroup(CUserBase user, CUserGroupBase group)
        {
            // Both are loaded first so the edge test sees them as graph nodes; only a direct edge
            // counts.
            using (var graphWriter = GetGraphWriter())
            {
                LoadUser(graphWriter, user.SecurityId);
                LoadUserGroup(graphWriter, group.SecurityId);

                // Tests membership for direct membership via an association.
                return graphWriter.AssociationExists(user, group);
            }
        }

        /// <summary>
        /// Tests whether the specified group is a member of the specified group.
        /// </summary>
        /// <param name="group"></param>
        /// <param name="parentGroup"></param>
        /// <returns></returns>
        public bool IsGroupInGroup(CUserGroupBase group, CUserGroupBase parentGroup)
        {
            using (var graphWriter = GetGraphWriter())
            {

                LoadUserGroup(graphWriter, group.SecurityId);
                LoadUserGroup(graphWriter, parentGroup.SecurityId);

                // Tests membership for direct membership via an association.
                return graphWriter.AssociationExists(group, parentGroup);
            }
        }

        /// <summary>
        /// Returns the list of members for the specified group.
        /// </summary>
        /// <param name="group"></param>
        /// <param name="bDirectOnly">Only return direct members(true); else return all nested members(false).</param>
        /// <returns></returns>
        public CUserModelBase[] GetMembers(CUserGroupBase group, bool bDirectOnly)
        {
            using (var graphWriter = GetGraphWriter())
            {
                // Keyed by member ID, so a member reached through two nested groups is kept once
                // and the array comes out sorted by Guid.
                var members = new SortedList<Guid, CUserModelBase>();

                LoadUserGroup(graphWriter, group.SecurityId);

                // bDirectOnly is inverted into the recursion flag.
                GetMembers(graphWriter, group, !bDirectOnly, members);

                CUserModelBase[] membershipList = new CUserModelBase[members.Count];
                members.Values.CopyTo(membershipList, 0);

                return membershipList;
            }
        }

        /// <summary>
        /// Returns the list of groups for which the specified user or group is a direct member.
        /// </summary>
        /// <param name="userOrGroup"></param>
        /// <param name="bDirectOnly">Only return direct memberships(true); else return all indirect memberships as well(false).</param>
        /// <returns></returns>
        public CUserGroupBase[] GetMembership(CUserModelBase userOrGroup, bool bDirectOnly)
        {
            using (var graphWriter = GetGraphWriter())
            {
                var membership = new SortedList<Guid, CUserGroupBase>();

                // Only the concrete type decides what is loaded; an object of any other type is
                // passed on without loading.
                if (userOrGroup is UserModel.CUserBase)
                {
                    LoadUser(graphWriter, userOrGroup.SecurityId);
                }
                else if (userOrGroup is UserModel.CUserGroupBase)
                {
                    LoadUserGroup(graphWriter, userOrGroup.SecurityId);
                }

                GetMembership(graphWriter, userOrGroup, !bDirectOnly, membership);

                CUserGroupBase[] membershipList = new CUserGroupBase[membership.Count];
                membership.Values.CopyTo(membershipList, 0);

                return membershipList;
            }
        }

        public void RemoveUnusedUserReports(CUserBase toRemove, CUserBase reassignTo)
        {
            if (toRemove == null)
            {
                throw new ArgumentNullException("toRemove");
            }

            // Order matters: scheduled and shared reports are first moved to the new owner, then
            // every report still owned by toRemove is deleted.
            ReassignUserReports(toRemove, reassignTo);
            DeleteUserReports(toRemove);
        }

        protected Guid GetDefaultUserGroupID()
        {
            var id = Guid.Empty;
            try
            {
                const string defaultUserGroupIDKey = "DefaultUserGroupID";
                // A missing setting yields the Guid.Empty string and so an empty id. An unparsable
                // value, or settings not loaded yet, throws; the exception is caught, logged at
                // Trace, and Guid.Empty is returned.
                id = (new Guid(GetManagerSetting(defaultUserGroupIDKey, Guid.Empty.ToString())));
            }
            catch (Exception e)
            {
                m_logger.Log(LogLevels.Trace, "GetAdminUserGroupID", "Error getting default user group: {0}", e);
            }

            if (id != Guid.Empty)
            {
                m_logger.Log(LogLevels.Trace, "GetAdminUserGroupID", "Default user group is {0}", id);
            }
            else
            {
                m_logger.Log(LogLevels.Trace, "GetAdminUserGroupID", "No default group specified");
            }

            return id;
        }

        protected Guid DefaultGroupNodeID
        {
            get { return GetDefaultUserGroupID(); }
        }

        protected IDirectedGraphNode DefaultGroupNode
        {
            get
            {
                // Falls back to RootGroup when no default group is configured or its row is
                // missing.
                var group = GetGroup(DefaultGroupNodeID);
                return group != null ? group : RootGroup;
            }
        }

        /// <summary>
        /// Queries the database to get the SecurityID of the group representing the admin
        /// user group.
        /// </summary>
        /// <returns>The SecurityID of the admin user group, if found; Guid.Empty, otherwise.</returns>
        protected Guid GetAdminUserGroupID()
        {
            var id = Guid.Empty;
            try
            {
                const string adminUserGroupIDKey = "AdminUserGroupID";
                // Same handling as GetDefaultUserGroupID, for the AdminUserGroupID key.
                id = (new Guid(GetManagerSetting(adminUserGroupIDKey, Guid.Empty.ToString())));
            }
            catch (Exception e)
            {
                m_logger.Log(LogLevels.Trace, "GetAdminUserGroupID", "Error getting admin user group: {0}", e);
            }

            if (id != Guid.Empty)
            {
                m_logger.Log(LogLevels.Trace, "GetAdminUserGroupID", "Admin user group is {0}", id);
            }
            else
            {
                m_logger.Log(LogLevels.Trace, "GetAdminUserGroupID", "No admin group specified");
            }

            return id;
        }


        /// <summary>
        /// Load the user and group data. Derived classes must supply
        /// the actual loading mechanism.
        /// </summary>
        protected virtual void LoadData()
        {
            using (var graphWriter = GetGraphWriter())
            {
                // Old nodes and the old DataSet are disposed and the lazy admin and default group
                // caches are reset before new data arrives.
                ClearData();

                SecurityClaimMaker = null;

                m_userData = GetData();
                m_userTable = m_userData.Tables[TABLE_USER];
                m_groupTable = m_userData.Tables[TABLE_USERGROUP];
                m_userToGroupTable = m_userData.Tables[TABLE_USERTOGROUP];
                m_groupToGroupTable = m_userData.Tables[TABLE_GROUPTOGROUP];
                m_reportsTable = m_userData.Tables[TABLE_REPORTS];
                m_managerSettings = m_userData.Tables[TABLE_SYSTEM_SETTINGS];

                // Gives the settings table a key on its first column so Find works in
                // GetManagerSetting and SetManagerSetting; a missing settings table makes this
                // line throw.
                m_managerSettings.PrimaryKey = new DataColumn[] { m_managerSettings.Columns[0] };
                // Clears the base graph after ClearData has emptied the dictionaries, so that
                // nodes and caches start empty together.
                graphWriter.ClearAllNodes();

                var loadStopWatch = new Stopwatch();
                loadStopWatch.Start();

                // Every node is added before any edge, so LoadMembership finds both ends of each
                // link in the caches instead of loading them lazily.
                LoadAllUserGroups(graphWriter);
                LoadAllUsers(graphWriter);
                LoadMembership(graphWriter);

                loadStopWatch.Stop();
                m_logger.Log(LogLevels.Trace, "LoadData", "Took {0} seconds to load user model", loadStopWatch.Elapsed.TotalSeconds);
            }
        }

        /// <summary>
        /// Save the user and group data. Derived classes must supply
        /// the actual saving mechanism.
        /// </summary>
        protected virtual bool SaveData(bool performAsynchronously)
        {
            using (GetWriteLock())
            {
                // GetChanges returns null when nothing changed. The result is then false and
                // neither the rows nor the graph changes are accepted.
                var changes = m_userData.GetChanges();
                var result = false;
                if (changes != null)
                {
                    // The derived SaveData gets only the changed rows. Afterwards the whole
                    // DataSet and the graph accept their changes whatever the save result.
                    result = SaveData(changes, performAsynchronously);
                    m_userData.AcceptChanges();
                    AcceptChanges();
                }

                return result;
            }
        }

        /// <summary>
        /// Save the user and group data. Derived classes must supply
        /// the actual saving mechanism.
        /// </summary>
        protected abstract Boolean SaveData(DataSet userData, Boolean performAsynchronously);

        /// <summary>
        /// Removes reports that were being scheduled by a user no longer using the system
        /// </summary>
        /// <param name="user">User whose unused reports to remove</param>
        protected abstract void RemoveUnusedUserReports(CUserBase user);

        protected override bool InternalAssociateNodes(IDirectedGraphNode childNode, IDirectedGraphNode parentNode,
            bool suppressCycleCheck = false)
        {
            // The base call updates the graph; the matching link row is then kept in step. The
            // returned value follows the table: an existing row gives false even if the base call
            // returned true, and nodes of neither type return the base result.
            bool changed = base.InternalAssociateNodes(childNode, parentNode, suppressCycleCheck);
            if (childNode is CUserBase)
            {
                var row = m_userToGroupTable.Find(
                    new KeyValuePair<string, object>("UserID", childNode.ID),
                    new KeyValuePair<string, object>("GroupID", parentNode.ID));
                // Example: linking user U to group G finds no row with UserID=U and GroupID=G, so
                // a new row is added with state Added and the result is true. During
                // LoadMembership the row already exists, so no duplicate is added.
                if (row == null)
                {
                    row = m_userToGroupTable.NewRow();
                    row["UserID"] = childNode.ID;
                    row["GroupID"] = parentNode.ID;
                    m_userToGroupTable.Rows.Add(row);
                    changed = true;
                }
                else
                {
                    changed = false;
                }
            }
            else if (childNode is CUserGroupBase)
            {
                // Group-to-group links use GroupID for the child and ParentGroupID for the parent.
                var row = m_groupToGroupTable.Find(
                    new KeyValuePair<string, object>("GroupID", childNode.ID),
                    new KeyValuePair<string, object>("ParentGroupID", parentNode.ID));
                if (row == null)
                {
                    row = m_groupToGroupTable.NewRow();
                    row["GroupID"] = childNode.ID;
                    row["ParentGroupID"] = parentNode.ID;
                    m_groupToGroupTable.Rows.Add(row);
                    changed = true;
                }
                else
                {
                    changed = false;
                }
            }
            return changed;
        }

        protected override bool InternalDisassociateNodes(IDirectedGraphNode childNode, IDirectedGraphNode parentNode)
        {
            // The base call updates the graph; the matching link row is then marked Deleted. A row
            // added since the last AcceptChanges is dropped from the table at once.
            bool changed = base.InternalDisassociateNodes(childNode, parentNode);
            if (childNode is CUserBase)
            {
                var row = m_userToGroupTable.Find(
                    new KeyValuePair<string, object>("UserID", childNode.ID),
                    new KeyValuePair<string, object>("GroupID", parentNode.ID));
                if (row != null)
                {
                    row.Delete();
                    changed = true;
                }
                else
                {
                    changed = false;
                }
            }
            else if (childNode is CUserGroupBase)
            {
                var row = m_groupToGroupTable.Find(
                    new KeyValuePair<string, object>("GroupID", childNode.ID),
                    new KeyValuePair<string, object>("ParentGroupID", parentNode.ID));
                if (row != null)
                {
                    row.Delete();
                    changed = true;
                }
                else
                {
                    changed = false;
                }
            }

            return changed;
        }


        protected void AddUserToGraph(IGraphWriter graphWriter, CUserBase newUser)
        {
            // All node additions in this class go through these helpers so the graph writer
            // session is used.
            graphWriter.AddNode(newUser);
        }

        protected void RemoveUserFromGraph(IGraphWriter graphWriter, CUserBase removeUser)
        {
            graphWriter.RemoveNode(removeUser);
        }

        protected void AddGroupToGraph(IGraphWriter graphWriter, CUserGroupBase newGroup)
        {
            graphWriter.AddNode(newGroup);
        }

        protected void RemoveGroupFromGraph(IGraphWriter graphWriter, CUserGroupBase removeGroup)
        {
            graphWriter.RemoveNode(removeGroup);
        }

        protected override void InternalAddNode(IDirectedGraphNode newNode)
        {
            base.InternalAddNode(newNode);

            // Keys are SecurityId. A second node with the same SecurityId makes Dictionary.Add
            // throw ArgumentException after the base add has already run. LoadUser and
            // LoadUserGroup check the dictionaries first to avoid this.
            if (newNode is CUserBase)
            {
                m_allUsers.Add(newNode.SecurityId, newNode as CUserBase);
            }
            else if (newNode is CUserGroupBase)
            {

                m_allGroups.Add(newNode.SecurityId, newNode as CUserGroupBase);
            }
        }

        protected override bool InternalRemoveNode(IDirectedGraphNode removeNode)
        {
            // The caches are updated only when the base reports that the node was actually
            // removed.
            if (base.InternalRemoveNode(removeNode))
            {
                if (removeNode is CUserBase)
                {
                    m_allUsers.Remove(removeNode.ID);
                }
                else if (removeNode is CUserGroupBase)
                {
                    m_allGroups.Remove(removeNode.ID);
                }

                return true;
            }
            return false;
        }

        protected virtual void ClearData()
        {
            // Resets the lazy admin and default group caches so they read their settings again.
            m_adminGroup = null;
            m_nonAdminGroup = null;
            // Every cached node is disposed, so callers must not keep node references across a
            // reload.
            foreach (var user in m_allUsers.Values)
            {
                user.Dispose();
            }
            m_allUsers.Clear();
            foreach (var group in m_allGroups.Values)
            {
                group.Dispose();
            }
            m_allGroups.Clear();
            if (m_userData != null)
            {
                m_userData.Dispose();
            }
        }


        #region Userinfo helper methods

        /// <summary>
        /// Returns the user matching the specified user name. 
        /// If none found, returns null.
        /// </summary>
        /// <param name="sUserName"></param>
        /// <returns></returns>
        public virtual CUserBase GetUser(String sUserName)
        {
            using (IGraphWriter graphWriter = GetGraphWriter())
            {
                CUserBase user = null;

                // The name is quoted for the filter expression and matched against LoginId. Only
                // the first matching row is used.
                var filter = String.Format("LoginId={0}", SqlUtils.SqlEnquote(sUserName));

                // Before the first LoadData the table is null, so the result is null.
                if (m_userTable != null)
                {
                    var rows = m_userTable.Select(filter);
                    if (rows.Length > 0)
                    {
                        user = LoadUser(graphWriter, new Guid(rows[0]["SecurityID"].ToString()));
                    }
                }
                return user;
            }
        }

        /// <summary>
        ///  Given a user group name, returns all user groups in our database with that name.
        /// </summary>
        /// <param name="sUserGroupName"></param>
        /// <returns></returns>
        public virtual List<CUserGroupBase> GetUserGroups(String sUserGroupName)
        {
            using (var graphWriter = GetGraphWriter())
            {
                var groups = new List<CUserGroupBase>();

                // Single quotes are doubled so names with apostrophes work in the filter; for
                // example O'Brien becomes Name='O''Brien'. A null name is treated as empty.
                var sel = String.Format("Name='{0}'", (sUserGroupName ?? String.Empty).Replace("'", "''"));

                var rows = m_groupTable.Select(sel);
                for (var i = 0; i < rows.Length; i++)
                {
                    // Any number of groups may share a name, and each match is loaded into the
                    // graph.
                    groups.Add(LoadUserGroup(graphWriter, new Guid(rows[i]["SecurityID"].ToString())));
                }

                return groups;
            }
        }

        #endregion
        /// <summary>
        /// Saves the user and group data.
        /// </summary>
        internal void Save()
        {
            // Saves only table changes asynchronously; unlike SaveChanges, pending claims are
            // neither saved nor dropped.
            SaveData(true);
        }
        /// <summary>
        /// Returns a named setting for this manager
        /// </summary>
        /// <param name="key"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        private string GetManagerSetting(string key, string defaultValue)
        {
            // Looks the key up in column "K" and returns column "V" as a string; a missing key
            // returns defaultValue.
            var row = m_managerSettings.Find(new KeyValuePair<string, object>("K", key));
            if (row != null)
            {
                return row["V"].ToString();
            }
            return defaultValue;
        }

        /// <summary>
        /// Updates a named setting for this manager. Adds the setting if the specified
        /// setting key does not exist.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="newValue"></param>
        private void SetManagerSetting(string key, string newValue)
        {
            var row = m_managerSettings.Find(new KeyValuePair<string, object>("K", key));
            if (row != null)
            {
                row["V"] = newValue;
            }
            else
            {
                // New rows are built by column position, so the key column must come first and the
                // value column second.
                m_managerSettings.Rows.Add(new object[] { key, newValue });
            }
        }


        /// <summary>
        /// Compiles the list of all the direct members of the specified group.
        /// </summary>
        /// <param name="graphReader"></param>
        /// <param name="group"></param>
        /// <param name="bRecurse">Whether to dig through nested groups and return their members as well</param>
        /// <param name="memberList"></param>
        private void GetMembers(IGraphReader graphReader, UserModel.CUserGroupBase group, Boolean bRecurse, SortedList<System.Guid, CUserModelBase> memberList)
        {
            // GetNodesTo yields the nodes with an edge into the group, which are its members.
            foreach (IDirectedGraphNode childNode in graphReader.GetNodesTo(group))
            {
                var childUserInfo = childNode as UserModel.CUserModelBase;
                // A member already listed is skipped, which also stops the recursion when nested
                // groups form a cycle.
                if (!memberList.ContainsKey(childUserInfo.ID))
                {
                    memberList.Add(childUserInfo.ID, childUserInfo);
                    if (bRecurse && childUserInfo is UserModel.CUserGroupBase)
                    {
                        GetMembers(graphReader, childUserInfo as UserModel.CUserGroupBase, true, memberList);
                    }
                }
            }
        }

        /// <summary>
        /// Compiles the list of all the groups for which the specified user or group
        /// is a direct member.
        /// </summary>
        /// <param name="graphReader"></param>
        /// <param name="userOrGroup"></param>
        /// <param name="bRecurse">Whether to dig through all parents and return indirect memberships as well.</param>
        /// <param name="membershipList"></param>
        private void GetMembership(IGraphReader graphReader, UserModel.CUserModelBase userOrGroup, Boolean bRecurse, SortedList<System.Guid, CUserGroupBase> membershipList)
        {
            // GetNodesFrom yields the nodes the member points to; nodes that are not groups are
            // ignored.
            foreach (IDirectedGraphNode parent in graphReader.GetNodesFrom(userOrGroup))
            {
                var parentUserInfo = parent as UserModel.CUserGroupBase;
                if (parentUserInfo != null)
                {
                    // Groups already listed are not visited again, so diamond-shaped or cyclic
                    // memberships terminate.
                    if (!membershipList.ContainsKey(parentUserInfo.ID))
                    {
                        membershipList.Add(parentUserInfo.ID, parentUserInfo);
                        if (bRecurse)
                        {
                            GetMembership(graphReader, parentUserInfo, true, membershipList);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Load the data associated with a given user ID from the database
        /// if it isn't already loaded.
        /// </summary>
        /// <param name="graphWriter"></param>
        /// <param name="userID">The Guid of the user to load.</param>
        private UserModel.CUserBase LoadUser(IGraphWriter graphWriter, System.Guid userID)
        {
            CUserBase user;

            // The cached node is returned without relinking its groups.
            if (m_allUsers.TryGetValue(userID, out user))
            {
                return user;
            }

            var column = String.Format("SecurityID='{0}'", userID);
            // Select skips rows marked Deleted, so a deleted user is not loaded again; with no row
            // the result is null.
            var row = m_userTable.Select(column).FirstOrDefault();
            if (row != null)
            {
                user = InstantiateUser(row);
                LoadUser(graphWriter, user);
            }
            return user;
        }

        /// <summary>
        /// Load the data associated with a given user from the database
        /// if it isn't already loaded.
        /// </summary>
        /// <param name="graphWriter"></param>
        /// <param name="user">The user to load.</param>
        private UserModel.CUserBase LoadUser(IGraphWriter graphWriter, CUserBase user)
        {
            // A user may be passed in that is not in the graph yet, for example from
            // ForceLoadAllData; its direct groups are always linked afterwards.
            if (!IsInGraph(user))
            {
                AddUserToGraph(graphWriter, user);
            }

            // Make sure we've loaded all of our immediate parents also.
            LoadGroupsOfUser(graphWriter, user);

            return user;
        }

        /// <summary>
        /// Load all parents this user is a direct member of.
        /// </summary>
        /// <param name="graphWriter"></param>
        /// <param name="user"></param>
        private void LoadGroupsOfUser(IGraphWriter graphWriter, UserModel.CUserBase user)
        {
            var sel = String.Format("UserID='{0}'", user.SecurityId);

            // Each linked group is loaded first, which can pull in further groups and users. The
            // edge is then made only if missing.
            foreach (DataRow userGroup in m_userToGroupTable.Select(sel))
            {
                var group_id = new Guid(userGroup["GroupID"].ToString());
                var group = LoadUserGroup(graphWriter, group_id);
                try
                {
                    if (!graphWriter.AssociationExists(user, group))
                    {
                        graphWriter.AssociateNodes(user, group);
                    }
                }
                catch {}
            }
        }

        /// <summary>
        /// Load all group data from the database.
        /// </summary>
        /// <param name="graphWriter"></param>
        private void LoadAllUserGroups(IGraphWriter graphWriter)
        {
            // Every row, including the root group, becomes a node; edges come later from
            // LoadMembership.
            foreach (DataRow row in m_groupTable.Rows)
            {
                CUserGroupBase group = InstantiateUserGroup(row);
                AddGroupToGraph(graphWriter, group);
            }
        }

        private void LoadAllUsers(IGraphWriter graphWriter)
        {
            foreach (DataRow row in m_userTable.Rows)
            {
                CUserBase user = InstantiateUser(row);
                AddUserToGraph(graphWriter, user);
                // One Debug log line is written per user.
                m_logger.Log(LogLevels.Debug, "LoadAllUsers", $"Loaded user {user.Name}");
            }
        }

        private void LoadMembership(IGraphWriter graphWriter)
        {
            // Each row is handled in its own try, so a malformed Guid or a missing end is logged
            // and the loop goes on.
            foreach (DataRow userGroup in m_userToGroupTable.Rows)
            {
                try
                {
                    var user_id = new Guid(userGroup["UserID"].ToString());
                    // All nodes were added just before, so GetUser and GetGroup return cached
                    // nodes here.
                    var user = GetUser(user_id);
                    if (user == null)
                    {
                        m_logger.Log(LogLevels.Error, "LoadMembership", "Unable to find user with ID {0}", user_id);
                        continue;
                    }

                    var group_id = new Guid(userGroup["GroupID"].ToString());
                    var group = GetGroup(group_id);
                    if (group == null)
                    {
                        m_logger.Log(LogLevels.Error, "LoadMembership", "Unable to find group with ID {0}", group_id);
                        continue;
                    }

                    // InternalAssociateNodes finds the existing link row, so reloading adds no
                    // duplicate rows.
                    graphWriter.AssociateNodes(user, group);
                }
                catch (Exception ex)
                {
                    m_logger.Log(LogLevels.Error, "LoadMembership", "Unable to load membership for row: {0}", ex);
                }
            }

            foreach (DataRow userGroup in m_groupToGroupTable.Rows)
            {
                try
                {
                    var group_id = new Guid(userGroup["GroupID"].ToString());
                    var group = GetGroup(group_id);
                    if (group == null)
                    {
                        m_logger.Log(LogLevels.Error, "LoadMembership", "Unable to find group with ID {0}", group_id);
                        continue;
                    }

                    var parent_group_id = new Guid(userGroup["ParentGroupID"].ToString());
                    var parent_group = GetGroup(parent_group_id);
                    if (parent_group == null)
                    {
                        m_logger.Log(LogLevels.Error, "LoadMembership", "Unable to find group with ID {0}", parent_group_id);
                        continue;
                    }

                    graphWriter.AssociateNodes(group, parent_group);
                }
                catch (Exception ex)
                {
                    m_logger.Log(LogLevels.Error, "LoadMembership", "Unable to load membership for row: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Load the data associated with a given group ID from the database
        /// if it isn't already loaded.
        /// </summary>
        /// <param name="graphWriter"></param>
        /// <param name="groupID">The Guid of the group to load.</param>
        private CUserGroupBase LoadUserGroup(IGraphWriter graphWriter, Guid groupID)
        {
            Boolean bCached;
            // The cached flag is not needed by callers of this overload.
            return LoadUserGroup(graphWriter, groupID, out bCached);
        }

        private CUserGroupBase LoadUserGroup(IGraphWriter graphWriter, Guid groupID, out Boolean bCached)
        {
            CUserGroupBase userGroupInfo;
            if (!m_allGroups.TryGetValue(groupID, out userGroupInfo))
            {
                // Rows.Find needs a primary key on the group table, which must come from the data
                // source; a missing row returns null.
                var row = m_groupTable.Rows.Find(groupID);
                bCached = false;
                if (row == null)
                {
                    return null;
                }
                userGroupInfo = InstantiateUserGroup(row);
                LoadUserGroup(graphWriter, userGroupInfo);
            }
            else
            {
                bCached = true;
            }

            return userGroupInfo;
        }

        private CUserGroupBase LoadUserGroup(IGraphWriter graphWriter, CUserGroupBase group)
        {
            // Only groups not yet in the graph are expanded; a group already present is returned
            // unchanged.
            if (group != null && !IsInGraph(group))
            {
                // The node is added before any recursion. Parents, children and users that lead
                // back to this group then hit the cache, and the recursion ends.
                AddGroupToGraph(graphWriter, group);

                // Associate this group with its immediate parents.
                var sel = String.Format("GroupID='{0}'", group.ID);

                // Each parent is loaded, and then this group is linked to it; failures are ignored
                // as in LoadGroupsOfUser.
                foreach (DataRow userGroup in m_groupToGroupTable.Select(sel))
                {
                    var my_parent_id = new Guid(userGroup["ParentGroupID"].ToString());
                    var my_parent = LoadUserGroup(graphWriter, my_parent_id);
                    try
                    {
                        if (!graphWriter.AssociationExists(group, my_parent))
                        {
                            graphWriter.AssociateNodes(group, my_parent);
                        }
                    }
                    catch {}
                }

                // Associate this group with its immediate children.
                sel = String.Format("ParentGroupID='{0}'", group.ID);

                // Loading a child that is not yet in the graph runs its own parent loop, which
                // links it to this group.
                foreach (DataRow userGroup in m_groupToGroupTable.Select(sel))
                {
                    var my_child_id = new Guid(userGroup["GroupID"].ToString());
                    LoadUserGroup(graphWriter, my_child_id);
                }

                // Associate this group with its user children who are immediate members.
                sel = String.Format("GroupID='{0}'", group.ID);

                // Loading each member user links it to its groups. Through these three loops,
                // loading one group pulls in every group and user connected to it through the link
                // tables.
                foreach (DataRow userGroup in m_userToGroupTable.Select(sel))
                {
                    var my_child_id = new Guid(userGroup["UserID"].ToString());
                    LoadUser(graphWriter, my_child_id);
                }
            }
            return group;
        }

        #region Events

        protected void OnReload()
        {
            // Raised after Refresh has finished loading.
            Reload(this, EventArgs.Empty);
        }

        #endregion

        public string GetSecurityObjectName(System.Guid securityId)
        {
            // Reads the tables only and does not load anything into the graph. A user match
            // returns its LoginId, a group match returns its Name, and anything else returns null.
            var sel = String.Format("SecurityID='{0}'", securityId);

            var rows = m_userTable.Select(sel);
            if (rows.Length > 0)
            {
                return rows[0]["LoginId"].ToString();
            }

            rows = m_groupTable.Select(sel);
            if (rows.Length > 0)
            {
                return rows[0]["Name"].ToString();
            }
            return null;
        }

        public List<String> SupportedResourceTypes
        {
            // A new list is built on every read.
            get { return new List<string> { "User", "User Group" }; }
        }

        public override String ToString()
        {
            return "User";
        }

        public Guid RootGroupID
        {
            get { return RootNodeID; }
        }
        public ICollection<SecurityRight> GetSuggestedRights(UserRoles userRole, ISecureResource resource)
        {
            // System and Administrator share the admin rights, MonitoringStationUser and
            // UpgradedUser share the empty monitoring set, and any role not listed gets an empty
            // list.
            switch (userRole)
            {
                case UserRoles.System:
                case UserRoles.Administrator:
                    return GetAdminRights(resource);
                case UserRoles.MonitoringStationUser:
                case UserRoles.UpgradedUser:
                    return GetMonitoringStationUserRights(resource);
                case UserRoles.LimitedUser:
                    return GetLimitedUserRights(resource);
                default:
                    return new List<SecurityRight>();
            }
        }

        private void SetGroupSelfRights(CUserGroupBase group)
        {
            foreach (var profileId in SecurityManager.GetProfileIds())
            {
                // The group is both principal and resource: in every profile it is denied
                // ChangeGroupSecurity on itself.
                SecurityClaimMaker.MakeClaim(group.ID, group.ID, profileId, UserGroupRight.ChangeGroupSecurity.ID, Permission.Deny);
            }
        }

        private void SetUserSelfRights(CUserBase user)
        {
            // The user is both principal and resource. In every profile it may not change its own
            // membership or security or delete itself, but may edit its settings and end its
            // session.
            foreach (var profile_id in SecurityManager.GetProfileIds())
            {
                SecurityClaimMaker.MakeClaim(user.ID, user.ID, profile_id, UserRight.EditMembership.ID, Permission.Deny);
                SecurityClaimMaker.MakeClaim(user.ID, user.ID, profile_id, UserRight.EditSecurity.ID, Permission.Deny);
                SecurityClaimMaker.MakeClaim(user.ID, user.ID, profile_id, UserRight.DeleteUser.ID, Permission.Deny);
                SecurityClaimMaker.MakeClaim(user.ID, user.ID, profile_id, UserRight.EditSettings.ID, Permission.Allow);
                SecurityClaimMaker.MakeClaim(user.ID, user.ID, profile_id, UserRight.TerminateSession.ID, Permission.Allow);
            }
        }

        private ICollection<SecurityRight> GetAdminRights(ISecureResource resource)
        {
            var rights = new List<SecurityRight>();
            // Both AdministratorGroup and SymphonyUsersGroup must be non-null because their IDs
            // are read. On the admin group, ten rights are suggested; user EditSecurity,
            // ChangeGroupSecurity and group EditMembership are not among them.
            if (resource.SecurityId == AdministratorGroup.ID)
            {
                rights.Add(UserRight.ViewUser);
                rights.Add(UserRight.EditMembership);

                rights.Add(UserRight.EditSettings);
                rights.Add(UserRight.DeleteUser);
                rights.Add(UserRight.TerminateSession);

                rights.Add(UserGroupRight.ViewGroup);
                rights.Add(UserGroupRight.AddMembersToGroup);

                rights.Add(UserGroupRight.EditGroupProperties);
                rights.Add(UserGroupRight.RemoveMembersFromGroup);
                rights.Add(UserGroupRight.DeleteGroup);
            }
            else if (resource.SecurityId == SymphonyUsersGroup.ID)
            {
                rights.Add(UserRight.ViewUser);
                rights.Add(UserRight.EditMembership);
                rights.Add(UserRight.EditSecurity);

                rights.Add(UserRight.EditSettings);
                rights.Add(UserRight.DeleteUser);
                rights.Add(UserRight.TerminateSession);

                rights.Add(UserGroupRight.ViewGroup);
                rights.Add(UserGroupRight.AddMembersToGroup);
                rights.Add(UserGroupRight.ChangeGroupSecurity);

                rights.Add(UserGroupRight.EditGroupProperties);
                rights.Add(UserGroupRight.RemoveMembersFromGroup);
                rights.Add(UserGroupRight.EditMembership);
                rights.Add(UserGroupRight.DeleteGroup);
            }
            return rights;
        }

        private ICollection<SecurityRight> GetMonitoringStationUserRights(ISecureResource resource)
        {
            // Always empty, whatever the resource.
            var rights = new List<SecurityRight>();

            return rights;
        }

        private ICollection<SecurityRight> GetLimitedUserRights(ISecureResource resource)
        {
            var rights = new List<SecurityRight>();

            // Only SymphonyUsersGroup gets suggestions, and only the two view rights;
            // SymphonyUsersGroup must be non-null.
            if (resource.SecurityId == SymphonyUsersGroup.ID)
            {
                rights.Add(UserRight.ViewUser);

                rights.Add(UserGroupRight.ViewGroup);
            }

            return rights;
        }

    }

    #endregion

}
