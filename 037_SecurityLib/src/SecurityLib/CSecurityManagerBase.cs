/*
 * Loads a security model (rights and profiles) through abstract storage methods and answers right
 * lookups and access checks for the current principal. Initialize must run first: it replaces the
 * cached DataSet, rebuilds the right dictionary, then the profile dictionary and active profile.
 * HasRight and DemandRight use the abstract GetCurrentPrincipal and reject rights that were never
 * loaded. ExtractClaims turns resolved-right rows into SecurityClaim objects and marks locked
 * rights as not grantable. Separate locks guard the DataSet, the right dictionary and the profile
 * data, so lookups can run while another thread reloads.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;

using Seer.BaseLibCS;
using Seer.Exceptions;
using Seer.Internationalization;

namespace SecurityLib
{
    public abstract class CSecurityManagerBase : ISecurityManager
    {
        #region Const

        /// <summary>
        /// These table names index both the DataSet returned by LoadSecurityModel and the claim
        /// DataSets that ExtractClaims reads, so any DataSet given to them must use these names.
        /// </summary>
        internal const string TABLE_RIGHT = "SecurityRight";
        internal const string TABLE_RESOURCERIGHT = "ResourceRight";
        internal const string TABLE_RIGHTPERMISSION = "RightPermission";
        internal const string TABLE_SECURITYPROFILE = "SecurityProfile";
        internal const string TABLE_RESOLVEDRIGHTS = "ResolvedRights";
        /// <summary>
        /// When a serialized token carries this principal name, SerializedToken.GetPrincipalToken
        /// returns a SystemToken and loads no claims.
        /// </summary>
        public const string SYSTEM_USERNAME = "___$System$___";

        #endregion

        #region Members

        protected Logger m_logger;
        /// <summary>
        /// Replaced as a whole by Initialize under m_securityDataLock, and the previous instance is
        /// disposed.
        /// </summary>
        protected DataSet m_securityData;
        protected SecurityProfile m_activeProfile;
        protected DataTable m_securityProfileTable;
        protected TAuthenticationMode m_authenticationMode;
        protected bool m_ignoreSecurityModelChanges = false;

        /// <summary>
        /// Guards only the swap of m_securityData; LoadRights and InitializeProfiles then read the
        /// new DataSet under their own locks.
        /// </summary>
        protected object m_securityDataLock = new object();
        /// <summary>
        /// Guards every read and rebuild of m_dictRightsByID.
        /// </summary>
        private object m_rightLock = new object();
        /// <summary>
        /// Guards m_dictProfileByID and the copy of m_securityProfileTable made for profile
        /// sessions.
        /// </summary>
        protected object m_profileLock = new object();
        private object m_changeSetLock = new object();

        private Dictionary<int, SecurityRight> m_dictRightsByID = new Dictionary<int, SecurityRight>();
        protected Dictionary<int, SecurityProfile> m_dictProfileByID = new Dictionary<int, SecurityProfile>();

        /// <summary>
        /// Right IDs listed here are dropped by LoadRights. It is empty by default, so every right
        /// row is loaded.
        /// </summary>
        protected int[] _vIDNotSupported = new int[0];
        /// <summary>
        /// Token id passed to HandleSecurityContextChanged when ignoring is switched off; it is
        /// cleared to Guid.Empty after that call.
        /// </summary>
        protected Guid m_ignoredSecurityContextChangesForTokenId = Guid.Empty;
        #endregion

        #region Abstract Methods
        protected abstract DataSet LoadSecurityModel();
        internal abstract DataSet GetPermissions(Guid[] resourceIds, int iSecurityProfileID);
        internal abstract DataSet GetClaims(Guid[] principalIds, int iSecurityProfileID);
        internal abstract void SaveProfiles(DataTable profileDT);
        public abstract void SetActiveProfile(SecurityProfile profile);
        internal abstract SecurityProfile GetActiveProfile();
        public abstract SeerPrincipal GetCurrentPrincipal();
        protected abstract IPrincipalToken GenerateToken(global::UserModel.CUserBase user);
        #endregion

        #region Public methods

        #region Properties

        /// <summary>
        /// Gets the Security Profile active for this Security Manager.
        /// </summary>
        public virtual SecurityProfile ActiveSecurityProfile
        {
            get
            {
                return m_activeProfile;
            }
        }

        /// <summary>
        /// Gets/sets a value indicating whether the manager is ignoring EventType.SecurityContextChanged events for performance
        /// </summary>
        public bool IgnoreSecurityContextChanges
        {
            get { return m_ignoreSecurityModelChanges; }
            // Only a change from true to false triggers the deferred handling. Setting false to
            // false, or any change to true, just stores the value.
            set
            {
                bool bReloadToken = false;

                if (m_ignoreSecurityModelChanges && value == false)
                {
                    bReloadToken = true;
                }

                m_ignoreSecurityModelChanges = value;

                if (bReloadToken)
                {
                    // The flag is already false here, so the handler runs in its normal
                    // non-ignoring state for the stored token id.
                    HandleSecurityContextChanged(m_ignoredSecurityContextChangesForTokenId);
                    m_ignoredSecurityContextChangesForTokenId = Guid.Empty;
                }
            }
        }
        #endregion

        public virtual TAuthenticationMode CurrentAuthenticationMode
        {
            get
            {
                return m_authenticationMode;
            }
        }

        /// <summary>
        /// Handle security context changes.  Return false to continue passing event, true to handle it.
        /// </summary>
        /// <param name="tokenId"></param>
        public virtual bool HandleSecurityContextChanged(Guid tokenId)
        {
            // The base class never handles the event; subclasses override this to return true when
            // they consume it.
            return false;
        }

        /// <summary>
        /// <see cref="ISecurityManager.Refresh()"/>
        /// </summary>
        public virtual void Refresh()
        {
            // A refresh is a full reload: the DataSet, rights and profiles are all rebuilt.
            Initialize();
        }

        /// <summary>
        /// <see cref="ISecurityManager.AssertRightExists()"/>
        /// </summary>
        public void AssertRightExists(SecurityRight right)
        {
            SecurityRight tempRight = null;
            lock (m_rightLock)
            {
                // A right is missing if its row was absent or its ID is in _vIDNotSupported. In
                // that case callers get SecurityRightNotFoundException.
                if (!m_dictRightsByID.TryGetValue(right.ID, out tempRight))
                {
                    throw new SecurityRightNotFoundException(string.Format("Security right {0} for resource {1} is not defined in the database", right.Name, right.ResourceType));
                }
            }
        }

        /// <summary>
        /// <see cref="ISecurityManager.GetRight()"/>
        /// </summary>
        public SecurityRight GetRight(int iRightId)
        {
            SecurityRight right = null;
            lock (m_rightLock)
            {
                // Unknown IDs give null, not an exception.
                m_dictRightsByID.TryGetValue(iRightId, out right);
            }

            return right;
        }

        /// <summary>
        /// <see cref="ISecurityManager.GetRights()"/>
        /// </summary>
        public ICollection<SecurityRight> GetRights(ISecureResource resource)
        {
            List<SecurityRight> rights = new List<SecurityRight>();

            // A "ThinClient" resource gets these three rights by ID and ignores its
            // SupportedResourceRightTypes. Any ID that was not loaded comes back as null from
            // GetRight.
            if (resource.ResourceType.Equals("ThinClient"))
            {
                rights.Add(GetRight(2000));
                rights.Add(GetRight(2001));
                rights.Add(GetRight(2002));
                return rights;
            }

            // Retrieve supported right types
            List<string> rightTypes = resource.SupportedResourceRightTypes;

            lock (m_rightLock)
            {
                foreach (SecurityRight right in m_dictRightsByID.Values)
                {
                    foreach (string type in rightTypes)
                    {
                        // The type comparison ignores case, so a supported type "camera" matches a
                        // right whose ResourceType is "Camera".
                        if (type.Equals(right.ResourceType, StringComparison.InvariantCultureIgnoreCase))
                        {
                            rights.Add(right);
                        }
                    }
                }
            }

            return rights;
        }

        /// <summary>
        /// <see cref="ISecurityManager.HasRight()"/>
        /// </summary>
        public virtual bool HasRight(ISecureResource resource, SecurityRight right)
        {
            // A null resource is logged and treated as no access, without asking for a principal.
            if (resource == null)
            {
                m_logger.Log(LogLevels.logWARNING, "HasRight", "Resource is NULL");
                return false;
            }

            SeerPrincipal principal = GetCurrentPrincipal();
            // This runs before the principal check, so an unknown right throws
            // SecurityRightNotFoundException instead of returning false.
            AssertRightExists(right);

            bool bReturn = false;

            if (principal != null && right != null)
            {
                // The decision comes from the principal's token (SeerPrincipal.HasRight calls
                // m_token.HasRight).
                bReturn = principal.HasRight(resource, right);
            }
            else
            {
                if (principal == null)
                {
                    m_logger.Log(LogLevels.logWARNING, "HasRight", "Principal is NULL");
                }
                else
                {
                    m_logger.Log(LogLevels.logWARNING, "HasRight", "Right is NULL");
                }
            }

            return bReturn;
        }

        /// <summary>
        /// <see cref="ISecurityManager.DemandRight()"/>
        /// </summary>
        public virtual void DemandRight(ISecureResource resource, SecurityRight right)
        {
            SeerPrincipal principal = GetCurrentPrincipal();
            AssertRightExists(right);

            if (principal == null)
            {
                // With no principal, the message is built with an empty type and name when the
                // resource is null.
                string sResourceRightType = resource != null ? resource.ResourceType : string.Empty;
                string sResourceName = resource != null ? resource.Name : string.Empty;
                throw new UnauthorizedAccessException(string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionUnautheticatedCannotPerform), right.Name, sResourceRightType, sResourceName));
            }

            if (right == null)
            {
                throw new ArgumentNullException("right");
            }

            // SeerPrincipal.DemandRight throws UnauthorizedAccessException whenever its HasRight
            // returns false.
            principal.DemandRight(resource, right);
        }

        public SecurityProfile GetProfile(int iProfileId)
        {
            SecurityProfile profile = null;
            lock (m_profileLock)
            {
                // Returns null for an unknown profile ID.
                m_dictProfileByID.TryGetValue(iProfileId, out profile);
            }

            return profile;
        }

        public virtual List<int> GetProfileIds()
        {
            List<int> profileIDList = new List<int>();
            lock (m_profileLock)
            {
                // Returns a snapshot, so callers can iterate it without holding m_profileLock
                // while a reload clears the dictionary.
                profileIDList.AddRange(m_dictProfileByID.Keys);
            }

            return profileIDList;
        }

        public SecurityProfileSession CreateProfileSession()
        {
            lock (m_profileLock)
            {
                // The session gets its own copy of the table, so changes made in it do not alter
                // the manager's m_securityProfileTable.
                return new SecurityProfileSession(this, m_securityProfileTable.Copy());
            }
        }

        public virtual void Initialize()
        {
            lock (m_securityDataLock)
            {
                if (m_securityData != null)
                {
                    m_securityData.Dispose();
                }
                // Any exception from LoadSecurityModel leaves the rights and profiles from the
                // previous load in place, but the old DataSet has already been disposed.
                m_securityData = LoadSecurityModel();
            }
            // Rights are loaded before profiles, outside the DataSet lock, from whichever DataSet
            // is current at that moment.
            LoadRights(m_securityData.Tables[TABLE_RIGHT]);
            InitializeProfiles();
        }

        protected virtual void InitializeProfiles()
        {
            LoadProfiles(m_securityData.Tables[TABLE_SECURITYPROFILE]);
            // Keeps the same table the profile dictionary was built from, so CreateProfileSession
            // copies matching rows.
            m_securityProfileTable = m_securityData.Tables[TABLE_SECURITYPROFILE];
            // Runs last, after the profile dictionary and table are filled.
            m_activeProfile = GetActiveProfile();
        }

        public List<SecurityClaim> ExtractClaims(DataSet claimDS)
        {
            DataTable resolvedRightTable = claimDS.Tables[TABLE_RESOLVEDRIGHTS];
            DataTable lockedRightsTable = null;

            // The right table is optional in a claim DataSet. When present, its IDs mark rights as
            // locked.
            if (claimDS.Tables.Contains(TABLE_RIGHT))
            {
                lockedRightsTable = claimDS.Tables[TABLE_RIGHT];
            }

            return ExtractClaims(this, resolvedRightTable, lockedRightsTable);
        }

        protected static List<SecurityClaim> ExtractClaims(CSecurityManagerBase manager, DataTable resolvedRightsTable,
            DataTable lockedRightsTable)
        {
            List<SecurityClaim> claimList = new List<SecurityClaim>();

            List<int> lockedRightIDList = new List<int>();
            if (lockedRightsTable != null)
            {
                foreach (DataRow lRow in lockedRightsTable.Rows)
                {
                    int iRightId = -1;
                    // Locked-right rows whose ID does not parse as an integer are skipped.
                    if (int.TryParse(lRow["ID"].ToString(), out iRightId))
                    {
                        lockedRightIDList.Add(iRightId);
                    }
                }
            }

            foreach (DataRow row in resolvedRightsTable.Rows)
            {
                // A non-numeric RightID makes int.Parse throw, which aborts the whole extraction.
                int iRightId = int.Parse(row["RightID"].ToString());
                SecurityRight tempRight = manager.GetRight(iRightId);

                // A claim for a right this manager did not load (unknown or unsupported) is logged
                // and dropped.
                if (tempRight == null)
                {
                    AILog.Log(LogLevels.logERROR, string.Format("ExtractClaims: Right {0} does not exist.", iRightId));
                    continue;
                }

                Guid tempResId = new Guid(row["ResourceID"].ToString());
                Guid tempPrincipalId = new Guid(row["PrincipalID"].ToString());
                Permission permit = Permission.Unspecified;
                bool bPermit;
                // The text "True" gives Allow and "False" gives Deny; anything else, such as the
                // empty text of a DBNull, leaves Unspecified.
                if (Boolean.TryParse(row["Permission"].ToString(), out bPermit))
                {
                    permit = ((bPermit) ? Permission.Allow : Permission.Deny);
                }

                // Example: locked IDs {5}; a resolved row with RightID 5 gives a claim with
                // isGrantable false, while RightID 6 gives true.
                bool isGrantable = !lockedRightIDList.Contains(iRightId);

                claimList.Add(new SecurityClaim(tempPrincipalId, tempResId, tempRight, permit, isGrantable));
            }

            return claimList;
        }

        #endregion

        #region Utilities
        private void LoadRights(DataTable rightTable)
        {
            lock (m_rightLock)
            {
                // The dictionary is cleared and rebuilt inside one lock, so readers never see a
                // half-filled set. A duplicate ID makes Dictionary.Add throw ArgumentException.
                m_dictRightsByID.Clear();
                foreach (DataRow row in rightTable.Rows)
                {
                    SecurityRight secRight = new SecurityRight(row);

                    if (IsRightSupported(secRight.ID))
                        m_dictRightsByID.Add(secRight.ID, secRight);
                }
            }
        }

        private bool IsRightSupported(int id)
        {
            // Linear scan; the list is expected to stay short.
            foreach (int currentID in _vIDNotSupported)
            {
                if (currentID == id)
                    return false;
            }

            return true;
        }

        private void LoadProfiles(DataTable profileTable)
        {
            lock (m_profileLock)
            {
                // Same rebuild pattern as LoadRights; duplicate profile IDs throw
                // ArgumentException.
                m_dictProfileByID.Clear();
                foreach (DataRow row in profileTable.Rows)
                {
                    SecurityProfile securityProfile = new SecurityProfile(row);
                    m_dictProfileByID.Add(securityProfile.ID, securityProfile);
                }
            }
        }
        #endregion

        internal IList<SecurityClaim> GetClaimsForPrincipal(Guid principalId, int profileId)
        {
            // Wraps one principal ID in an array for the storage query, then converts the rows
            // with the instance ExtractClaims.
            DataSet claimDS = GetClaims(new Guid[] { principalId }, profileId);
            return ExtractClaims(claimDS);
        }
    }

}
