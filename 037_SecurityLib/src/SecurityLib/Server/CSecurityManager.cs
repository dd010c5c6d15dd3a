/*
 * Authenticates credentials, either against locally stored password hashes or through Active
 * Directory, and turns each resulting identity into a principal that carries a security token.
 * Principals are cached in two dictionaries guarded by m_tokenLock, and their tokens are also
 * written to the database so that any server can rebuild them by token id. Authenticate and
 * HasRight go through AuthenticateInternal and then GetPrincipal(SeerIdentity), which tries the
 * cache first, then the database, and otherwise generates a new token. User, resource, claim and
 * profile changes arrive through event-broker subscriptions and the public Note* methods, which
 * drop cached principals, delete stored tokens, publish TokenStatusChangedEvent and forward the
 * change to servers through WebServiceInvoker. A timer periodically refreshes the base security
 * data at a configured interval in minutes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Security.Principal;
using System.Threading;
using System.Timers;
using Seer;
using Seer.BaseLibCS;
using Seer.BaseLibCS.Communication;
using Seer.BaseLibCS.Events;
using Seer.BaseLibCS.Utils;
using Seer.DataAccess.SecurityLib;
using Seer.Database.BaseLibCS;
using Seer.Database.Registration;
using Seer.DataExtensions;
using Seer.Events;
using Seer.Exceptions;
using Seer.Internationalization;
using Seer.Logging;
using Seer.Utilities;
using SecurityLib.Events;
using SecurityLib.Proxy.Internal.Security;

namespace SecurityLib.Server
{
    /// <summary>
    /// The manager for the Security Subsystem.  Manages security tokens, authenticates users, and
    /// performs other management functions.
    /// </summary>
    public class CSecurityManager : CSecurityManagerBase, IDisposable
    {
        /// <summary>
        /// Default command timeout in seconds for token and claim database calls, used when the
        /// Farm/DatabaseCommandTimeout setting is absent.
        /// </summary>
        private const int DBCOMMAND_TIMEOUT_SECONDS = 300;
        /// <summary>
        /// A value of -1 means the timeout setting has not been read yet. GetDBCommandTimeout
        /// replaces it with the parsed setting on its first successful call.
        /// </summary>
        private static int s_dbCommandTimeoutSeconds = -1;

        /// <summary>
        /// Built on first use from the configured system credentials' name, always in Seer mode.
        /// AuthenticateInternal returns this identity for the system user without any user-manager
        /// lookup, whatever the current authentication mode is.
        /// </summary>
        private static readonly Lazy<SeerIdentity> s_systemIdentity = new Lazy<SeerIdentity>(
            () => new SeerIdentity(ConfigUtils.GetSystemCredentials().Name, TAuthenticationMode.Seer));

        /// <summary>
        /// Lazily created singleton. If construction fails, the error is written to the event log
        /// and rethrown wrapped. With the default Lazy&lt;T&gt; thread-safety mode, the factory's
        /// exception is cached, so later GetSecurityManager calls rethrow it rather than retrying
        /// construction.
        /// </summary>
        private static readonly Lazy<CSecurityManager> Instance =
            new Lazy<CSecurityManager>(() =>
                {
                    try
                    {
                        return new CSecurityManager(EventBroker.Instance);
                    }
                    catch (Exception e)
                    {
                        var msg = "Main Security Manager error: " + e;
                        EventLogLogger.LogToEventLog(EventLogSource.SecurityManager, msg, EventLogEntryType.Error);
                        throw new Exception("Failed to load Security Manager", e);
                    }
                });

        /// <summary>
        /// Maps a token id to its principal and the UTC time it was cached. It is kept in step with
        /// m_dictTokenIDByIdentity: CachePrincipal and RemovePrincipalFromCache update both maps
        /// under m_tokenLock.
        /// </summary>
        private readonly Dictionary<Guid, PrincipalTimestampPair> m_dictPrincipalByTokenID = new Dictionary<Guid, PrincipalTimestampPair>();
        /// <summary>
        /// Reverse map from identity to token id, used by GetPrincipal(SeerIdentity) to find an
        /// already-issued token. Lookups match according to SeerIdentity's own equality.
        /// </summary>
        private readonly Dictionary<SeerIdentity, Guid> m_dictTokenIDByIdentity = new Dictionary<SeerIdentity, Guid>();

        /// <summary>
        /// Created on first access through the UserManager property, never directly.
        /// </summary>
        private global::UserModel.Server.CUserManager m_userManager;
        /// <summary>
        /// Fires RefreshTimer_Elapsed. Its interval is reset by that handler on each tick to line
        /// up with the last refresh time.
        /// </summary>
        private readonly System.Timers.Timer m_refreshTimer;
        /// <summary>
        /// UTC time of the last Refresh call. The timer handler measures elapsed minutes from this
        /// value.
        /// </summary>
        private DateTime m_lastRefreshTime;
        private readonly IEventAggregator m_eventBroker;

        // two locks used so tokens can be cached and manipulated without getting the 
        // security data from the DB  This allows the system to run without a DB connection.
        private readonly Object m_tokenLock = new Object();
        /// <summary>
        /// Used only by the double-checked creation inside the UserManager property.
        /// </summary>
        private readonly Object m_userManagerLock = new Object();
        /// <summary>
        /// Created on first use through the AD property and disposed by Dispose(bool).
        /// </summary>
        private CActiveDirectory m_ad;

        /// <summary>
        /// Gets the current authentication mode
        /// </summary>
        /// <returns></returns>
        public override TAuthenticationMode CurrentAuthenticationMode
        {
            // The database setting is read only while the field is Uninitialized. If the stored
            // setting cannot be parsed, GetAuthenticationModeFromDB returns Uninitialized again,
            // so every access repeats the lookup until a valid value is stored.
            get
            {
                if (m_authenticationMode == TAuthenticationMode.Uninitialized)
                {
                    m_authenticationMode = this.GetAuthenticationModeFromDB();
                }
                return m_authenticationMode;
            }
        }

        private CActiveDirectory AD
        {
            // Creates the Active Directory helper the first time it is needed. After Dispose has
            // cleared m_ad, this creates a new one.
            get { return m_ad = m_ad ?? new CActiveDirectory(); }
        }

        /// <summary>
        /// Gets an array of all currently cached principals
        /// </summary>
        private SeerPrincipal[] Principals
        {
            get
            {
                // Copies the values out under the lock so that callers can enumerate the result,
                // and even remove cache entries while doing so, without touching the live
                // dictionary.
                var principals = new List<SeerPrincipal>();

                lock (m_tokenLock)
                {
                    foreach (var p in m_dictPrincipalByTokenID.Values)
                    {
                        principals.Add(p.Principal);
                    }
                }

                return principals.ToArray();
            }
        }


        protected global::UserModel.Server.CUserManager UserManager
        {
            // Double-checked creation: the outer check avoids taking the lock once the manager
            // exists, and the inner check stops two threads that both passed the outer check from
            // each calling GetUserManager.
            get
            {
                if (m_userManager == null)
                {
                    lock (m_userManagerLock)
                    {
                        if (m_userManager == null)
                        {
                            m_userManager = global::UserModel.Server.CUserManager.GetUserManager();
                        }
                    }
                }
                return m_userManager;
            }
        }

        /// <summary>
        /// Private constructor to manage the singleton instance.  Seee <see cref="Instance"/>.
        /// </summary>
        /// <param name="eventBroker"></param>
        private CSecurityManager(EventBroker eventBroker)
        {
            // The event broker and logger are assigned before Initialize runs. The timer and the
            // event subscriptions are set up only after Initialize returns, so no handler is
            // registered before the data load completes.
            m_eventBroker = eventBroker;

            m_logger = new Logger(this, FunctionalArea.Security);

            Initialize();

            // Stamped here so that the first timer tick measures elapsed time from construction.
            m_lastRefreshTime = DateTime.UtcNow;
            int interval;
            // The setting is in minutes, and a non-numeric value falls back to 30. For example,
            // "45" gives 45 × 60000 = 2,700,000 ms; the default gives 1,800,000 ms.
            interval = int.TryParse(ConfigUtils.GetSettingGlobal("Security", "SecurityManagerAutoRefreshRate", "30"), out interval) ? interval : 30;
            m_refreshTimer = new System.Timers.Timer();
            m_refreshTimer.Elapsed += RefreshTimer_Elapsed;
            // Convert minutes to millisecond
            m_refreshTimer.Interval = interval * 60000;
            // Starting the timer here means the first Elapsed event comes one full interval after
            // construction.
            m_refreshTimer.Enabled = true;

            // The filter predicate passes only NotInUse status changes to HandleTokenNotInUse. The
            // other handlers receive every event of their type. The ServiceEvent subscription uses
            // the broker's default thread option instead of ThreadOption.Publisher.
            m_eventBroker.GetEvent<TokenStatusChangedEvent>().Subscribe(HandleTokenNotInUse, ThreadOption.Publisher, false, args => args.Status == TokenStatus.NotInUse);
            m_eventBroker.GetEvent<UserChangeEvent>().Subscribe(HandleUserChange, ThreadOption.Publisher);
            m_eventBroker.GetEvent<LegacySecurityChangeEvent>().Subscribe(HandleLegacySecurityChange, ThreadOption.Publisher);
            m_eventBroker.GetEvent<ResourceChangeEvent>().Subscribe(HandleResourceChange, ThreadOption.Publisher);
            m_eventBroker.GetEvent<ServiceEvent>().Subscribe(HandleServiceEvent);
            m_logger.Log(LogLevels.logMINIMAL, "CSecurityManager", "Refresh timer starts with interval {0} minutes", interval);
        }

        /// <summary>
        /// Constructor for tests only.  Does not load any security data.
        /// </summary>
        /// <param name="onlyForTest">Unused.</param>
        /// <param name="eventBroker">The event broker; the global broker is used when null.</param>
        public CSecurityManager(int onlyForTest, IEventAggregator eventBroker = null)
        {
            // Fixing the mode to Seer means CurrentAuthenticationMode never reads the database.
            // This constructor loads no data, starts no timer and subscribes to no events, so only
            // the in-memory token paths behave normally.
            m_authenticationMode = TAuthenticationMode.Seer;
            m_eventBroker = eventBroker ?? EventBroker.Instance;
        }

        /// <summary>
        /// Resets the singleton instance if it has been created.
        /// </summary>
        public static void StaticReset()
        {
            // Checking IsValueCreated first means StaticReset never triggers construction of the
            // manager just to reset it.
            if (Instance.IsValueCreated)
            {
                Instance.Value.Reset();
            }
        }

        /// <summary>
        /// This is just a factory for getting the Singleton instance.
        /// </summary>
        /// <returns>The Singleton instance.</returns>
        public static CSecurityManager GetSecurityManager()
        {
            // The first call runs the private constructor: data load, timer start and event
            // subscriptions. A construction failure surfaces here wrapped in an Exception.
            return CSecurityManager.Instance.Value;
        }

        /// <summary>
        /// Gets whether the current authenticated user (the Principal named by Thread.CurrentPrincipal.Identity.Name)
        /// has the specified permission for the specified resource.
        /// </summary>
        /// <param name="cred">The <see cref="Seer.Credentials"/> containing the name and password.</param>
        /// <param name="resource">The secure resource</param>
        /// <param name="right">The particular right for which to test.</param>
        /// <returns>True if the current user has the requested right for the indicated resource.</returns>
        public bool HasRight(Credentials cred, ISecureResource resource, SecurityRight right)
        {
            // Authenticates the credentials, then gets or creates the cached principal. Because
            // cacheToken is true, this can insert a token row into the database. Any failure,
            // including a rejected login, is logged and turned into false instead of being thrown.
            try
            {
                var identity = this.AuthenticateInternal(cred);
                var principal = GetPrincipal(identity, true);

                return principal.HasRight(resource, right);
            }
            catch (UnauthorizedAccessException e)
            {
                m_logger.Log(LogLevels.logMEDIUM, "HasRight", "user {0} does not have right {1} on resource {2}: {3}", cred, right, resource, e);
                return false;
            }
            catch (Exception e)
            {
                m_logger.Log(LogLevels.logERROR, "HasRight", "Error checking right {0} for user {1} on resource {2}: {3}",
                    right, cred, resource, e);
                return false;
            }
        }

        /// <summary>
        /// Gets whether the current authenticated user (the Principal named by Thread.CurrentPrincipal.Identity.Name)
        /// has the specified permission for the specified resource.
        /// </summary>
        /// <param name="username">The username</param>
        /// <param name="resource">The secure resource</param>
        /// <param name="right">The particular right for which to test.</param>
        /// <returns>True if the current user has the requested right for the indicated resource.</returns>
        public bool HasRight(String username, ISecureResource resource, SecurityRight right)
        {
            try
            {
                // No password is checked on this path. The identity is built straight from the
                // name in the current mode, and GetPrincipal loads or generates its token, which
                // throws for an unknown name and so yields false.
                var identity = new SeerIdentity(username, CurrentAuthenticationMode);
                var principal = GetPrincipal(identity, /*cacheToken*/true);

                return principal.HasRight(resource, right);
            }
            catch (UnauthorizedAccessException e)
            {
                m_logger.Log(LogLevels.logMEDIUM, "HasRight", "user {0} does not have right {1} on resource {2}: {3}", username, right, resource, e);
                return false;
            }
            catch (Exception e)
            {
                m_logger.Log(LogLevels.logERROR, "HasRight", "Error checking right {0} for user {1} on resource {2}: {3}",
                    right, username, resource, e);
                return false;
            }
        }

        /// <summary>
        /// Clear tokens from memory.  This is used when token information is discovered to be untrustworthy.
        /// </summary>
        /// <param name="tokenIds">The tokens that are no longer valid.</param>
        public void NoteTokensInvalid(Guid[] tokenIds)
        {
            // All ids are removed under one hold of the lock, so no reader sees a half-cleared
            // set. Ids that are not cached are ignored by RemovePrincipalFromCache. Only the
            // in-memory cache is changed; database rows stay as they are.
            lock (m_tokenLock)
            {
                foreach (var t in tokenIds)
                {
                    RemovePrincipalFromCache(t);
                }
            }

            // The TokenInvalid event is published after the lock is released, and an empty array
            // publishes nothing.
            if (0 != tokenIds.Length)
            {
                PublishTokensInvalid(new List<Guid>(tokenIds));
            }
        }

        /// <summary>
        /// Notice of principals that have changed and should no longer be treated as valid.
        /// </summary>
        /// <param name="principalIds">The IDs for the principals that have changed.</param>
        public void NotePrincipalChange(Guid[] principalIds)
        {
            // Passing false clears matching principals from memory only, so their database token
            // rows remain and can be reloaded by GetPrincipal(Guid).
            NotePrincipalChangeInternal(new List<Guid>(principalIds), false);
        }

        public void NoteResourceChange(Guid[] resourceIds)
        {
            // The resource ids are only logged. Every cached principal whose token is a
            // PrincipalToken has its token cache cleared, whichever resources changed.
            AILog.Log(LogLevels.logVERBOSE | LogLevels.logDETAILED, "NoteResourceChange", string.Join(", ", resourceIds));
            // ClearCache runs inside the Select projection, so the clearing happens as ToList
            // enumerates, before the event is published. Tokens of any other type are skipped.
            var changedPrincipals = Principals
                .Select(p => p.Token as PrincipalToken)
                .Where(t => t != null)
                .Select(t =>
                {
                    t.ClearCache();
                    return t.TokenID;
                })
                .ToList();
            // ImplicitClaimsInvalid is published instead of TokenInvalid because the principals
            // stay cached and keep their token ids; only their derived data was dropped.
            if (changedPrincipals.Count > 0)
            {
                var args = new TokenStatusEventArgs(TokenStatus.ImplicitClaimsInvalid, changedPrincipals);
                m_eventBroker.GetEvent<TokenStatusChangedEvent>().Publish(args);
            }
        }

        /// <summary>
        /// Note that the active profile may have changed and reload
        /// the cached security profile and data if appropriate.
        /// </summary>
        /// <param name="profileId">The profile that is now active.</param>
        public void NoteActiveProfileChange(int profileId)
        {
            // Compares the id with the active profile under m_profileLock and reloads data only
            // when it differs.
            NoteActiveProfileChangeInternal(profileId);
        }

        /// <summary>
        /// Gets the complete set of security claims for the specified resources and the currently
        /// active security profile
        /// </summary>
        /// <param name="resourceIds">The resources.</param>
        /// <param name="iProfileID">The profile ID.</param>
        /// <returns></returns>
        public DataSet GetResourcePermissions(Guid[] resourceIds, int iProfileID)
        {
            // Thin public wrapper over the GetPermissions override, which goes straight to the
            // data access layer without caching.
            return GetPermissions(resourceIds, iProfileID);
        }
        /// <summary>
        /// Read directly from the data access layer on each call; nothing is cached here.
        /// </summary>
        public List<Guid> GetGroupResources()
        {
            return CSecurityManagerDAL.GetGroupResources();
        }
        /// <summary>
        /// Gets the complete set of security data for the specified principals and the currently
        /// active security profile
        /// </summary>
        /// <param name="principalIds">The principals.</param>
        /// <param name="iProfileID">The profile ID.</param>
        /// <returns></returns>
        public DataSet GetPrincipalClaims(Guid[] principalIds, int iProfileID)
        {
            // Thin public wrapper over the GetClaims override, which looks up claims by principal
            // id for the given profile.
            return GetClaims(principalIds, iProfileID);
        }

        /// <summary>
        /// Saves the profile changes from a <see cref="DataTable"/> of <see cref="SecurityProfile"/> to the database.
        /// </summary>
        /// <param name="profileDT">The profile DT.</param>
        public void SaveProfileChanges(DataTable profileDT)
        {
            // Delegates to SaveProfiles, which also reloads data, grants the administrator group
            // claims in new profiles and multicasts a change notice.
            SaveProfiles(profileDT);
        }

        /// <summary>
        /// Gets the security model (Resources, Rights, and ResourceRights)
        /// </summary>
        /// <returns>A DataSet filled with the security model</returns>
        public DataSet GetSecurityModel()
        {
            // Double-checked lazy load of the security model into the base class's m_securityData.
            // After the first load, the lock is not taken again.
            if (m_securityData == null)
            {
                lock (m_securityDataLock)
                {
                    if (m_securityData == null)
                    {
                        m_securityData = LoadSecurityModel();
                    }
                }
            }
            return m_securityData;
        }

        /// <summary>
        /// Sets the active security profile by id.
        /// </summary>
        /// <param name="iProfileId">The profile ID to set.</param>
        public void SetActiveProfile(int iProfileId)
        {
            // An unknown id throws InvalidOperationException. Otherwise the profile overload
            // deletes stored tokens and persists the id, but only if the profile differs from the
            // active one.
            var profile = GetProfile(iProfileId);
            if (null == profile)
            {
                throw new InvalidOperationException(string.Format("Profile {0} does not exist", iProfileId));
            }
            SetActiveProfile(profile);
        }

        public void SetAuthenticationMode(TAuthenticationMode authenticationMode)
        {
            var method = ReflectionUtilities.GetCurrentMethodName();
            // Uninitialized is rejected because CurrentAuthenticationMode uses that value as its
            // signal to reload the mode from the database.
            if (TAuthenticationMode.Uninitialized == authenticationMode)
            {
                throw new InvalidOperationException(string.Format("Cannot set authentication mode to {0}", authenticationMode));
            }

            m_logger.Log(LogLevels.logMEDIUM, method, "Setting authentication mode to {0}", authenticationMode);
            // The mode is set in memory first and then persisted under Main/UserModel, the same
            // key GetAuthenticationModeFromDB reads. A HandleServiceEvent reload therefore picks
            // up the same value.
            m_authenticationMode = authenticationMode;
            DbUtils.SetSettingGlobal("Main", "UserModel", authenticationMode.ToString());

            // Let the User Manager make any appropriate changes to the user database.
            using (PerformAsSystemUser())
            {
                // The user manager's adjustment runs inside a system-user SecureScope, which ends
                // when the using block disposes it.
                this.UserManager.HandleAuthenticationModeChange(authenticationMode);
            }
            m_logger.Log(LogLevels.logMEDIUM, method, "Completed setting authentication mode to {0}", authenticationMode);
        }

        /// <summary>
        /// Authenticates the passed <see cref="Credentials"/> and returns a <see cref="Guid"/> TokenId.
        /// </summary>
        /// <param name="credentials">The credentials to be authenticated.</param>
        /// <param name="suppressExceptionLogging">Set to true to suppress logging of the UnauthorizedAccessException.</param>
        /// <returns>A token that can subsequently be used to obtain the serialized principal.</returns>
        /// <exception cref="UnauthorizedAccessException">If the user is not authenticated.</exception>
        public Guid Authenticate(Credentials credentials, bool suppressExceptionLogging = false)
        {
            // AuthenticateInternal throws UnauthorizedAccessException on failure. On success
            // GetPrincipal returns the cached, stored or newly generated principal, so repeated
            // logins for the same identity return the same token id while it stays cached.
            var identity = this.AuthenticateInternal(credentials, suppressExceptionLogging);
            var token = GetPrincipal(identity, /*cacheToken*/true);
            return token.TokenID;
        }

        /// <summary>
        /// Authenticates the passed <see cref="Credentials"/> for a Two Man Rule and returns a <see cref="Guid"/> TokenId.
        /// </summary>
        /// <param name="credentials">The credentials to be authenticated.</param>
        /// <param name="credentials1"></param>
        /// <param name="credentials2"></param>
        /// <returns>A token that can subsequently be used to obtain the serialized principal.</returns>
        /// <exception cref="UnauthorizedAccessException">If the user is not authenticated.</exception>
        public Guid Authenticate(Credentials credentials, Credentials credentials1, Credentials credentials2)
        {
            // The returned token belongs to the first credential's user; the other two credentials
            // only vouch for that user.
            var identity = this.AuthenticateInternal(credentials, credentials1, credentials2);
            var token = GetPrincipal(identity, /*cacheToken*/true);
            return token.TokenID;
        }

        public Guid GetTokenId(String userName)
        {
            // The system user name always gets Seer mode, matching s_systemIdentity, so it hits
            // the same cache entry as an authenticated system login. No password is checked here.
            var identity = new SeerIdentity(userName, userName == SYSTEM_USERNAME ? TAuthenticationMode.Seer : CurrentAuthenticationMode);
            var token = GetPrincipal(identity, true);
            return token.TokenID;
        }

        public SerializedToken GetSerializedTokenForCurrentPrincipal()
        {
            var method = ReflectionUtilities.GetCurrentMethodName();

            // In AD mode GetCurrentPrincipal may replace Thread.CurrentPrincipal. When the
            // thread's principal is not a SeerPrincipal, an empty SerializedToken is returned
            // instead of throwing.
            var principal = GetCurrentPrincipal();
            if (null == principal)
            {
                m_logger.Log(LogLevels.logIPC, method, "Could not find current principal.");
                return new SerializedToken();
            }
            var token = new SerializedToken(principal.Token, ActiveSecurityProfile.ID, principal.Identity.Name);
            m_logger.Log(LogLevels.logIPC, method, "Returning token {0}.", token.TokenId);
            return token;
        }

        public SerializedToken GetSerializedToken(Guid tokenId)
        {
            m_logger.Log(LogLevels.logIPC, "GetSerializedToken", "Request for token {0}", tokenId);

            // Only the memory cache is consulted. Unlike GetPrincipal(Guid), there is no database
            // fallback, so a token that is stored but not cached throws TokenNotFoundException.
            var principal = GetPrincipalFromCache(tokenId);
            if (null == principal)
            {
                throw new TokenNotFoundException(tokenId);
            }
            return new SerializedToken(principal.Token, ActiveSecurityProfile.ID, principal.Identity.Name);
        }

        public void Reset()
        {
        }

        public void Dispose()
        {
            // Standard dispose pattern; SuppressFinalize is called after the managed resources
            // have been released.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // The only owned resource is the Active Directory helper. Clearing m_ad means the AD
            // property would build a fresh one if it is used after disposal.
            if (disposing && m_ad != null)
            {
                m_ad.Dispose();
                m_ad = null;
            }
        }

        internal SecureScope PerformAsSystemUser()
        {
            // The returned scope wraps a SystemToken's id. Callers are expected to dispose it to
            // leave the system context, as the using blocks in this class do.
            var systemToken = new SystemToken();
            return new SecureScope(systemToken.TokenID);
        }

        internal SeerPrincipal GetPrincipal(Guid tokenID)
        {
            SeerPrincipal principal;
            // Checks the cache first. On a miss, the token is read from the database and rebuilt
            // into a principal, which is cached so the next lookup stays in memory. The lock is
            // held throughout, so two threads cannot both reload the same id.
            lock (m_tokenLock)
            {
                principal = GetPrincipalFromCache(tokenID);
				if (null == principal)
				{
					// The database was supposed to have stored the token when we authenticated, except for the System user
					// But apparently, they're just not there.  Probably the DB timeout was too short.
					string name;
					// Returns null when the database is disconnected, when no row exists, or when
					// the stored token's id or profile does not match; in the mismatch case the
					// row is also deleted.
					var token = GetTokenFromDb(tokenID, out name);
					if(token == null)
					{
						throw new TokenNotFoundException(tokenID);
					}

					// A principal rebuilt from the database always gets a Seer-mode identity
					// carrying the stored name.
					principal = new SeerPrincipal(new SeerIdentity(name, TAuthenticationMode.Seer), token);
                    CachePrincipal(principal);
				}
			}
            return principal;
        }

        internal void SaveClaims(SecurityClaimDS.ClaimTableDataTable claimTable, DbConnection cn = null, DbTransaction tx = null)
        {
            // bool.Parse accepts only true or false, in any case; anything else throws
            // FormatException. Users are federated only when roles are. For example,
            // UseFederation=False with FederateUsers=True leaves both flags false.
            var federateRoles = bool.Parse(ConfigUtils.GetSettingGlobal("Federation",
                    "UseFederation", "False"));
            var federateUsers = federateRoles && bool.Parse(ConfigUtils.GetSettingGlobal("Federation",
                "FederateUsers", "False"));

            // The claims are saved synchronously first. Working out which tokens the changes
            // affect is deferred to the thread pool, so the caller returns as soon as the save
            // completes.
            CSecurityManagerDAL.SaveClaims(claimTable, GetDBCommandTimeout(), federateRoles, federateUsers, cn, tx);

            //  Now, analyze all the changed claims to discover what tokens are affected by
            //  these changes.  Put this into a background thread so the client doesn't have
            //  to wait for the analysis to complete.
            AnalysisData analysisData;
            // The active profile id is captured at save time, so a later profile switch does not
            // change which claim rows the background analysis considers.
            analysisData.ClaimData = claimTable;
            analysisData.ActiveProfileId = ActiveSecurityProfile.ID;
            // The struct is boxed as the work item's state. AnalyzeChangesDirect catches its own
            // exceptions, so a failure there is logged rather than escaping on the pool thread.
            ThreadPool.QueueUserWorkItem(AnalyzeChangesDirect, analysisData);
        }

        private bool DbConnected()
        {
            // Checked before each token database operation below. When the database is down, reads
            // return null or an empty array, while InsertTokenIntoDb throws.
            return DbUtils.libDbConnected();;
        }

        /// <summary>
        /// Loads the security model.
        /// </summary>
        /// <returns>A data set filled with the security model</returns>
        protected override DataSet LoadSecurityModel()
        {
            // Loads Resources, Rights and ResourceRights through the data access layer.
            // GetSecurityModel caches the result.
            return CSecurityManagerDAL.LoadSecurityModel();
        }

        internal override DataSet GetPermissions(Guid[] resourceIds, int iProfileID)
        {
            // Looks up claims by resource id within the given profile, with no caching.
            return CSecurityManagerDAL.GetPermissionsByResourceID(iProfileID, resourceIds);
        }

        internal override DataSet GetClaims(Guid[] principalIds, int iProfileID)
        {
            // Looks up claims by principal id within the given profile, with no caching.
            return CSecurityManagerDAL.GetPermissionsByPrincipalID(iProfileID, principalIds);
        }
        public DataSet GetClaimsForRight(int iRightID, int iProfileID)
        {
            // The single right id is wrapped in a one-element array for the data access call.
            return CSecurityManagerDAL.GetPermissionsByRightID(iProfileID, new int[] { iRightID });
        }

        public DataSet GetClaimsForProfile(int iProfileID)
        {
            // Returns every claim stored for the given profile.
            return CSecurityManagerDAL.GetPermissions(iProfileID);
        }

        public override SeerPrincipal GetCurrentPrincipal()
        {
            // Only in AD mode, and only for an authenticated Windows identity, the thread
            // principal is replaced with a SeerPrincipal; this creates the local user if missing
            // and throws for a disabled user. Otherwise the existing thread principal is returned,
            // or null if it is not a SeerPrincipal.
            if (TAuthenticationMode.AD == this.CurrentAuthenticationMode
                && Thread.CurrentPrincipal.Identity is WindowsIdentity 
                && Thread.CurrentPrincipal.Identity.IsAuthenticated)
            {
                Thread.CurrentPrincipal = GetPrincipal((WindowsIdentity)Thread.CurrentPrincipal.Identity);
            }
            return Thread.CurrentPrincipal as SeerPrincipal;
        }

        internal override void SaveProfiles(DataTable profileDT)
        {
            //  Find profiles being added.
            var profileList = new List<string>();
            // GetChanges returns null when no rows were added. Names are collected before the
            // save, because the Added row state is what identifies new profiles.
            var changes = profileDT.GetChanges(DataRowState.Added);
            if (null != changes)
            {
                foreach (DataRow row in changes.Rows)
                {
                    profileList.Add(row["Name"].ToString());
                }
            }
            // The save runs under m_securityDataLock. Initialize then reloads the security data,
            // and after that the administrator group is granted claims in any new profiles before
            // clients are told by multicast.
            lock (m_securityDataLock)
            {
                CSecurityManagerDAL.SaveProfiles(profileDT);
            }
            Initialize();
            if (profileList.Count > 0)
            {
                AddPermissionsToAdminGroup(profileList);
            }

            Seer.BaseLibCS.MulticastUtils.Multicast(MulticastMessage.M_NC_SECURITY_DATA_HAS_CHANGED);
        }

        internal override SecurityProfile GetActiveProfile()
        {
            var method = ReflectionUtilities.GetCurrentMethodName();
            // The id comes from the Security setting named by TABLE_SECURITYPROFILE, defaulting to
            // 1. int.Parse throws if the stored value is not numeric.
            var profileID = int.Parse(ConfigUtils.GetSettingGlobal("Security", TABLE_SECURITYPROFILE, "1"));
            var profile = GetProfile(profileID);
            if (null == profile)
            {
                m_logger.Log(LogLevels.logERROR, method, "Cannot find profile {0}", profileID);
                // If the profile doesn't exist set it to something we can find
                var profileIds = GetProfileIds();
                if (0 == profileIds.Count)
                {
                    throw new ApplicationException("System cannot run without security profiles.");
                }
                var id = profileIds[0];    
                m_logger.Log(LogLevels.logERROR, method, "Setting active profile to {0}", id);
                profile = GetProfile(id);
				SetActiveProfile(profile);
            }
            return profile;
        }

        /// <summary>
        /// Set the active security profile.
        /// </summary>
        /// <param name="profile">The profile to activate.</param>
        /// <exception cref="ArgumentNullException"></exception>
        public override void SetActiveProfile(SecurityProfile profile)
        {
            // A null profile throws ArgumentNullException before any lock is taken.
            if (null == profile)
            {
                throw new ArgumentNullException("profile");
            }

            lock (m_profileLock)
            {
                // Nothing happens when the same id is already active. On a real change, every
                // stored token except the system token is deleted first, because tokens carry the
                // profile id they were built for. The setting is then written and the field
                // updated; cached principals are not cleared here.
                if (null == m_activeProfile || m_activeProfile.ID != profile.ID)
                {
                    DeleteAllTokensFromDb();
                    m_logger.Log(LogLevels.logMEDIUM, ReflectionUtilities.GetCurrentMethodName(),
                                    "Setting active profile to {0}: {1}",
                                    profile.ID,
                                    profile.Name);
                    UpdateActiveProfileInDb(profile);
                    m_activeProfile = profile;
                }
            }
        }

        private static void NotifyClientsOfActiveProfileChange(int activeProfileID)
        {
            // The new profile id travels with the multicast. From HandleActiveProfileChanged it
            // can be -1 when the service event carried no id.
            Seer.BaseLibCS.MulticastUtils.Multicast(MulticastMessage.M_NC_SECURITY_ACTIVE_PROFILE_HAS_CHANGED,activeProfileID);
        }

        private void UpdateActiveProfileInDb(SecurityProfile profile)
        {
            // Writes the same Security setting that GetActiveProfile reads.
            DbUtils.SetSettingGlobal("Security", TABLE_SECURITYPROFILE, profile.ID.ToString());
        }

        private void DeleteAllTokensFromDb()
        {
            // The token lock is held across listing and deleting, so a GetPrincipal insert, which
            // also takes this lock, cannot slip in between the two steps.
            lock (m_tokenLock)
            {
                var tokenIds = GetTokenIdsFromDb();
                tokenIds = FilterOutSystemToken(tokenIds);
                DeleteTokensFromDb(tokenIds);
            }
        }

        private Guid[] FilterOutSystemToken(Guid[] tokenIds)
        {
            // Every id equal to a freshly built SystemToken's TokenID is removed, and the
            // remaining ids keep their order.
            var allIds = new List<Guid>(tokenIds);
            var systemToken = new SystemToken();
            allIds.RemoveAll(tokenId => tokenId == systemToken.TokenID);
            return allIds.ToArray();
        }

        /// <summary>
        /// Generate a new token for the provided user.
        /// </summary>
        /// <param name="user">The user for whom we need a token.</param>
        /// <returns>The new token.</returns>
        protected override IPrincipalToken GenerateToken(global::UserModel.CUserBase user)
        {
            // A null user, for example from looking up an unknown name, throws ArgumentException.
            if (null == user)
            {
                throw new ArgumentException("User is null");
            }

            // Every token carries the user's SecurityId and the active profile id. A disabled user
            // still gets a token, but with no claims loaded.
            var principal = new PrincipalToken(user.SecurityId, ActiveSecurityProfile.ID);
            if (!user.IsDisabled)
            {
                //  Get all the user's claims right now. If the user gets federated, his complete set of claims will be here.
                var claims = ClaimLoader.LoadClaimsForPrincipal(user, ActiveSecurityProfile.ID);

                principal.LoadClaims(claims.ToArray());
            }

            return principal;
        }

        public override void Refresh()
        {
            m_lastRefreshTime = DateTime.UtcNow;
            // The time is stamped before the base refresh, so a timer tick arriving during a
            // manual refresh sees it as recent.
            base.Refresh();
        }

#region Handlers

        private void RefreshTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                // The rate is re-read on every tick, so a changed setting takes effect at the next
                // tick without restarting the timer.
                int refreshMinutes;
                refreshMinutes = int.TryParse(ConfigUtils.GetSettingGlobal("Security", "SecurityManagerAutoRefreshRate", "30"), out refreshMinutes) ? refreshMinutes : 30;

                var diff = DateTime.UtcNow - m_lastRefreshTime;
                // A tick arriving within one minute of the last refresh is ignored, and the
                // interval is left unchanged.
                if (diff.TotalMinutes < 1)
                {
                    return;
                }
                
                // Example with a rate of 30: a last refresh 35 minutes ago triggers Refresh and a
                // 30-minute interval. A manual refresh 12 minutes ago instead sets the interval to
                // (30 − 12) × 60000 = 1,080,000 ms, so the next tick falls 30 minutes after that
                // refresh.
                if (diff.TotalMinutes >= refreshMinutes)
                {
                    // Reset next interval to user setting
                    Refresh();
                    m_refreshTimer.Interval = refreshMinutes * 60000;
                    m_logger.Log(LogLevels.logMINIMAL,
                                 "RefreshTimer_Elapsed",
                                 "Timer elapsed, reset interval to {0} minutes",
                                 refreshMinutes);
                }
                else
                {
                    // This condition may happen when user manually refreshes the security manager. 
                    // So we have to reset the next interval.
                    m_refreshTimer.Interval = (refreshMinutes - diff.TotalMinutes) * 60000;
                    m_logger.Log(LogLevels.logMINIMAL, 
                                 "RefreshTimer_Elapsed", 
                                 "Reset interval to {0} minutes", 
                                 refreshMinutes - diff.TotalMinutes);
                }

            }
            catch (Exception ex)
            {
                // Any failure, including a setting read, a refresh or an interval assignment, is
                // logged. The timer stays enabled, so the next tick tries again.
                m_logger.Log(LogLevels.logERROR, "RefreshTimer_Elapsed", ex.ToString());
            }
        }
        private void HandleTokenNotInUse(TokenStatusEventArgs args)
        {
            // Clears the listed tokens from memory only; their database rows are kept.
            lock (m_tokenLock)
            {
                foreach (var tokenId in args.TokenIdList)
                {
                    RemovePrincipalFromCache(tokenId);
                }
            }
        }
        private void HandleUserChange(UserChangeEventArgs args)
        {
            // Used as a case-insensitive set, so "Bob" and "bob" across different changes count as
            // one user.
            var changedUsers = new SortedDictionary<String, Object>(StringComparer.OrdinalIgnoreCase);
            var resourceChanges = new ResourceChangeEventArgs();

            foreach (var change in args)
            {
                // Users are added directly, and groups are expanded to their member users. Other
                // principal types add no users, but their membership changes are still recorded
                // below.
                if (change.Principal is global::UserModel.CUserBase)
                {
                    // build a list of all the users affected over all changes, avoiding duplicates
                    if (!changedUsers.ContainsKey(change.Principal.Name))
                    {
                        changedUsers.Add(change.Principal.Name, null);
                    }
                }
                else if (change.Principal is global::UserModel.CUserGroupBase)
                {
                    // build a list of all the users affected over all changes, avoiding duplicates
                    foreach (var user in ((global::UserModel.CUserGroupBase)change.Principal).Users)
                    {
                        if (!changedUsers.ContainsKey(user.Name))
                        {
                            changedUsers.Add(user.Name, null);
                        }
                    }
                }
                // A membership change is also forwarded as a resource change keyed by the changed
                // object's SecurityObjectID.
                if (change.Changes == SecurityObjectChangeType.MembershipChanged)
                {
                    resourceChanges.AddChange(new ResourceChange(change.SecurityObjectID, SecurityObjectChangeType.MembershipChanged));
                }
            }

            // Tokens for the collected users are invalidated first. The resource changes are then
            // sent to servers, and nothing is sent when there are none.
            InvalidateTokensForUsers(new List<string>(changedUsers.Keys));
            HandleResourceChange(resourceChanges);
            
        }
        
		private void InvalidateTokensForUsers(IList<String> userNameList)
		{
			// The user names are joined with commas only for the log line.
			var namelistString = new StringGenerator<String>(userNameList).GenerateList(',');
            m_logger.Log(LogLevels.logIPC, "InvalidateTokensForUsers",
                         "Invalidating tokens for the following users: {0}", namelistString);

            var tokenIdList = new List<Guid>();
            // Each user's stored token is looked up under the token lock. That lookup returns null
            // when the database is down and deletes a token built for another profile. All ids
            // found are then deleted in one call.
            lock (m_tokenLock)
            {
                //  For each, get the token from the DB.
                foreach (var userName in userNameList)
                {
                    var t = GetTokenByUserFromDb(userName);
                    if (null != t)
                    {
                        tokenIdList.Add(t.TokenID);
                    }
                }
                // Then delete all the tokens from the DB, and from every known client.
                DeleteTokensFromDb(tokenIdList.ToArray());
            }

            //  Tell other security manager instances to invalidate these tokens as well.
            if (tokenIdList.Count > 0)
            {
                // Each server is sent the ids through an asynchronous Begin call, with the proxy
                // passed as state for DeferredDisposeCallback. The lambda returns null because no
                // result is used.
                WebServiceInvoker<Security>.ForAllServersAsync(proxy =>
                {
                    proxy.BeginNoteTokensInvalid(tokenIdList.ToArray(), 
                        Utils.DeferredDisposeCallback, proxy);
                    return null;
                });
            }
        }

        private void HandleResourceChange(ResourceChangeEventArgs args)
        {
            // Every change's id is collected as given, without de-duplication.
            var changedResources = new List<Guid>();

            foreach (var change in args)
            {
                changedResources.Add(change.SecurityObjectID);
            }

            if (changedResources.Count > 0)
            {
                // Forwarded to servers only when at least one resource changed.
                WebServiceInvoker<Security>.ForAllServersAsync(proxy =>
                {
                    proxy.BeginNoteResourceChange(changedResources.ToArray(), 
                        Utils.DeferredDisposeCallback, proxy);
                    return null;
                });
            }
        }

        private void HandleLegacySecurityChange(LegacySecurityChangeEventArgs args)
        {
            // Each change is multicast locally and then forwarded to the other servers only. The
            // id and XML are copied to locals so that each lambda captures its own iteration's
            // values.
            foreach (var change in args)
            {
                var securityID = change.SecurityID;
                var xml = change.XML;

                NotifyClientsOfLegacySecurityChange(securityID, xml);

                WebServiceInvoker<Security>.ForOtherServersAsync(proxy =>
                {
                    proxy.BeginNotifyClientsOfLegacySecurityChange(securityID,
                        xml, Utils.DeferredDisposeCallback, proxy);
                    return null;
                });
            }
        }

        public void NotifyClientsOfLegacySecurityChange(Guid securityID, string XML)
        {
            // The caller's XML is placed inside a CDATA section within a small message envelope,
            // next to the security id.
            string message = string.Format("<Message><SecurityID>{0}</SecurityID><InnerXML><![CDATA[{1}]]></InnerXML></Message>",
                securityID, XML);
            Seer.BaseLibCS.MulticastUtils.Multicast(MulticastMessage.M_NC_LEGACY_SECURITY_CHANGE, message);
        }

        private void HandleServiceEvent(ServiceEventArgs eventArgs)
        {
            var method = ReflectionUtilities.GetCurrentMethodName();
            // Only user-model and security-profile changes are handled; any other service action
            // is ignored.
            switch (eventArgs.Action)
            {
                case ServiceEvent.ChangedUserModel:
                    m_authenticationMode = GetAuthenticationModeFromDB();
                    m_logger.Log(LogLevels.logMEDIUM, method, 
                        "Authentication mode has changed to {0}", this.CurrentAuthenticationMode);
                    break;
                case ServiceEvent.ChangedSecurityProfile:
                    //  If the eventArgs.Tag is null, we assume that somebody just changed the current profile
                    //  in the DB and we need to find out what it is.  Otherwise, see if the activeProfileId
                    //  passed in requires reloading data.
                    int activeProfileId = -1;
                    // A Tag that is not an int leaves -1, which tells HandleActiveProfileChanged
                    // to reload the profile without a known id.
                    if(eventArgs.Tag is int)
                    {
                        activeProfileId = (int)eventArgs.Tag;
                    }
                    HandleActiveProfileChanged(activeProfileId);
                    break;
            }
        }

        private void HandleActiveProfileChanged(int activeProfileId)
        {
            // The timestamp is taken before reloading. Principals cached up to this moment count
            // as old, while any cached after it, under the new profile, survive the purge.
            var timestamp = DateTime.UtcNow; 
            
            // Depending on whether GetProfile recognises the id, this either reinitialises
            // everything or only reloads the profiles.
            LoadActiveProfile(activeProfileId);

            m_logger.Log(LogLevels.logMEDIUM, "HandleActiveProfileChanged", 
                "Active security profile has changed to {0}", this.ActiveSecurityProfile);

            List<SeerPrincipal> oldPrincipals = GetOldPrincipalsFromCache(timestamp);

            //  Do not delete the system token which may be in memory on remote machines.
            oldPrincipals = new List<SeerPrincipal>(FilterOutSystemPrincipal(oldPrincipals));

            // Old principals leave the memory cache, their ids are published as TokenInvalid, and
            // finally clients are told of the profile id by multicast.
            RemovePrincipalsFromCache(oldPrincipals);

            var tokenIdList = oldPrincipals.ConvertAll(principal => principal.TokenID);

            PublishTokensInvalid(tokenIdList);
            NotifyClientsOfActiveProfileChange(activeProfileId);
        }

        private IEnumerable<SeerPrincipal> FilterOutSystemPrincipal(IEnumerable<SeerPrincipal> principals)
        {
            // Filters a copy, so the caller's sequence is left unchanged.
            var filtered = new List<SeerPrincipal>(principals);
            var systemToken = new SystemToken();
            filtered.RemoveAll(principal => principal.TokenID == systemToken.TokenID);
            return filtered;
        }

        private void LoadActiveProfile(int activeProfileId)
        {
            // Held under m_profileLock so that the check and the reload cannot interleave with
            // SetActiveProfile or NoteActiveProfileChangeInternal.
            lock (m_profileLock)
            {
                //  if the current profile is good, just reload the data.  Otherwise we must reset everything.
                if (null == GetProfile(activeProfileId))
                {
                    Initialize();
                }
                else
                {
                    InitializeProfiles();
                }
            }
        }

#endregion        
        #region Helper Functions

        /// <summary>
        /// Gets a list of all principals that were cached before the specified timestamp.
        /// </summary>
        /// <param name="timestamp">The timestamp to compare to.</param>
        /// <returns></returns>
        private List<SeerPrincipal> GetOldPrincipalsFromCache(DateTime timestamp)
        {
            // The comparison is inclusive, so a principal cached at exactly the timestamp is
            // treated as old. The list is built entirely under the lock.
            var oldPrincipals = new List<SeerPrincipal>();
            lock (m_tokenLock)
            {
                foreach (var p in m_dictPrincipalByTokenID.Values)
                {
                    if (p.CachedTime <= timestamp)
                        oldPrincipals.Add(p.Principal);
                }
                return oldPrincipals;
            }
        }

        private void RemovePrincipalsFromCache(IEnumerable<SeerPrincipal> principals)
        {
            // A null sequence is asserted here, before the lock is taken.
            Trace.Assert(null != principals);
            lock (m_tokenLock)
            {
                foreach (var principal in principals)
                {
                    RemovePrincipalFromCache(principal);
                }
            }
        }

        private void RemovePrincipalFromCache(SeerPrincipal principal)
        {
            // Removal is by token id, which also clears the identity map entry for that principal.
            Trace.Assert(null != principal);
            RemovePrincipalFromCache(principal.TokenID);
        }

        /// <summary>
        /// The checks run in this order: the target user exists, the target is flagged TwoManRule,
        /// the two witnesses have different names, the witnesses sit in opposite pool groups, and
        /// each witness passes single-credential authentication. The target's own password is never
        /// checked.
        /// </summary>
        private SeerIdentity AuthenticateInternal(Credentials credentials, Credentials credentials1, Credentials credentials2)
        {
            // Make sure TwoMan is an option first
            global::UserModel.CUserBase user = this.UserManager.GetUser(credentials.Name);
            if (user == null)
            {
                string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUserNotExist), credentials.Name);
                m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                throw new UnauthorizedAccessException(msg);
            }
            // A target without the two-man flag is rejected with the same "user does not exist"
            // message as an unknown user.
            if (!user.IsTwoManRule)
            {
                string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUserNotExist), user.Name);
                m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                throw new UnauthorizedAccessException(msg);
            }

            // The witness names are compared with ordinal, case-sensitive string equality, so
            // "Ann" and "ann" count as different people here.
            if (credentials1.Name == credentials2.Name)
            {
                string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUsersAreTheSame));
                m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                throw new UnauthorizedAccessException(msg);
            }
                global::UserModel.Server.CUserGroup userGroupPool1 = this.UserManager.GetGroup(user.TwoManRuleUserGroupPool1ID);
                global::UserModel.Server.CUserGroup userGroupPool2 = this.UserManager.GetGroup(user.TwoManRuleUserGroupPool2ID);

                // The pair passes if user1 is in pool 1 and user2 in pool 2, or the other way
                // round. For example, if both are only in pool 1, the check fails.
                global::UserModel.CUserBase user1 = this.UserManager.GetUser(credentials1.Name);
                global::UserModel.CUserBase user2 = this.UserManager.GetUser(credentials2.Name);

                // Check whether the Two Man Users are in different groups
                if (!((this.UserManager.IsUserInGroup(user1, userGroupPool1) && this.UserManager.IsUserInGroup(user2, userGroupPool2)) || (this.UserManager.IsUserInGroup(user1, userGroupPool2) &&  this.UserManager.IsUserInGroup(user2, userGroupPool1))))
                {
                    string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUsersNotInPool), credentials.Name);
                    m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                    throw new UnauthorizedAccessException(msg);
                }

                // Check each of these credentials are valid
                this.AuthenticateInternal(credentials1);
                // Each witness goes through the single-credential path, so in Seer mode a witness
                // who is disabled, or is itself a two-man user, is rejected there with
                // UnauthorizedAccessException.
                this.AuthenticateInternal(credentials2);


                // Both are good, so return the identity of the requested user even if the user themselves are NOT able to log in.
                return new SeerIdentity(credentials.Name, this.CurrentAuthenticationMode);
        }

        private SeerIdentity AuthenticateInternal(Credentials credentials, bool suppressExceptionLogging = false)
        {
            // The system user is checked before the mode switch, so it authenticates the same way
            // in every mode and gets a Seer-mode identity.
            if (IsSystemUser(credentials))
            {
                return s_systemIdentity.Value;
            }

            global::UserModel.CUserBase user;
            // In Seer mode the name stays as given. In AD mode it is replaced by the name Active
            // Directory returns, and that name is used for the user lookup and the returned
            // identity.
            var strippedUserName = credentials.Name;

            m_logger.Log(LogLevels.logIPC, "AuthenticateInternal",
                         "Perform authentication of '{0}' against {1}",
                         strippedUserName, CurrentAuthenticationMode);
            switch (CurrentAuthenticationMode)
            {
                case TAuthenticationMode.Seer:
                    // In Seer mode the checks are: the user must exist, the password hash must
                    // match, and the account must be neither disabled nor flagged two-man. The
                    // order decides which message a failing user sees.
                    user = this.UserManager.GetUser(strippedUserName);

                    if (null == user)
                    {
                        string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUserNotExist),
                            strippedUserName);
                        if (!suppressExceptionLogging)
                        {
                            m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                        }
                        throw new UnauthorizedAccessException(msg);
                    }

                    string suppliedPassword;
                    // Passwords may arrive encoded or plain. DecodeString throwing
                    // AccessViolationException means the value was not encoded, so it is used as
                    // given.
                    try
                    {
                        suppliedPassword = Utils.DecodeString(credentials.Password);
                    }
                    catch(AccessViolationException)
                    {
                        // This exception is thrown by Utils.DecodeString() but it indicates that the password was NOT encoded.
                        // This is expected some of the time; the password is then checked as it was given.
                        m_logger.Log(LogLevels.logMINIMAL, "Authenticate", "Password for {0} was not encoded.", strippedUserName);
                        suppliedPassword = credentials.Password;
                    }

                    // The stored hash is compared with H256 of the supplied password, so the plain
                    // password is never stored or compared directly.
                    if (user.PasswordHash != Utils.H256(suppliedPassword))
                    {
                        string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionIncorrectPassword),
                                                   strippedUserName);

                        if (!suppressExceptionLogging)
                        {
                            m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                        }
                        throw new UnauthorizedAccessException(msg);
                    }

                    // The disabled check comes after the password check, so a wrong password is
                    // reported before a disabled account.
                    if (true == user.IsDisabled)
                    {
                        string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUserDisabled), user.Name, user.DisabledReason);

                        if (!suppressExceptionLogging)
                        {
                            m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                        }
                        throw new UnauthorizedAccessException(msg);
                    }

                    // Two-man users cannot log in alone; they can only be authenticated through
                    // the three-credential overload.
                    if (true == user.IsTwoManRule)
                    {
                        string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUserTwoManRule), user.Name);

                        if (!suppressExceptionLogging)
                        {
                            m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                        }
                        throw new UnauthorizedAccessException(msg);
                    }

                    m_logger.Log(LogLevels.logMEDIUM, "Authenticate", "Authenticated user {0}.", strippedUserName);
                break;

                case TAuthenticationMode.AD:
                    // Then try to authenticate users via Active Directory.
                    try
                    {
                        // In AD mode the password must decode. There is no plain fallback here, so
                        // a decode failure, like any Active Directory failure, becomes
                        // UnauthorizedAccessException, and the original exception is only logged.
                        strippedUserName = this.AD.Authenticate(strippedUserName, Utils.DecodeString(credentials.Password));
                        m_logger.Log(LogLevels.logMEDIUM, "Authenticate", "Authenticated AD user {0}", strippedUserName);
                    }
                    catch (Exception e)
                    {
                        string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionNotAuthAD), strippedUserName);
                        if (!suppressExceptionLogging)
                        {
                            m_logger.Log(LogLevels.logERROR, "Authenticate",
                                         "User {0} not authenticated by Active Directory: {1}", strippedUserName, e);
                        }
                        throw new UnauthorizedAccessException(msg);
                    }


                    // The local user record is looked up by the name Active Directory returned,
                    // not by the name that was typed.
                    user = this.UserManager.GetUser(strippedUserName);


                    //  Even if this is a different machine with a different SecurityManager, we shouldn't let this user in.
                    if (null != user && (true == user.IsDisabled))
                    {
                        string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUserDisabled), user.Name, user.DisabledReason);
                        if (!suppressExceptionLogging)
                        {
                            m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                        }
                        throw new UnauthorizedAccessException(msg);
                    }

                    if (null != user && (true == user.IsTwoManRule))
                    {
                        string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUserTwoManRule), user.Name);

                        if (!suppressExceptionLogging)
                        {
                            m_logger.Log(LogLevels.logERROR, "Authenticate", msg);
                        }
                        throw new UnauthorizedAccessException(msg);
                    }

                    //  Need to add this user if he doesn't exist already.
                    if (null == user)
                    {
                        // A user who authenticated against Active Directory but has no local
                        // record is created under a system-user scope.
                        using (this.PerformAsSystemUser())
                        {
                            user = this.UserManager.CreateActiveDirectoryUser(strippedUserName, null);
                        }
                    }
                break;

                default:
                    // Uninitialized, or any other mode, rejects every non-system login.
                    string message = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionAuthModeUnspecified), strippedUserName);
                    
                    if (!suppressExceptionLogging)
                    {
                        m_logger.Log(LogLevels.logERROR, "Authenticate", message);
                    }
                    throw new UnauthorizedAccessException(message);
            }
            // The identity carries the current mode, matching how HasRight(string) and GetTokenId
            // build their cache keys.
            return new SeerIdentity(strippedUserName, this.CurrentAuthenticationMode);
        }
        private SeerPrincipal GetPrincipal(SeerIdentity identity, bool cacheToken)
        {
            SeerPrincipal principal;
            // Starts from the caller's choice but can be overridden below: system tokens are
            // always stored, and tokens found in the database are never re-stored.
            var savePrincipal = cacheToken;
            lock (m_tokenLock)
            {
                Guid tokenID;
                //  See if it's been cached.  If so, get the principal from the cache
                if (m_dictTokenIDByIdentity.TryGetValue(identity, out tokenID))
                {
                    // On a cache hit, the lookup goes through GetPrincipal(Guid); the lock is
                    // re-entrant on this thread. If the principal map lacks the id, it is reloaded
                    // from the database.
                    return GetPrincipal(tokenID);
                }

                //  Otherwise we haven't seen this token since we started running.
                //  See if we have it in the DB already.
                var token = GetTokenByUserFromDb(identity.Name);
                // GetTokenByUserFromDb returns null when the database is down, when no row exists,
                // or after it deletes a token built for another profile.
                if (null == token)
                {
                    //  Otherwise, we really don't have this one, so generate a new token.
                    if(SYSTEM_USERNAME == identity.Name)
                    {
                        //  System tokens must exist in the DB so they can exist on all computers.
                        savePrincipal = true;
                        // A system token is stored even when cacheToken is false, so other
                        // computers can find it by id.
                        token = new SystemToken();
                    }
                    else
                    {
                        var user = UserManager.GetUser(identity.Name);
                        // GenerateToken throws ArgumentException when no user has this name.
                        token = this.GenerateToken(user);
                    }
                }
                else
                {
                    // The token came from the database, so it is not inserted again.
                    savePrincipal = false;
                }

                //  Finally, insert the token into the database.
                principal = new SeerPrincipal(identity, token);

                // InsertTokenIntoDb throws when the database is down, which fails the whole call,
                // including Authenticate.
                if (savePrincipal)
                {
                    m_logger.Log(LogLevels.logIPC, "GetPrincipal",
                        "Inserting token for {0} into DB.", identity.Name);
                    InsertTokenIntoDb(new SerializedToken(principal.Token, ActiveSecurityProfile.ID, identity.Name));
                }

                //  And finally, cache the principal so we don't have to reload him later.
                if (cacheToken)
                {
                    // Example: the first Authenticate for a user misses the cache and the
                    // database, generates and stores a token, then caches it. The second call hits
                    // the cache and returns the same TokenID.
                    CachePrincipal(principal);
                }
            }
            return principal;
        }

        private void CachePrincipal(SeerPrincipal principal)
        {
            lock (m_tokenLock)
            {
                // The indexers overwrite existing entries, so caching the same identity or token
                // again does not throw, and it refreshes the cached timestamp.
                m_dictTokenIDByIdentity[(SeerIdentity)principal.Identity] = principal.TokenID;
                m_dictPrincipalByTokenID[principal.TokenID] = new PrincipalTimestampPair(principal);
            }
        }

        private void RemovePrincipalFromCache(Guid tokenId)
        {
            lock (m_tokenLock)
            {
                PrincipalTimestampPair pair;
                // An id that is not cached is ignored, which lets callers pass ids without
                // checking first.
                if (m_dictPrincipalByTokenID.TryGetValue(tokenId, out pair))
                {
                    var principal = pair.Principal;
                    m_logger.Log(LogLevels.logIPC, "ClearPrincipalFromCache", 
                        "Removing token {0} for {1} ({2}) from the cache",  
                        tokenId, principal.Identity.Name, principal.PrincipalID);
                    m_dictPrincipalByTokenID.Remove(tokenId);
                    var identity = principal.Identity as SeerIdentity;
                    Debug.Assert(null != identity);
                    // The identity entry is removed only if present, keeping the two maps
                    // consistent when the reverse entry is already gone.
                    if (m_dictTokenIDByIdentity.ContainsKey(identity))
                    {
                        m_dictTokenIDByIdentity.Remove(identity);
                    }
                }
            }
        }
        private SeerPrincipal GetPrincipal(WindowsIdentity identity)
        {
            // For a Windows login, a disabled local user is rejected, and a missing one is created
            // under the system scope. A creation failure is reported as
            // UnauthorizedAccessException with the error text in the message.
            var user = UserManager.GetUser(identity.Name);

            if (null != user && (true == user.IsDisabled))
            {

                string msg = string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUserDisabled), user.Name, user.DisabledReason);
                
                this.m_logger.Log(LogLevels.logERROR, "GetPrincipal", msg);
                throw new UnauthorizedAccessException(msg);
            }

            //  Need to add this user if he doesn't exist already.
            if (null == user)
            {
                using (this.PerformAsSystemUser())
                {
                    try
                    {
                        user = (global::UserModel.Server.CUser)UserManager.CreateActiveDirectoryUser(identity.Name, null);
                    }
                    catch (Exception e)
                    {
                        throw new UnauthorizedAccessException(string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUnableToAuth), identity.Name, e));
                    }
                }
            }
            // The SeerIdentity is built from the WindowsIdentity and resolved with caching
            // enabled, so the principal joins both cache maps.
            var seerIdentity = new SeerIdentity(identity);
            return GetPrincipal(seerIdentity, true);
        }

        private SeerPrincipal GetPrincipalFromCache(Guid tokenID)
        {
            //  First see if this token is still in the cache.  If it is, retrieve it
            PrincipalTimestampPair pair;
            // The lock covers only the lookup; the principal is returned after the lock is
            // released.
            lock (m_tokenLock)
            {
                if (!m_dictPrincipalByTokenID.TryGetValue(tokenID, out pair))
                    return null;
            }
            return pair.Principal;
        }

        private void PublishTokensInvalid(IList<Guid> tokenIdList)
        {
            // TokenInvalid tells subscribers that the listed tokens must no longer be used.
            var args = new TokenStatusEventArgs(TokenStatus.TokenInvalid, tokenIdList);
            m_eventBroker.GetEvent<TokenStatusChangedEvent>().Publish(args);
        }

        private void NotePrincipalChangeInternal(IList<Guid> principalIdList, bool deleteFromDb)
        {
            var tokensChanged = new List<Guid>();
            var tokensToDelete = new List<Guid>();

            // Iterates the Principals snapshot, so removing entries inside the loop does not
            // disturb the enumeration. Contains is a linear search over the id list.
            foreach (var principal in Principals)
            {
                if (principalIdList.Contains(principal.PrincipalID))
                {
                    tokensChanged.Add(principal.TokenID);
                    RemovePrincipalFromCache(principal.TokenID);
                    if (deleteFromDb)
                    {
                        tokensToDelete.Add(principal.TokenID);
                    }
                }
            }

            // Called even when the list is empty, as it always is when deleteFromDb is false.
            DeleteTokensFromDb(tokensToDelete.ToArray());

            if (tokensChanged.Count > 0)
            {
                var args = new TokenStatusEventArgs(TokenStatus.TokenInvalid, tokensChanged);
                m_eventBroker.GetEvent<TokenStatusChangedEvent>().Publish(args);
            }
        }

        private void NoteActiveProfileChangeInternal(int profileId)
        {
            lock (m_profileLock)
            {
                // Nothing is reloaded when the id is already active. An unknown id triggers a full
                // Initialize, and a known one reloads only the profiles. No tokens are invalidated
                // here.
                if (profileId != ActiveSecurityProfile.ID)
                {
                    m_logger.Log(LogLevels.logMEDIUM, ReflectionUtilities.GetCurrentMethodName(),
                                 "New active profile is {0}", profileId);
                    if (null == GetProfile(profileId))
                    {
                        Initialize();
                    }
                    else
                    {
                        InitializeProfiles();
                    }
                }
                else
                {
                    m_logger.Log(LogLevels.logIPC, ReflectionUtilities.GetCurrentMethodName(),
                                    "Ignoring profile change notice, since profile {0} is already activated", profileId);
                }
            }
        }

        private bool IsSystemUser(Credentials credentials)
        {
            // Only the system name is checked. A null or empty supplied password never matches.
            // Otherwise the password must equal the stored encoded value, either as stored or
            // after decoding.
            if (credentials.Name == SYSTEM_USERNAME)
            {
                var password = XnetData.GetStoredEncodedPassword("");
                return !String.IsNullOrEmpty(credentials.Password) && (credentials.Password == password || credentials.Password == Utils.DecodeString(password));
            }
            return false;
        }

        private void AddPermissionsToAdminGroup(List<string> profileList)
        {
            global::UserModel.CUserGroupBase adminGroup = null;
            try
            {
                // The administrator group's claims in the active profile are copied into each
                // newly added profile through ClaimMaker and saved. Any error is logged and
                // swallowed, because the profiles themselves are already saved.
                adminGroup = this.UserManager.AdministratorGroup;
                // Create claims for the new profiles...
                var groupClaims = this.GetClaimsForPrincipal(adminGroup.SecurityId, ActiveSecurityProfile.ID);
                var maker = new ClaimMaker();
                var sProfiles = SqlUtils.GenerateStringList(profileList.ToArray(), true, ",");
                // The new names are joined into a Name in (...) filter for DataTable.Select on the
                // loaded profile table, and each matching profile's ID receives a set of claims.
                foreach (DataRow profileRow in m_securityProfileTable.Select(String.Format("Name in ({0})", sProfiles)))
                {
                    maker.MakeClaims(groupClaims, (int)profileRow["ID"]);
                }
                maker.Save(null, null);
            }
            catch (Exception e)
            {
                if (null != adminGroup)
                {
                    m_logger.Log(LogLevels.logERROR, "AddPermissionsToAdminGroup", "Error giving permissions to {0}: {1}", adminGroup, e);
                }
                else
                {
                    m_logger.Log(LogLevels.logERROR, "AddPermissionsToAdminGroup", "Error giving permissions to Administrator group: {0}", e);
                }
            }
        }

        private TAuthenticationMode GetAuthenticationModeFromDB()
        {
            string authentication_mode;

            // Defaults to Seer when the setting is absent. Enum.Parse ignores case here, so "ad"
            // parses as AD.
            authentication_mode = ConfigUtils.GetSettingGlobal("Main", 
                "UserModel", 
                TAuthenticationMode.Seer.ToString());

            TAuthenticationMode authenticationMode = TAuthenticationMode.Seer;
            try
            {
                authenticationMode = (TAuthenticationMode)Enum.Parse(typeof(TAuthenticationMode), authentication_mode, true);
            }
            catch
            {
                m_logger.Log(LogLevels.logERROR, ReflectionUtilities.GetCurrentMethodName(), "The current authentication mode '{0}' is not valid", authentication_mode);
                // An unparsable value yields Uninitialized. CurrentAuthenticationMode then rereads
                // on each access, and AuthenticateInternal rejects every non-system login.
                authenticationMode = TAuthenticationMode.Uninitialized;
            }
            return authenticationMode;
        }

        /// <summary>
        /// Carries the saved claim rows and the profile active at save time to the pool thread as a
        /// single state object.
        /// </summary>
        private struct AnalysisData
        {
            public SecurityClaimDS.ClaimTableDataTable ClaimData;
            public int ActiveProfileId;
        }
        /// <summary>
        /// Pairs a cached principal with the UTC time it was cached; GetOldPrincipalsFromCache
        /// compares against that time.
        /// </summary>
        private class PrincipalTimestampPair
        {
            private readonly SeerPrincipal m_principal;
            private readonly DateTime m_cachedTime;

            public SeerPrincipal Principal { get { return m_principal; } }
            public DateTime CachedTime { get { return m_cachedTime; } }

            public PrincipalTimestampPair(SeerPrincipal principal)
            {
                Trace.Assert(null != principal);
                m_principal = principal;
                // The time is taken at construction, so re-caching a principal gives it a new
                // timestamp.
                m_cachedTime = DateTime.UtcNow;
            }
        }

        #endregion

        #region Analysis

        // Runs on a thread pool thread.
        private void AnalyzeChangesDirect(Object state)
        {
            // The try covers the whole work item, so an exception is logged instead of going
            // unhandled on the pool thread, which would end the process.
            try
            {
            //  State holds the changed claim rows and the profile that was active when they were saved.
            var analysisData = (AnalysisData)state;
            var additions = analysisData.ClaimData;
            int activeProfileId = analysisData.ActiveProfileId;
            // Only claim rows for the profile that was active at save time count. Their principal
            // ids are turned into user names by the data access layer.
            var affectedUsers = CSecurityManagerDAL.GetUserNamesOfPrincipals(additions.GetRows().Cast<SecurityClaimDS.ClaimTableRow>()
                .Where(x => x.ProfileID == activeProfileId)
                .Select(x => x.PrincipalID)
                .ToArray());

            // Deletes those users' stored tokens and tells every server to drop them.
            InvalidateTokensForUsers(affectedUsers.ToList());
            }
            catch (Exception ex)
            {
                m_logger.Log(LogLevels.logERROR, "AnalyzeChangesDirect", ex.ToString());
            }
        }

        #endregion

        #region DB Communication

        private void InsertTokenIntoDb(SerializedToken token)
        {
            // The log line reports PrincipalId, while the row is stored by PrincipalName below.
            m_logger.Log(LogLevels.logIPC, "InsertTokenIntoDb", 
                    "Inserting security token {0} for {1} into DB", 
                    token.TokenId, token.PrincipalId);

            // Unlike the read helpers, this throws, because a token that cannot be stored would be
            // unknown to other servers.
            if(!DbConnected())
                throw new Exception("Database is down");

            // Stored by user name and token id as serialized bytes; GetTokenByUser and GetToken
            // read it back by those keys.
            CSecurityManagerDAL.InsertToken(token.PrincipalName, token.TokenId, SerializedToken.SerializeToken(token), GetDBCommandTimeout());
        }

        private void DeleteTokensFromDb(params Guid[] tokenId)
        {
            // Declared params so callers can pass a single id, as the mismatch checks below do.
            CSecurityManagerDAL.DeleteTokens(GetDBCommandTimeout(), tokenId);
        }

        private IPrincipalToken GetTokenFromDb(Guid tokenId, out string userName)
        {
            SerializedToken token = null;
            // The out parameter is cleared first, so every return path leaves it assigned.
            userName = null;

            if(!DbConnected())
                return null;

            byte[] serializedToken = CSecurityManagerDAL.GetToken(tokenId, GetDBCommandTimeout());

            if(null!=serializedToken)
            {
                token = SerializedToken.DeserializeToken(serializedToken);
                FixTokenReferences(token);

                userName = token.PrincipalName;
                //  For some reason it did not match, so delete all the tokens and return null.
                if (token.TokenId != tokenId || token.ProfileId != ActiveSecurityProfile.ID)
                {
                    // A row whose id differs, or that was built for another profile, is deleted
                    // and null returned, although userName keeps the stored name.
                    DeleteTokensFromDb(tokenId);
                    token = null;
                }
            }

            return null != token ? token.GetPrincipalToken() : null;
        }

        private static int GetDBCommandTimeout()
        {
            // The setting is read once and cached in the static field. A non-numeric value makes
            // int.Parse throw and leaves -1, so the next call tries again. For example, a missing
            // setting gives "300", which gives 300 seconds.
            if (s_dbCommandTimeoutSeconds == -1)
            {
                int defaultTimeout = DBCOMMAND_TIMEOUT_SECONDS;
                string timeout = defaultTimeout.ToString();
                try
                {
                    timeout = ConfigUtils.GetSettingGlobal("Farm", "DatabaseCommandTimeout", defaultTimeout.ToString());
                }
                catch (Exception e)
                {
                    AILog.Log(LogLevels.logERROR, "GetDBCommandTimeout", 
                        $"Error retrieving GlobalDatabaseCommandTimeout setting: {e}");
                }
                s_dbCommandTimeoutSeconds = int.Parse(timeout);
            }
            return s_dbCommandTimeoutSeconds;
        }

        private IPrincipalToken GetTokenByUserFromDb(String userName)
        {
            SerializedToken token = null;

            if(!DbConnected())
                return null;

            // The user's row is read. A token built for a profile other than the active one is
            // deleted and treated as absent.
            byte[] serializedToken = CSecurityManagerDAL.GetTokenByUser(userName, GetDBCommandTimeout());

            if (null != serializedToken)
            {
                token = SerializedToken.DeserializeToken(serializedToken);

                if (token.ProfileId != ActiveSecurityProfile.ID)
                {
                    DeleteTokensFromDb(token.TokenId);
                    token = null;
                }
            }            
            
            if (null != token)
            {
                // Claim references are rebound to this manager before the token is converted to a
                // principal token.
                FixTokenReferences(token);
                return token.GetPrincipalToken();
            }

            return null;
        }

        // Replaces claim rights and resources with new back-ends after deserializing
        private void FixTokenReferences(SerializedToken token)
        {
            // Each claim's right is rebound through FixRight, with this manager passed in.
            foreach (var c in token.Claims)
            {
                c.FixRight(this);
            }
        }

        private Guid[] GetTokenIdsFromDb()
        {
            // An empty array when the database is down means DeleteAllTokensFromDb deletes
            // nothing.
            if(!DbConnected())
                return new Guid[0];
            
            return CSecurityManagerDAL.GetTokenIDs(GetDBCommandTimeout());
        }

        #endregion
    }
}
