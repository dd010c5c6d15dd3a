/*
 * Keeps a client-side copy of the user model, fetched from and saved to the Signals web service,
 * and tracks the signed-in user by name. Initialize loads the data, resolves the current user,
 * records any failure and then sets a ManualResetEvent. CurrentUser and ChangeUser wait on that
 * event for up to 30 seconds. A failed initialization surfaces as a wrapped exception to those
 * waiting callers. The security manager is supplied from outside through SetSecurityManager, and a
 * claim maker is built from it lazily.
 */
namespace UserModel.Client {
	using System;
	using System.Data;
	using System.Threading;

	using Seer.BaseLibCS;
	using Seer.BaseLibCS.Graph;
	using Seer.BaseLibCS.SeerWS;
	using Seer.DataAccess;
	using Seer.Internationalization;
	using Seer.SharedTypes;

	using Seer = Seer.BaseLibCS;

	public class CUserManager : CUserManagerBase {
		private static readonly TimeSpan INIT_TIMEOUT = new TimeSpan(0, 0, 30);
		private CUser m_currentUser = null;

		/// <summary>
		/// Set by Initialize when loading fails. WaitUntilInitialized rethrows it, wrapped, to
		/// every later caller until a successful Initialize clears it.
		/// </summary>
		private Exception m_initializationException = null;

		private string m_sUserName = string.Empty;
		private SecurityLib.CSecurityManagerBase m_securityManager;
		private SecurityLib.Client.ClaimMaker m_claimMaker;
		
		/// <summary>
		/// Starts unset, so CurrentUser blocks until the first Initialize finishes, whether it
		/// succeeds or fails.
		/// </summary>
		private ManualResetEvent m_initializedEvent = new ManualResetEvent(false);
		private SeerInterfaces.ISignalsProvider m_signalsProvider;
		private TimeSpan m_longWebServiceTimeout;

		private CUserManager(SeerInterfaces.ISignalsProvider signalsProvider, string sUserName, TimeSpan longWebServiceTimeout) :
			base(new NodeTypeDescriptor[] { new NodeTypeDescriptor(typeof(CUser), "User"), new NodeTypeDescriptor(typeof(CUserGroup), "Group") })
		{
			m_signalsProvider = signalsProvider;
			m_sUserName = sUserName;
			m_longWebServiceTimeout = longWebServiceTimeout;
		}

		public static CUserManager CreateUserManager(SeerInterfaces.ISignalsProvider signalsProvider, string sUserName, TimeSpan longWebServiceTimeout) {
			return new CUserManager(signalsProvider, sUserName, longWebServiceTimeout);
		}

		public CUser CurrentUser {
			get {
				WaitUntilInitialized("Error getting current user");
				return m_currentUser;
			}
		}

		protected Seer.SeerWS.Signals Signals {
			get {
				return m_signalsProvider.Signals;
			}
		}

		public TimeSpan LongWebServiceTimeout {
			get { return m_longWebServiceTimeout; }
			set {  m_longWebServiceTimeout = value;}
		}
		
		public void ChangeUser(string sUserName, string sPassword) {
			m_sUserName = sUserName;

			// Before the first Initialize completes, only the name is stored; Initialize later
			// calls LoadCurrentUser, which uses it.
			if (m_initializedEvent.WaitOne(0, false) == false) {
				return;
			}

			WaitUntilInitialized("Cannot change user");
			LoadCurrentUser();
			OnReload();
		}

		public string[] GetOnlineUsersForAlarm() {
			using (Seer.SeerWS.Signals signals = m_signalsProvider.Signals) {
				m_logger.Log(LogLevels.logINFORMATION, "GetOnlineUsersForAlarm", "Getting online user list from {0}", signals.CurrentEndPoint);
				string[] result = signals.GetOnlineUsersForAlarm();
				m_logger.Log(LogLevels.logINFORMATION, "GetOnlineUsersForAlarm", "Retrieved online user list from {0}", signals.CurrentEndPoint);
				return result;
			}
		}

        public CUser GetUser(Guid id)
        {
            return base.GetUser(id) as CUser;
        }

        public CUserGroup GetGroup(Guid id)
        {
            return base.GetGroup(id) as CUserGroup;
        }

		/// <summary>
		/// Gets the last login time for each user
		/// </summary>
		public void GetLastLoginTime() {
			try {
				DataTable lastLoginTable;
				using (Seer.SeerWS.Signals signals = m_signalsProvider.Signals) {
					// The timeout is given in milliseconds, for example a two-minute span becomes
					// 120000.
					signals.Timeout = Convert.ToInt32(m_longWebServiceTimeout.TotalMilliseconds);
					lastLoginTable = signals.GetLastLoginTime(String.Empty, String.Empty);
				}
				foreach (CUserBase user in GetAllUsers()) {
					// Every user is first marked "never logged in", so users without a row in the
					// result keep that text.
					user.LastLoginTime = Translator.GetString(ResourceID.T_AE_NEVER_LOGIN);
				}
				foreach (DataRow row in lastLoginTable.Rows) {
					CUserBase user = this.GetUser((Guid)row["guid"]);
					if (user != null) {
						CUser userTemp = user as CUser;
						userTemp.LastLoginTime = row["lastlogintime"].ToString();
					}
				}
			}
			catch (Exception ex) {
				// Errors are logged and swallowed, which can leave some users with the "never"
				// text.
				m_logger.Log(LogLevels.logERROR, "GetLastLoginTime", "Error getting users last login time - {0}", ex);
			}
		}

		/// <summary>
		/// Gets the security manager.
		/// </summary>
		public override SecurityLib.CSecurityManagerBase SecurityManager {
			get { return m_securityManager; }
		}

		/// <summary>
		/// Sets the security manager.
		/// </summary>
		public void SetSecurityManager(SecurityLib.CSecurityManagerBase manager) {
			m_securityManager = manager;
		}

		public override SecurityLib.ClaimMakerBase SecurityClaimMaker {
			get {
				if (m_claimMaker == null) {
					// The cast throws InvalidCastException unless the assigned manager is the
					// client CSecurityManager. The claim maker is bound to the profile that is
					// active when it is first requested.
					m_claimMaker = new SecurityLib.Client.ClaimMaker((SecurityLib.Client.CSecurityManager)SecurityManager, SecurityManager.ActiveSecurityProfile.ID);
				}
				return m_claimMaker;
			}
			set {
				// A value that is not a client ClaimMaker is stored as null, so the next get
				// builds a new one.
				m_claimMaker = value as SecurityLib.Client.ClaimMaker;
			}
		}

		/// <summary>
		/// Reload(Initialize) but handle the exception.
		/// </summary>
		public override void Refresh() {
			try {
				Initialize();
			}
			catch {
				//No matter what exception happens, just simply swallow it.
			}
		}

		internal override CUserBase InstantiateUser(DataRow row) {
			return new CUser(row, this);
		}

		internal override CUserGroupBase InstantiateUserGroup(DataRow row) {
			return new CUserGroup(row, this);
		}

		protected override DataSet GetData() {
			using (var signals = SeerInterfaces.SignalsProviderUtilities.GetAmbientSignals(m_signalsProvider)) {
				signals.Value.Timeout = Convert.ToInt32(m_longWebServiceTimeout.TotalMilliseconds);
				return signals.Value.GetUserModel(string.Empty, string.Empty);
			}
		}

		protected override bool SaveData(DataSet userData, bool performAsynchronously) {
			using (Seer.SeerWS.Signals signals = m_signalsProvider.Signals) {
				signals.Timeout = Convert.ToInt32(m_longWebServiceTimeout.TotalMilliseconds);
				signals.UpdateUserModel(String.Empty, String.Empty, userData);
				// Accepting changes after the update marks all rows unchanged, so the next save
				// does not send them again.
				userData.AcceptChanges();
				return true;
			}
		}

		protected override void RemoveUnusedUserReports(CUserBase user) {
			RemoveUnusedUserReports(user, m_currentUser);
		}

		/// <summary>
		/// Loads user model from signals (removing old data), loads current user, and
		/// raises Reload event.
		/// </summary>
		public void Initialize() {
			try {
				m_logger.Log(LogLevels.logINFORMATION, "Initialize", "Initializing User Manager");
				// Resetting first makes concurrent CurrentUser callers wait for this load, not the
				// previous one.
				m_initializedEvent.Reset();
				m_initializationException = null;

				LoadData();
				LoadCurrentUser();

				m_logger.Log(LogLevels.logINFORMATION, "Initialize", "Done initializing User Manager");
			}
			catch (UnauthorizedAccessException ex) {
				m_initializationException = ex;
				throw;
			}
			catch (Exception ex) {
				m_initializationException = ex;
				m_logger.Log(LogLevels.logERROR, "Initialize", "Error initializing User Manager: {0}", ex);
				throw;
			}
			finally {
				// Set in finally, so waiters are released even on failure; Reload is raised only
				// when no exception was recorded.
				m_initializedEvent.Set();
				if (m_initializationException == null) {
					OnReload();
				}
			}
		}

		private void LoadCurrentUser() {
			m_currentUser = GetUser(m_sUserName) as CUser;
		}

		private void WaitUntilInitialized(string sErrorMessage) {
			// Throws if initialization has not finished within INIT_TIMEOUT, and if it failed,
			// wraps the stored exception as the inner one.
			if (m_initializedEvent.WaitOne(INIT_TIMEOUT, false) == false) {
				throw new Exception(sErrorMessage);
			}

			if (m_initializationException != null) {
				throw new Exception(sErrorMessage, m_initializationException);
			}
		}
	}
}
