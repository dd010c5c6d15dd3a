/*
 * Keeps the server's in-memory user and group model, loaded from the database, and links it with
 * Active Directory. GetUserManager hands out one shared instance that reloads itself on a timer,
 * while the internal constructor builds short-lived copies with no timer. SaveData writes a
 * DataSet, then, on a pool thread or inline, refreshes this model and notifies other servers and
 * the multicast channel. A fresh copy then analyzes the saved rows into published user-change and
 * legacy-security events. In AD mode, a daily timer, some saves and mode switches start
 * ActiveDirectorySynchronizer runs on a worker thread, with m_adSyncTimerLock guarding the timer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.DirectoryServices;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Timers;
using Seer.BaseLibCS;
using Seer.BaseLibCS.Communication;
using Seer.BaseLibCS.Configuration;
using Seer.BaseLibCS.Database;
using Seer.BaseLibCS.Graph;
using Seer.BaseLibCS.Properties;
using Seer.BaseLibCS.SeerWS;
using Seer.DataAccess;
using Seer.DataAccess.UserModel.Server;
using Seer.DataExtensions;
using Seer.DirectoryServices.ActiveDirectory;
using Seer.DirectoryServices.ActiveDirectory.Configuration;
using Seer.Events;
using Seer.Internationalization;
using Seer.Logging;
using SecurityLib;
using SecurityLib.Events;
using SecurityLib.Server;
using SecurityLib.UserModel.Server;
using SecurityServicesLib;
using SeerLogSources;
using UserModel.Client;
using Status = SecurityLib.SecurityObjectChangeType;
	   
namespace UserModel.Server
{
    public class CUserManager : CUserManagerBase, IServerUserManager
    {
        /// <summary>
        /// Carries the saved rows and the freshly loaded copy of the manager to
        /// HandleUserModelChanged; it is boxed as the thread-pool state object.
        /// </summary>
        private struct AnalysisData
        {
            public DataSet UserChanges;
            public CUserManager UserManager;
        }

        #region Constants

        public static string ROOTGROUP_NAME = "<All Users>";

        #endregion


        #region Instance Variables

        /// <summary>
        /// Exists only on the shared instance; its interval is recomputed in RefreshTimer_Elapsed
        /// so reloads follow the configured rate.
        /// </summary>
        private System.Timers.Timer m_refreshTimer = null;
        /// <summary>
        /// Stamped by Refresh in UTC; RefreshTimer_Elapsed measures the time since the last reload
        /// from it.
        /// </summary>
        private DateTime m_lastRefreshTime;
        /// <summary>
        /// Null while daily AD synchronization is off; created by
        /// EnableActiveDirectorySynchronizationTimer and disposed by
        /// DisableActiveDirectorySynchronizationTimer.
        /// </summary>
        private System.Threading.Timer m_adSyncTimer = null;
        private ClaimMaker m_claimMaker;
        /// <summary>
        /// Null for the shared instance; a copy built with a transaction reads its data through it
        /// in GetData.
        /// </summary>
        private DbTransaction _securityManagerReadTx;
        private Utils _utils;
        /// <summary>
        /// Guards m_adSyncTimer and serializes timer ticks with authentication-mode switches.
        /// </summary>
        private object m_adSyncTimerLock = new object();

        /// <summary>
        /// The single shared manager handed out by GetUserManager, created under s_managerLock.
        /// </summary>
        protected static CUserManagerBase s_userManager = null;
        private static CSecurityManager s_securityManager = null;
        private static object s_managerLock = new object();

        #endregion

        #region Private Methods

        // Generally within this class, do not cache the user manager
        private CUserManager(bool localCopy, DbTransaction tx = null) : 
            base(new NodeTypeDescriptor[]
            {
                new NodeTypeDescriptor(typeof(CUser), "User"),
                new NodeTypeDescriptor(typeof(CUserGroup), "Group")
            })
        {
            // Stored before Refresh, so a local copy loads inside the caller's read transaction.
            _securityManagerReadTx = tx;
            _utils = new Utils();

            // Loads the model before any timer exists, so the first timed reload cannot run
            // against an empty model.
            Refresh();

            // Copies (localCopy true) get no refresh timer, so they keep the data they loaded
            // until discarded.
            if (!localCopy)
            {
                m_lastRefreshTime = DateTime.UtcNow;

                int nRefreshMinutes;
                // A missing or non-numeric setting falls back to 30 minutes.
                nRefreshMinutes = int.TryParse(ConfigUtils.GetSettingGlobal("UserManagement", "UserManagerAutoRefreshRate", "30"), out nRefreshMinutes) ? nRefreshMinutes : 30;
                m_refreshTimer = new System.Timers.Timer();
                m_refreshTimer.Elapsed += RefreshTimer_Elapsed;
                // Minutes to milliseconds: 30 gives 30 × 60000 = 1,800,000 ms.
                m_refreshTimer.Interval = nRefreshMinutes * (int)TimeSpan.FromMinutes(1).TotalMilliseconds;
                m_refreshTimer.Enabled = true;
                m_logger.Log(LogLevels.logWARNING, "Constructor", "Refresh timer starts with interval of {0} minutes", nRefreshMinutes);
            }
        }

        internal CUserManager(DbTransaction tx = null): this(true, tx)
        {
        }

        /// <summary>
        /// Double use of s_managerLock means at most one shared instance is built, even when
        /// several threads call this first at once.
        /// </summary>
        public static CUserManager GetUserManager()
        {
            lock (s_managerLock)
            {
                if (s_userManager == null)
            {
                    s_userManager = new CUserManager(false);
            }
            }

            return s_userManager as CUserManager;
        }

        /// <summary>
        /// Looks the group up by the name in the LiveBanGroup setting and takes the first match; an
        /// empty setting or no match gives null.
        /// </summary>
        public CUserGroup GetLiveBanGroup()
        {
            string liveBanGroup = ConfigUtils.GetSettingGlobal("Main", "LiveBanGroup", string.Empty);
            if (!string.IsNullOrEmpty(liveBanGroup))
            {
                List<CUserGroupBase> groups = GetUserGroups(liveBanGroup);
                if (groups.Count > 0)
                {
                    return groups[0] as CUserGroup;
                }
            }
            return null;
        }

        /// <summary>
        /// Either ID being unknown yields false rather than an exception.
        /// </summary>
        public bool IsUserInGroup(Guid userId, Guid groupId)
        {
            CUser user = GetUser(userId);
            if (user == null)
                return false;

            CUserGroup group = GetGroup(groupId);
            if (group == null)
                return false;

            return  base.IsUserInGroup(user, group);
        }

        public DataSet GetUserModel()
        {
            return GetData();
        }

        public void UpdateUserModel(DataSet userData)
        {
            SaveData(userData, true);
        }

        public List<CUserModelBase> GetOrphanedNodes()
        {
            // Keeps orphaned users only with the ViewUser right and orphaned groups only with
            // ViewGroup; nodes of any other type are dropped.
            return GetOrphanedNodesInternal().FindAll(
                orphan => orphan is CUserBase ? SecurityManager.HasRight(orphan, UserRight.ViewUser) : orphan is CUserGroup && SecurityManager.HasRight(orphan, UserGroupRight.ViewGroup));
        }

        protected List<CUserModelBase> GetOrphanedNodesInternal()
        {
            // An orphan is any node with no direct parent group.
            return FindAll(node => node.DirectParents.Count == 0).ConvertAll(node => node as CUserModelBase);
        }

        /// <summary>
        /// The base returns the nodes built by InstantiateUserGroup and InstantiateUser, so these
        /// as-casts give CUserGroup and CUser, or null when the ID or name is unknown.
        /// </summary>
        public new CUserGroup GetGroup(Guid groupID)
        {
            return base.GetGroup(groupID) as CUserGroup;
        }

        public new CUser GetUser(String sUsername)
        {
            return base.GetUser(sUsername) as CUser;
        }

        public new CUser GetUser(Guid userId)
        {
            return base.GetUser(userId) as CUser;
        }

        public bool UserExists(String sUsername)
        {
            return GetUser(sUsername) != null;
        }

        /// <summary>
        /// Ensures that the specified user exists. If it does not and Active Directory authentication is enabled,
        /// it will create the user and associate it with an Active Directory entry.
        /// </summary>
        /// <param name="userName">The name of the user.</param>
        /// <returns>True if the user exists or was successfully created and associated with Active Directory. False if the user does not
        /// exist and Active Directory mode is not enabled.</returns>
        public bool EnsureADUserExists(string userName, CUserGroupBase parentGroup = null)
        {
            // An existing user of that name short-circuits, whatever the authentication mode.
            if (GetUser(userName) != null)
            {
                return true;
            }

            // Outside AD mode an unknown user is never created, so the result is false.
            TAuthenticationMode authMode = CSecurityManager.GetSecurityManager().CurrentAuthenticationMode;
            if (authMode == TAuthenticationMode.AD)
            {
                try
                {
                    using (((CSecurityManager)SecurityManager).PerformAsSystemUser())
                    {
                        CreateActiveDirectoryUser(userName, parentGroup);
                    }
                    // The method blocks one more second after the user is saved before reporting
                    // success.
                    Thread.Sleep(1000);
                    return true;
                }
                catch (UnauthorizedAccessException ae)
                {
                    // This text matches the exception CreateActiveDirectoryUser throws when the
                    // new user ends up in no group; only that case becomes a translated exception
                    // for the caller, and any other access failure returns false.
                    if (ae.ToString().IndexOf("User is not a member of a valid group") >= 0)
                    {
                        AILog.Log(ae);
                        throw new Exception(Translator.GetString(ResourceID.T_SSO_ADD_GROUP_FAILED));
                    }
                    AILog.Log(LogLevels.logERROR, "CUserManager.EnsureADUserExists", ae.ToString());
                    return false;
                }
                catch (ArgumentException ae)
                {
                    // Raised by CreateActiveDirectoryUser when no Active Directory entry matches
                    // the name.
                    AILog.Log(LogLevels.logERROR, "CUserManager.EnsureADUserExists", ae.ToString());
                    return false;
                }
            }
            return false;
        }

        public override void Refresh()
        {
            // The stamp comes before the reload, so RefreshTimer_Elapsed counts from when the
            // reload started.
            m_lastRefreshTime = DateTime.UtcNow;
            base.Refresh();
        }

        private void RefreshTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                int nRefreshMinutes;
                // The rate is read again on each tick, so a changed setting takes effect at the
                // next tick.
                nRefreshMinutes = Int32.TryParse(ConfigUtils.GetSettingGlobal("UserManagement", "UserManagerAutoRefreshRate", "30"), out nRefreshMinutes) ? nRefreshMinutes : 30;

                TimeSpan elapsedTime = DateTime.UtcNow - m_lastRefreshTime;
                // A tick within a minute of the last reload is dropped without touching the
                // interval.
                if (elapsedTime.TotalMinutes < 1.0)
                {
                    // Less than a minute since last update. Ignore it.
                    return;
                }
                // It's been at least nRefreshMinutes. Do the refresh
                if (elapsedTime.TotalMinutes >= nRefreshMinutes)
                {
                    Refresh();
                    m_refreshTimer.Interval = nRefreshMinutes * (int)TimeSpan.FromMinutes(1).TotalMilliseconds;
                    m_logger.Log(LogLevels.logWARNING, "RefreshTimer_Elapsed", "Timer elapsed, reset interval to {0} minutes", nRefreshMinutes);
                }
                    // Refreshed more recently that nRefreshMinutes. Just adjust the interval.
                else
                {
                    // The timer is re-armed for the remaining time: with a rate of 30 and 12.5
                    // minutes elapsed, (30 − 12.5) × 60000 = 1,050,000 ms.
                    m_refreshTimer.Interval = (nRefreshMinutes - elapsedTime.TotalMinutes) * (int)TimeSpan.FromMinutes(1).TotalMilliseconds;
                    m_logger.Log(LogLevels.logWARNING, "RefreshTimer_Elapsed", "Reset interval to {0} minutes", nRefreshMinutes - elapsedTime.TotalMinutes);
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged, because an exception escaping a System.Timers.Timer
                // handler would not reach any caller.
                m_logger.Log(LogLevels.logERROR, "RefreshTimer_Elapsed", "Error refreshing: {0}", ex);
            }
        }

        private void HandleUserModelChanged(object state)
        {
            AILog.Log(LogLevels.logVERBOSE, "Begin HandleUserModelChanged");
            // state is the boxed AnalysisData that SaveData built.
            AnalysisData data = (AnalysisData)state;

            // Reload the data in the UserManager and send all other servers a message asking them to do the same
            Refresh();
            AILog.Log(LogLevels.logVERBOSE, "About to notify all other servers that the user model has changed");
            // Other servers are asked to reload through fire-and-forget calls, and the proxy is
            // passed as the async state so the callback can dispose it.
            WebServiceInvoker<Signals>.ForOtherServersAsync(proxy =>
            {
                proxy.BeginForceServerRefreshUserModel(new Guid[0], Utils.DeferredDisposeCallback, proxy);
                return null;
            });
            MulticastUtils.Multicast(Utils.MulticastMessage.UserModelChanged);

            // Tell the local user manager to reprocess the saved changes
            data.UserManager.AnalyzeChanges(data.UserChanges);
        }
        
        private void DisableActiveDirectorySynchronizationTimer()
        {
            lock (m_adSyncTimerLock)
            {
                if (m_adSyncTimer != null)
                {
                    // Disposing stops further ticks; setting the field to null lets Enable create
                    // a new timer.
                    m_adSyncTimer.Dispose();
                    m_adSyncTimer = null;
                }
            }
        }

        private void EnableActiveDirectorySynchronizationTimer()
        {
            lock (m_adSyncTimerLock)
            {
                int hour = 23;
                int minute = 59;
                int second = 59;
                // Due at 23:59:59 local time today, and then every day after.
                DateTime dueTime = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, hour, minute, second);
                // The due time is the gap from now: at 18:00:00 the first tick comes after 5 h 59
                // m 59 s.
                m_adSyncTimer = new System.Threading.Timer(ActiveDirectorySynchronizationTimerElapsed, null, dueTime.Subtract(DateTime.Now), TimeSpan.FromDays(1));
            }
        }

        private void ActiveDirectorySynchronizationTimerElapsed(object state)
        {
            lock (m_adSyncTimerLock)
            {
                // Don't perform AD sync if the database farm isn't configured correctly TTS 5419
                if (SecurityManager.CurrentAuthenticationMode == TAuthenticationMode.AD && CDbFarm.IsMaster)
                {
                    // Only the start happens under the lock; the synchronization itself runs on a
                    // worker thread.
                    SynchronizeWithActiveDirectoryAsync();
                }
            }
        }
        
        private void SynchronizeWithActiveDirectory()
        {
            try
            {
                m_logger.Log(LogLevels.logINFORMATION, "SynchronizeWithActiveDirectory", "Preparing to synchronize with Active Directory");
                // The synchronization runs with system-user rights, and the using scope restores
                // the caller's identity afterward.
                using (((CSecurityManager)SecurityManager).PerformAsSystemUser())
                {
                    using (ActiveDirectorySynchronizer synchronizer = new ActiveDirectorySynchronizer(this))
                    {
                        // CanRun is false while another synchronization holds the process, and
                        // this call then returns without doing anything.
                        if (!synchronizer.CanRun)
                        {
                            m_logger.Log(LogLevels.logINFORMATION, "SynchronizeWithActiveDirectory", "Synchronization process is already running");
                            return;
                        }
                        // Users are associated first so that the group membership step can work on
                        // them, and SaveChanges persists both steps.
                        synchronizer.AssociateAndSynchronizeUsers();
                        synchronizer.SynchronizeGroupMembership();
                        synchronizer.SaveChanges();
                    }
                }
            }
            catch (Exception e)
            {
                m_logger.Log(LogLevels.logERROR, "SynchronizeWithActiveDirectory", "There was an error performing active directory synchronization." + Environment.NewLine + e.ToString());
                // The underlying exception is logged above and replaced by one carrying only a
                // fixed message key.
                throw new ApplicationException("ActiveDirectory_FailedToSync");
            }
            finally
            {
                // This logs even when the run was skipped or failed.
                m_logger.Log(LogLevels.logINFORMATION, "SynchronizeWithActiveDirectory", "Completed Active Directory synchronization");
            }
        }

        private void SynchronizeWithActiveDirectoryAsync()
        {
            // The worker catches and logs every failure, so the async callers never see a
            // synchronization error.
            _utils.CreateWorkerThread("SynchronizeWithActiveDirectoryAsync", () =>
            {
                try
                {
                    SynchronizeWithActiveDirectory();
                }
                catch (Exception e)
                {
                    AILog.Log(e);
                }
            });
        }

        private void RemoveActiveDirectoryAssociations()
        {
            // Every AD ID is cleared under one write lock and saved once.
            using (GetWriteLock())
            {
                foreach (CUserGroupBase group in GetAllGroups())
                {
                    using (new PropertyChangeLogger(group, m_logger))
                    {
                        // PropertyChangeLogger records each group's change to the log.
                        group.ActiveDirectoryID = null;
                    }
                }
                foreach (CUserBase user in GetAllUsers())
                {
                    using (new PropertyChangeLogger(user, m_logger))
                    {
                        user.ActiveDirectoryID = null;
                    }
                }
                // The branch only picks the log message: the first when SaveChanges(false) reports
                // true, the second when it reports false.
                if (SaveChanges(false))
                {
                    m_logger.Log(LogLevels.logINFORMATION, "RemoveActiveDirectoryAssociations", "Active Directory associations removed");
                }
                else
                {
                    m_logger.Log(LogLevels.logINFORMATION, "RemoveActiveDirectoryAssociations", "No Active Directory associations to remove");
                }
            }
        }

        #endregion

        #region IServerUserManager Members

        public void NotifyUserModelChanged(ICollection<Guid> principalIdList)
        {
            // The whole model is reloaded; the ID list is not used.
            Refresh();
        }

        public void ActivateAdSynchronization()
        {
            m_logger.Log(LogLevels.logINFORMATION, "ActivateAdSynchronization", "Activating AD auto-synchronization");
            // Enabling the timer outside AD mode throws rather than being ignored.
            if (SecurityManager.CurrentAuthenticationMode == TAuthenticationMode.AD)
            {
                EnableActiveDirectorySynchronizationTimer();
            }
            else
            {
                throw new InvalidOperationException("Active Directory authentication mode not enabled");
            }
        }

        public void ForceActiveDirectorySynchronization(bool isAsync)
        {
            m_logger.Log(LogLevels.logINFORMATION, "ForceActiveDirectorySynchronization", "User-initiated AD synchronization");
            // We don't limit the user to not being super user like client so b/c we may have had the administrator disable AD mode
            // and once again want to allow newly added members to get in. This will also help us from getting into a stuck state if
            // we have no valid administrator able to login after switching to AD authmode
            if (SecurityManager.CurrentAuthenticationMode != TAuthenticationMode.AD)
            {
                throw new InvalidOperationException(string.Format("Cannot synchronize with Active Directory in {0} authentication mode", SecurityManager.CurrentAuthenticationMode));
            }
            // The sync path lets the ApplicationException from a failed run reach the caller; the
            // async path only logs it.
            if (isAsync)
            {
                SynchronizeWithActiveDirectoryAsync();
            }
            else
            {
                SynchronizeWithActiveDirectory();
            }
        }

        internal CUserBase CreateActiveDirectoryUser(string userName, CUserGroupBase parentGroup = null)
        {
            // The write lock is held across creation, association, membership sync and save, so no
            // other writer sees a half-built user.
            using (GetWriteLock())
            {
                CUserBase user;
                DirectoryEntryInfo directoryEntry;

                using (ActiveDirectorySynchronizer synchronizer = new ActiveDirectorySynchronizer(this))
                {
                    // A running synchronization blocks user creation.
                    if (!synchronizer.CanRun)
                    {
                        throw new ApplicationException("Can't add user while AD sychronization is in progress");
                    }

                    // The new user starts with an empty password.
                    user = CreateUser();
                    user.Name = userName;
                    user.Password = string.Empty;

                    directoryEntry = synchronizer.AssociateAndSynchronizeUser(user);

                    // When no AD entry matches, the pending user is discarded before the exception
                    // leaves.
                    if (directoryEntry == null)
                    {
                        CancelChanges();
                        throw new ArgumentException(string.Format("Could not find matching Active Directory entry for user {0}", userName));
                    }

                    // Set the parent group specified
                    if (parentGroup != null && parentGroup != SymphonyUsersGroup)
                    {
                        // The user is added to parentGroup only when one was given and it is not
                        // SymphonyUsersGroup.
                        AddUserToGroup(user, parentGroup);
                    }

                    // sync the group membership, won't be added to administrator based on the group membership alone
                    if (parentGroup != AdministratorGroup)
                    {
                        // Membership is copied from the AD entry unless parentGroup is
                        // AdministratorGroup; in that case the user keeps only that group.
                        synchronizer.SynchronizeGroupMembership(directoryEntry);
                        // Verify the new user is now a member of some valid user group, otherwise remove the user and cancel changes
                        if (user.Parents.Count == 0)
                        {
                            // A user that ends up with no parent group is removed and the pending
                            // changes discarded, so nothing is saved.
                            DeleteUser(user);
                            CancelChanges();
                            throw new UnauthorizedAccessException("User is not a member of a valid group");
                        }
                    }
                }
                // Only reached after association, and after membership checks when they apply, so
                // every saved user has an AD entry.
                Save();
                m_logger.Log(LogLevels.logINFORMATION, "CreateActiveDirectoryUser", "User {0} created for Active Directory {1}.", user, directoryEntry.ToString(true));
                return user;
            }
        }

        #endregion

        #region IUserInformationProvider Members

        internal void HandleAuthenticationModeChange(TAuthenticationMode newAuthenticationMode)
        {
            // The disable and enable helpers lock the same object again, which works because
            // Monitor locks are re-entrant on the same thread.
            lock (m_adSyncTimerLock)
            {
                switch (newAuthenticationMode)
                {
                    // Leaving AD mode stops the daily timer and strips every AD link from users
                    // and groups.
                    case TAuthenticationMode.Seer:
                        DisableActiveDirectorySynchronizationTimer();
                        RemoveActiveDirectoryAssociations();
                        break;
                    // Modes other than the two listed change nothing here.
                    case TAuthenticationMode.AD:
                        // background sync to make sure mapping is good enough to continue with logging in
                        SynchronizeWithActiveDirectoryAsync();
                        EnableActiveDirectorySynchronizationTimer();
                        break;
                }
           }
        }

        #endregion

        #region UserManager BaseMembers

        internal override CUserBase InstantiateUser(DataRow row)
        {
            // Each user row becomes a CUser, which is what makes the as-casts in GetUser succeed.
            return new CUser(row, this);
        }

        internal override CUserGroupBase InstantiateUserGroup(DataRow row)
        {
            return new CUserGroup(row, this);
        }
        
        protected override DataSet GetData()
        {
            using (GetWriteLock())
            {
                // _securityManagerReadTx is null for the shared instance, and a copy built with a
                // transaction reads inside it.
                return CUserManagerDAL.GetData(_securityManagerReadTx);
            }
		}

        private void AnalyzeChanges(DataSet userData)
        {
            Dictionary<Guid, UserChange> changes = new Dictionary<Guid, UserChange>();
            List<LegacySecurityChange> additionalChanges = new List<LegacySecurityChange>();
            // AD mapping is only tracked in AD mode; forceADMappingDone stays false otherwise and
            // no synchronization starts.
            bool forceADMapping = (SecurityManager.CurrentAuthenticationMode == TAuthenticationMode.AD);
            bool forceADMappingDone = false;

            // Analyze changes in the user table
            foreach (DataRow row in userData.Tables[TABLE_USER].Rows)
            {
                bool deleted;
                PrincipalChangeType princpalChange = PrincipalChangeType.None;

                // One row can carry several flags; for example, a new password plus Disabled gives
                // CredentialsChanged | Disabled.
                if (row.ValueChanged("PasswordHash") || row.ValueChanged("LoginId"))
                {
                    princpalChange |= PrincipalChangeType.CredentialsChanged;
                }
                if (row.ValueChanged("Disabled"))
                {
                    princpalChange |= PrincipalChangeType.Disabled;
                }
                if (forceADMapping && !forceADMappingDone)
                {
                    // The check stops once it is true; the first added user row or the first
                    // changed ActiveDirectoryID triggers a synchronization after analysis.
                    forceADMappingDone = row.ValueChanged("ActiveDirectoryID") || row.RowState == DataRowState.Added;                    
                }

                if (princpalChange != PrincipalChangeType.None)
                {
                    // Deleted users are skipped, as the copy cannot look them up.
                    Guid userId = GetIdFromRow(row, userData.Tables[TABLE_USER].Columns["SecurityID"], out deleted);
                    if (!deleted)
                    {
                        CUserModelBase user = GetUser(userId);
                        AnalyzeChange(user, changes, Status.None, princpalChange);                       
                    }
                }
                if (row.ValueChanged("XML"))
                {
                    Guid userId = GetIdFromRow(row, userData.Tables[TABLE_USER].Columns["SecurityID"], out deleted);
                    if (!deleted)
                    {
                        GetUser(userId);
                        // A changed XML column is reported as a legacy security change carrying
                        // the new XML text.
                        LegacySecurityChange legacySecurityRights = new LegacySecurityChange(userId, row["XML"].ToString());
                        additionalChanges.Add(legacySecurityRights);
                    }
                }
            }
            foreach (DataRow row in userData.Tables[TABLE_USERGROUP].Rows)
            {
                if (forceADMapping && !forceADMappingDone)
                {
                    // Added groups count only when they already carry an AD ID.
                    forceADMappingDone = row.ValueChanged("ActiveDirectoryID") || (row.RowState == DataRowState.Added && !string.IsNullOrEmpty(row["ActiveDirectoryID"].ToString()));
                }
            }
            foreach (DataRow row in userData.Tables[TABLE_USERTOGROUP].Rows)
            {
                bool deleted;
                Guid userId = GetIdFromRow(row, userData.Tables[TABLE_USERTOGROUP].Columns["UserID"], out deleted);
                Guid groupId = GetIdFromRow(row, userData.Tables[TABLE_USERTOGROUP].Columns["GroupID"], out deleted);
                if (forceADMapping && !forceADMappingDone)
                {
                    // Any membership change touching the administrator group triggers
                    // synchronization.
                    forceADMappingDone = AdministratorGroup.ID.Equals(groupId);                    
                }

                // For a membership row whose user was already removed, GetUser returns null: no change
                // is reported for it.
                CUserModelBase user = GetUser(userId);
                if (user != null) AnalyzeChange(user, changes, Status.MembershipChanged, PrincipalChangeType.None);
            }
            foreach (DataRow row in userData.Tables[TABLE_GROUPTOGROUP].Rows)
            {
                bool deleted;
                Guid groupId = GetIdFromRow(row, userData.Tables[TABLE_GROUPTOGROUP].Columns["GroupID"], out deleted);
                CUserModelBase user = GetGroup(groupId);
                if (user != null) AnalyzeChange(user, changes, Status.MembershipChanged, PrincipalChangeType.None);
            }
            // Events are published only when something changed, with one UserChange per principal.
            if (changes.Count > 0)
            {
                UserChangeEventArgs userChanges = new UserChangeEventArgs();
                foreach (UserChange change in changes.Values)
                {
                    userChanges.AddChange(change);
                }
                ((EventAggregator)EventBroker.Instance).GetEvent<UserChangeEvent>().Publish(userChanges);
            }
            if (additionalChanges.Count > 0)
            {
                LegacySecurityChangeEventArgs legacySecurityChanges = new LegacySecurityChangeEventArgs();
                foreach (var legacySecurityChange in additionalChanges)
                {
                    legacySecurityChanges.AddChange(legacySecurityChange);
                }
                ((EventAggregator)EventBroker.Instance).GetEvent<LegacySecurityChangeEvent>().Publish(legacySecurityChanges);
            }
            // Synchronization runs in the background after the events are published.
            if (forceADMappingDone)
            {
                SynchronizeWithActiveDirectoryAsync();
            }

        }

        /// <summary>
        /// Merges changes per principal ID: a user with CredentialsChanged from the user table and
        /// MembershipChanged from the membership table ends up as one UserChange holding both
        /// flags.
        /// </summary>
        private void AnalyzeChange(CUserModelBase user, Dictionary<Guid, UserChange> changes, Status securityChange, PrincipalChangeType principalChange)
        {
            UserChange change;
            if (!changes.TryGetValue(user.ID, out change))
            {
                change = new UserChange(user, securityChange, principalChange);
                changes.Add(user.ID, change);
            }
            else
            {
                change.Changes |= securityChange;
                change.PrincipalChanges |= principalChange;
            }
        }

        /// <summary>
        /// Returns the ID from the (possibly deleted) row
        /// </summary>
        private static Guid GetIdFromRow(DataRow dataRow, DataColumn identityColumn, out bool isDeleted)
        {
            Guid result;
            // Current values of a deleted DataRow cannot be read, so the ID comes from its
            // Original version and isDeleted is set to true.
            if (dataRow.RowState != DataRowState.Deleted)
            {
                result = new Guid(dataRow[identityColumn].ToString());
                isDeleted = false;
            }
            else
            {
                result = new Guid(dataRow[identityColumn, DataRowVersion.Original].ToString());
                isDeleted = true;
            }
            return result;
        }

        protected override bool SaveData(DataSet userData, bool performAsynchronously)
        {
            // bool.Parse accepts only True or False in any casing, and any other value in these
            // settings throws.
            bool useFederation = bool.Parse(ConfigUtils.GetSettingGlobal("Federation", "UseFederation", "False"));
            bool federateUsers = bool.Parse(ConfigUtils.GetSettingGlobal("Federation", "FederateUsers", "False"));
            bool adMode = SecurityManager.CurrentAuthenticationMode == TAuthenticationMode.AD;

            // A null DataSet is logged and refused with false before any lock is taken.
            if (userData == null)
            {
                m_logger.Log(LogLevels.logDBUG3, "SaveData", "Not saving because user data is null");
                return false;
            }

            // Make a copy of the dataset so that it is safe for the asynchronous operations
            DataSet changes;
            using (GetWriteLock())
            { 
                // The copy is taken under the same write lock as the save, so the analysis gets
                // exactly the rows that were written.
                changes = userData.Copy();
                // The claim maker saves in the same connection and transaction as the user data,
                // and the flag is true only when both federation settings are on and the mode is
                // not AD.
                CUserManagerDAL.SaveData(userData, (conn, trans) =>
                    {
                        SecurityClaimMaker.Save(conn, trans);
                    }, useFederation && federateUsers && !adMode);
                // Clearing the field makes the getter create a new ClaimMaker for the next save.
                SecurityClaimMaker = null;
            }

            // Now analyze the saved changes in a human-readable way
            AnalysisData data;
            data.UserChanges = changes;
            // A local copy with no timer, loaded after the save, is the instance that analyzes the
            // changes.
            data.UserManager = new CUserManager();

            if (performAsynchronously)
            {
                AILog.Log(LogLevels.logVERBOSE, "Reloading data on separate thread.");
                // Exceptions are logged on the pool thread, and SaveData returns true without
                // waiting for the refresh or the analysis.
                ThreadPool.QueueUserWorkItem(state =>
                {
                    try
                    {
                        HandleUserModelChanged(state);
                    }
                    catch (Exception ex)
                    {
                        m_logger.Log(LogLevels.logERROR, "HandleUserModelChanged", ex.ToString());
                    }
                }, data);
            }
            else
            {
                HandleUserModelChanged(data);
            }
            return true;
        }

        protected override void RemoveUnusedUserReports(CUserBase user)
        {
            // The current user is the one whose name matches the thread's principal; GetUser gives
            // null when there is none.
            string userName = Thread.CurrentPrincipal.Identity.Name;
            CUser currentUser = GetUser(userName);
                RemoveUnusedUserReports(user, currentUser);
        }

        #endregion

        #region Properties

        public override CSecurityManagerBase SecurityManager
        {
            get
            {
                // Fetched on first use and shared by every instance through the static field.
                if (s_securityManager == null)
                {
                    s_securityManager = CSecurityManager.GetSecurityManager();
                }
                return s_securityManager;
            }
        }

        public override ClaimMakerBase SecurityClaimMaker
        {
            get
            {
                if (m_claimMaker == null)
                {
                    m_claimMaker = new ClaimMaker();
                }
                return m_claimMaker;
            }
            set
            {
                // A value that is not a ClaimMaker becomes null, so the getter creates a new one.
                m_claimMaker = value as ClaimMaker;
            }
        }


        #endregion
    }
}
