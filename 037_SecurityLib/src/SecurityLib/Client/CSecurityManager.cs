/*
 * Client-side security manager that pulls the security model and the current user's principal (a
 * token plus its claims) from server services, and keeps both current as notifications arrive.
 * Initialize must run first. It closes a gate event, loads base data, then fetches and builds the
 * principal. The gate is opened again even when loading fails, so methods that call
 * WaitUntilInitialized get the stored failure instead of hanging. The notification handlers
 * replace the cached profile or principal, or clear token caches, and then raise events. HasRight
 * wraps the base check and turns lookup failures into fallbacks or false.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Web.Services.Protocols;

using System.Threading;
using System.Data;
using Seer.Exceptions;
using Seer.BaseLibCS;
using SecurityLib.Client;
using SecurityLib.Proxy.Security;
using SecurityLib.Interfaces;
using SecurityLib.Events;
using Seer;

using SeerInterfaces;
using Seer.BaseLibCS.SeerWS;

namespace SecurityLib.Client
{
	/// <summary>
	/// Summary description for SecurityManager.
	/// </summary>
	public class CSecurityManager : SecurityLib.CSecurityManagerBase, ISecurityWSProvider
	{
		#region Singleton functionality
		/// <summary>
		/// How long WaitUntilInitialized blocks (30 seconds) before it gives up and throws.
		/// </summary>
		static readonly TimeSpan INIT_TIMEOUT = new TimeSpan(0, 0, 30);

		/// <summary>
		/// Current principal; read and replaced only under m_principalLock.
		/// </summary>
		private SeerPrincipal m_principal;

		/// <summary>
		/// Failure from the last Initialize, cleared at its start; WaitUntilInitialized wraps it in
		/// the exception it throws.
		/// </summary>
		private Exception m_initializationException;

		private ISignalsProvider m_signalsProvider;
		private ISecurityWSProvider m_securityWSProvider;
		private TimeSpan m_longWebServiceTimeout;
		/// <summary>
		/// Optional fallback consulted by HasRight when the base check cannot find a right.
		/// </summary>
		private SecurityRightNotFoundDelegate m_securityRightNotFoundDelegate;

		/// <summary>
		/// Starting with an empty handler lets these events be raised without a null check.
		/// </summary>
		public event EventHandler SecurityContextInvalidated = delegate { };
		public event EventHandler< ValueEventArgs<SecurityProfile> > ActiveProfileChanged = delegate { };

		/// <summary>
		/// Token ID of the last invalidation handled, so a repeated notice for the same token is
		/// dropped; guarded by m_lastInvalidTokenIdLock.
		/// </summary>
		Guid m_lastInvalidTokenId = Guid.Empty;
		object m_lastInvalidTokenIdLock = new object();

		/**
			* User name used for client Signals requests.
		  */
		private string m_sUserName = string.Empty;

		/**
			* Password used for client Signals requests.
		  */
		private string m_sPassword = string.Empty;

		/// <summary>
		/// Gate that starts closed, is closed again at the start of Initialize, and is opened when
		/// Initialize ends, whether it succeeded or failed.
		/// </summary>
		ManualResetEvent m_initializedEvent = new ManualResetEvent( false );
		/// <summary>
		/// Held for the whole principal fetch, so GetCurrentPrincipal blocks until a new principal
		/// is fully built.
		/// </summary>
		object m_principalLock = new object();
		/// <summary>
		/// Serializes HandleSecurityContextChanged so that m_lastInvalidationHandledTime is
		/// compared and updated as one step.
		/// </summary>
		object m_clearClaimsLock = new object();


		private CSecurityManager( ISignalsProvider signalsProvider,
			ISecurityWSProvider securityWSProvider,
			TimeSpan longWebServiceTimeout,
			SecurityRightNotFoundDelegate securityRightNotFoundDelegate )
		{
			this.m_signalsProvider = signalsProvider;
			this.m_securityWSProvider = securityWSProvider;
			this.m_longWebServiceTimeout = longWebServiceTimeout;
			this.m_securityRightNotFoundDelegate = securityRightNotFoundDelegate;
			m_logger = new Logger(this, FunctionalArea.Security);
		}

		/// <summary>
		/// Each call constructs a new, uninitialized manager; the caller must call Initialize
		/// before using the principal-dependent members.
		/// </summary>
		public static CSecurityManager CreateSecurityManager(
			ISignalsProvider signalsProvider,
			ISecurityWSProvider securityWSProvider,
			TimeSpan longWebServiceTimeout,
			SecurityRightNotFoundDelegate securityRightNotFoundDelegate )
		{
			return new CSecurityManager( signalsProvider, securityWSProvider, longWebServiceTimeout, securityRightNotFoundDelegate );
		}

		#endregion

		#region SecurityLib.SecurityManagerBase members

		/// <summary>
		/// Gets a Signals instance from the provider on each call and passes the result through
		/// unchanged.
		/// </summary>
		internal override DataSet GetPermissions( Guid[] resourceIds, int iProfileID )
		{

			DataSet ds = Signals.GetResourcePermissions( m_sUserName, m_sPassword, resourceIds, iProfileID );
			return ds;
		}


		internal override DataSet GetClaims( Guid[] principalIds, int iProfileID )
		{
			DataSet ds = Signals.GetPrincipalClaims( m_sUserName, m_sPassword, principalIds, iProfileID );
			return ds;
		}

		/// <summary>
		/// Reloads only base data via base.Initialize. It leaves the gate event and the principal
		/// untouched, and swallows every failure, so a failed refresh keeps the earlier state.
		/// </summary>
		public override void Refresh()
		{
			try
			{
				base.Initialize();
			}
			catch
			{
				// Swallow any exceptions
			}
		}

		/// <summary>
		/// Any exception is stored for waiters and rethrown. Only unexpected failures are logged,
		/// because UnauthorizedAccessException is an expected outcome.
		/// </summary>
		public override void Initialize()
		{
			try
			{
				m_logger.Log(LogLevels.Init, "Initialize", "Initializing Security Manager");
				// Closing the gate first makes concurrent callers wait for this run instead of
				// reading a stale principal.
				m_initializedEvent.Reset();
				m_initializationException = null;
				base.Initialize();
				LoadPrincipal();
				m_logger.Log(LogLevels.Init, "Initialize", "Done initializing Security Manager");
			}
			catch( UnauthorizedAccessException ex )
			{
				m_initializationException = ex;
				// Rethrow, no need for a log message - this is a normal failure case
				throw;
			}
			catch( Exception ex )
			{
				m_initializationException = ex;
				m_logger.Log( LogLevels.Error, "Initialize", "Error loading security data: {0}", ex );
				throw;
			}
			finally
			{
				// Opening the gate in finally means waiters never wait out the full timeout
				// because of a failure; they see m_initializationException instead.
				m_initializedEvent.Set();
			}
		}

		/// <summary>
		/// Each call creates a token with a fresh random token ID under the active profile. Claims
		/// come from the user and all of the user's ancestors.
		/// </summary>
		protected override IPrincipalToken GenerateToken( global::UserModel.CUserBase user )
		{
			PrincipalToken token = new PrincipalToken( user.SecurityId, Guid.NewGuid(), ActiveSecurityProfile.ID );

			// "Implicit rights" - anything you can do on your ancestors
			List< SecurityClaim > claims = ClaimLoader.LoadClaimsForPrincipal( this, user, ActiveSecurityProfile.ID );
			token.LoadClaims( claims.ToArray() );

			return token;
		}

		/// <summary>
		/// The ambient Signals value is disposed when the using block exits, after the model has
		/// been read.
		/// </summary>
		protected override DataSet LoadSecurityModel()
		{
			using (AmbientValue<Signals> signals = this.m_signalsProvider.GetAmbientSignals())
			{
				return signals.Value.GetSecurityModel(m_sUserName, m_sPassword);
			}
		}

		#endregion

		#region ISecurityManager Members

		/// <summary>
		/// Blocks until initialization finishes (throwing on timeout or on stored failure), then
		/// returns the principal under its lock.
		/// </summary>
		public override SeerPrincipal GetCurrentPrincipal()
		{
			WaitUntilInitialized( "Cannot get current principal" );
			lock ( m_principalLock )
			{
				return m_principal;
			}
		}

		internal override void SaveProfiles( DataTable profileDT )
		{
			WaitUntilInitialized( "Cannot save profiles" );
			this.Signals.SaveSecurityProfiles( profileDT );
		}

		// determines active profile using an explicit call
		internal override SecurityProfile GetActiveProfile()
		{
			using ( AmbientValue<Signals> signals = this.m_signalsProvider.GetAmbientSignals() )
			{
				// The setting falls back to "1" when absent; a non-numeric stored value makes
				// int.Parse throw FormatException.
				int profileId = int.Parse( signals.Value.GetSettingPair(
					string.Empty,
					string.Empty,
					"Global",
					0,
					"Security",
					TABLE_SECURITYPROFILE,
					"1" ) );
				return GetProfile( profileId );
			}
		}

		/// <summary>
		/// Only asks the server to switch profiles. The local active profile changes later, when
		/// HandleActiveProfileChanged is called.
		/// </summary>
		public override void SetActiveProfile( SecurityProfile profile )
		{
			WaitUntilInitialized( "Cannot set active profile" );
			
			using (Signals signals = this.Signals)
			{
				m_logger.Log(LogLevels.Init, "SetActiveProfile", "Calling {0} to set active security profile to {1}", signals.CurrentEndPoint, profile.Name);
				signals.SetActiveProfileID(profile.ID);
			}
		}

		/// <summary>
		/// Called when the "ActiveProfileHasChanged" signal is received.
		/// </summary>
		/// <param name="profileId"></param>
		public void HandleActiveProfileChanged( int profileId )
		{
			m_logger.Log(LogLevels.Info, "HandleActiveProfileChanged", "Active profile has changed to {0}.", profileId);
			SecurityProfile profile = GetProfile( profileId );
			if( profile != null )
			{
				m_activeProfile = profile;
			}
			else
			{
				m_logger.Log(LogLevels.Info, "HandleActiveProfileChanged", "Profile {0} not found - re-initializing...", profileId);
				// Don't know an id that refers to the profile.
				this.Refresh();
			}
			// Raised on every path, including after a refresh, and carries whatever the base now
			// reports as active.
			ActiveProfileChanged( this, new ValueEventArgs< SecurityProfile >( ActiveSecurityProfile ) );
		}

		/// <summary>
		/// Called when the "ActiveProfileHasChanged" signal is received.
		/// </summary>
		/// <param name="profileName">Name of profile to set active</param>
		public void HandleActiveProfileChanged( string profileName )
		{
			m_logger.Log(LogLevels.Info, "HandleActiveProfileChanged", "Active profile has changed to {0}.", profileName);
			List<SecurityProfile> matchingProfileNames = new List<SecurityProfile>();
			// Collects every profile whose name matches exactly under string.Compare, which
			// compares case-sensitively.
			foreach (int profileId in GetProfileIds())
			{
				SecurityProfile profile = GetProfile(profileId);
				if (string.Compare(profileName, profile.Name) == 0)
				{
					matchingProfileNames.Add(profile);
				}
			}

			// Only a single match is applied directly. No match or several matches both trigger a
			// full refresh, because the name is ambiguous or unknown.
			if (matchingProfileNames.Count == 1 )
			{
				m_activeProfile = matchingProfileNames[0];
			}
			else if( matchingProfileNames.Count == 0 )
			{
				m_logger.Log(LogLevels.Info, "HandleActiveProfileChanged", "Profile {0} not found - re-initializing...", profileName);
				this.Refresh();
			}
			else
			{
				m_logger.Log(LogLevels.Info, "HandleActiveProfileChanged", "Too many possible matches for profile {0} - re-initializing...", profileName);
				this.Refresh();
			}
			ActiveProfileChanged( this, new ValueEventArgs< SecurityProfile >( ActiveSecurityProfile ) );
		}

		/// <summary>
		/// Reloads the principal from the given provider and raises SecurityContextInvalidated. It
		/// returns false without doing anything when the same non-empty token ID was handled last.
		/// For example, two calls with token X: the first returns true, the second returns false.
		/// Guid.Empty is never treated as a repeat.
		/// </summary>
		public bool HandleSecurityContextInvalidated( Guid tokenId, ISecurityWSProvider securityWSProvider )
		{
			lock ( m_lastInvalidTokenIdLock )
			{
                // Don't double-change
				if ( tokenId != Guid.Empty && m_lastInvalidTokenId == tokenId )
				{
					return false;
				}

				// Only the check and the record happen under the lock; the reload below runs
				// outside it.
				m_lastInvalidTokenId = tokenId;
			}

			m_logger.Log(LogLevels.Info, "HandleSecurityContextInvalidated", "Security context has been invalidated.");
			LoadPrincipal( securityWSProvider );
			SecurityContextInvalidated( this, EventArgs.Empty );
			return true;
		}

		/// <summary>
		/// False when either the ID is empty or there is no principal, so such notices never match.
		/// </summary>
		private static bool PrincipalTokenIdEquals( Guid tokenId, SeerPrincipal principal )
		{
			if( tokenId == Guid.Empty || principal == null )
				return false;
			return principal.TokenID == tokenId;
		}

        /// <summary>
        /// UTC time at which the last context change finished processing; used to drop notices that
        /// were already covered by that processing.
        /// </summary>
        DateTime m_lastInvalidationHandledTime = DateTime.MinValue;
        
        /// <summary>
        /// Acts only when the notice names the current principal's token. The call to
        /// GetCurrentPrincipal can block on initialization or throw.
        /// </summary>
        public override bool HandleSecurityContextChanged( Guid tokenId )
        {
            SeerPrincipal principal = this.GetCurrentPrincipal();
            if (!PrincipalTokenIdEquals(tokenId, principal))
                return false;

            // While changes are being ignored, the token ID is recorded so it can be acted on
            // later, and nothing is cleared.
            if (IgnoreSecurityContextChanges)
            {
                m_logger.Log(LogLevels.Info, "HandleSecurityContextChanged", "Ignoring security context change");
                m_ignoredSecurityContextChangesForTokenId = tokenId;
                return false;
            }

            // Taken before the lock so that time spent waiting on another handler counts against
            // this notice.
            DateTime receiveTime = DateTime.UtcNow;
            lock (m_clearClaimsLock)
            {
                // For example, a notice received at t=11 waits while another handler finishes and
                // records t=12; since 11 < 12, the completed clear already covered it and this
                // notice is skipped.
                if (receiveTime < m_lastInvalidationHandledTime)
                {
                    m_logger.Log(LogLevels.Info, "HandleSecurityContextChanged", "Ignoring security context changed notification received at {0} since we processed a change at {1}.", receiveTime, m_lastInvalidationHandledTime);
                    return false;
                }

                m_logger.Log(LogLevels.Info, "HandleSecurityContextChanged", "Security context has changed. Clearing implicit claims for token {0}.", tokenId);

                // NOTE: This will and should invalidate any cached rights for the SeerPrincipal, since
                // any of them might be affected by the lost implicit claims.
                PrincipalToken principalToken = (PrincipalToken)(object)principal.Token;
                principalToken.ClearCache();

                SecurityContextInvalidated( this, EventArgs.Empty );
                // Recorded after the event handlers return, so notices that arrive while handlers
                // are running are treated as covered.
                m_lastInvalidationHandledTime = DateTime.UtcNow;

                m_logger.Log(LogLevels.Info, "HandleSecurityContextChanged", "Finished processing security context changed at {0}", m_lastInvalidationHandledTime);
                return true;
            }
        }

		/// <summary>
		/// Uses this manager's own SecurityWS, which comes from the injected provider.
		/// </summary>
		private void LoadPrincipal()
		{
			LoadPrincipal( this );
		}

		private void LoadPrincipal( ISecurityWSProvider wsProvider )
		{
			// Don't allow anyone to ask for the token until we're done setting it up.
			lock ( m_principalLock )
			{
				m_principal = this.GetPrincipal( wsProvider );
			}
		}

		private SeerPrincipal GetPrincipal( ISecurityWSProvider wsProvider )
		{
			SerializedToken serializedToken = GetSerializedToken( wsProvider );
			return this.CreatePrincipal( serializedToken );
		}

		/// <summary>
		/// The proxy is disposed after one call. The long timeout converts to whole milliseconds,
		/// and Convert.ToInt32 throws OverflowException above int.MaxValue ms (about 24.8 days).
		/// </summary>
		private SerializedToken GetSerializedToken( ISecurityWSProvider wsProvider )
		{
			m_logger.Log(LogLevels.Info, "GetSerializedToken", "Loading claims for current user {0}", m_sUserName);
			using( SecurityLib.Proxy.Security.Security sws = wsProvider.SecurityWS )
			{
				sws.Timeout = Convert.ToInt32( this.m_longWebServiceTimeout.TotalMilliseconds );
				return sws.GetSerializedToken();
			}
		}

		private SeerPrincipal CreatePrincipal( SerializedToken serializedToken )
		{
			IPrincipalToken principalToken = CreatePrincipalToken( serializedToken );
			SeerIdentity identity = CreateIdentity( serializedToken );
			return CreatePrincipal( principalToken, identity );
		}

		/// <summary>
		/// The system user gets a SystemToken with no profile or claims. Every other principal gets
		/// a PrincipalToken loaded with the serialized claims for its profile.
		/// </summary>
		private IPrincipalToken CreatePrincipalToken( SerializedToken serializedToken )
		{
			if( serializedToken.PrincipalName == SYSTEM_USERNAME )
			{
				return new SystemToken( serializedToken.PrincipalId, serializedToken.TokenId );
			}
			else
			{
				PrincipalToken principalToken = new PrincipalToken( serializedToken.PrincipalId, serializedToken.TokenId, serializedToken.ProfileId );
				principalToken.LoadClaims( serializedToken.Claims );
				m_logger.Log(LogLevels.Init, "CreatePrincipalToken", "Loaded {0} claims from token {1} in profile {2}", serializedToken.Claims.Length, serializedToken.TokenId, serializedToken.ProfileId);

				return principalToken;
			}
		}

		private static SeerIdentity CreateIdentity( SerializedToken serializedToken )
		{
			return new SeerIdentity( serializedToken.PrincipalName, TAuthenticationMode.Seer );
		}

		private static SeerPrincipal CreatePrincipal( IPrincipalToken principalToken, SeerIdentity identity )
		{
			return new SeerPrincipal( identity, principalToken );
		}

		/// <summary>
		/// Throws in two cases: the gate did not open within INIT_TIMEOUT (the message only), or
		/// the last Initialize failed (with that failure as the inner exception).
		/// </summary>
		private void WaitUntilInitialized( string sErrorMessage )
		{
			if ( !m_initializedEvent.WaitOne( INIT_TIMEOUT, false ) )
			{
				throw new Exception( sErrorMessage );
			}
			if ( m_initializationException != null )
			{
				throw new Exception( sErrorMessage, m_initializationException );
			}
		}

		internal Signals Signals
		{
			get
			{
				return m_signalsProvider.Signals;
			}
		}

		/// <summary>
		/// Resolved lazily on first read and then cached. The value "AD" in any letter case selects
		/// AD; any other value, including the default "seer", selects Seer.
		/// </summary>
		public override SecurityLib.TAuthenticationMode CurrentAuthenticationMode
		{
			get
			{
				if ( this.m_authenticationMode == TAuthenticationMode.Uninitialized )
				{
					string settingPairValue = Signals.GetSettingPair( string.Empty, string.Empty, "Global", 0, "Main", "UserModel", "seer" );
					if ( settingPairValue.Equals( "AD", StringComparison.InvariantCultureIgnoreCase ) )
					{
						this.m_authenticationMode = TAuthenticationMode.AD;
					}
					else
					{
						this.m_authenticationMode = TAuthenticationMode.Seer;
					}
				}

				return this.m_authenticationMode;
			}
		}

		#endregion

		public SecurityLib.Proxy.Security.Security SecurityWS
		{
			get
			{
				return m_securityWSProvider.SecurityWS;
			}
		}

		/// <summary>
		/// Returns true or false to decide a right the base could not find, or null to defer to the
		/// default of logging and false.
		/// </summary>
		public delegate bool? SecurityRightNotFoundDelegate( ISecureResource resource, SecurityRight right );

		/// <summary>
		/// Never reports a failed lookup as an exception. An unknown right becomes true for the two
		/// listed Device right IDs, or the delegate's non-null answer; anything else becomes false.
		/// An exception thrown by the delegate is not caught by the second catch and propagates.
		/// </summary>
		public override bool HasRight( ISecureResource resource, SecurityRight right )
		{
			try
			{
				return base.HasRight( resource, right );
			}
			catch( SecurityRightNotFoundException ex )
			{
				if(right.ResourceType == "Device" && (right.ID == 2016 || right.ID == 2017))
				{
					return true;
				}
				if(	m_securityRightNotFoundDelegate != null)
				{
					bool? hasRight = m_securityRightNotFoundDelegate( resource, right );
					if( hasRight != null )
					{
						return hasRight.Value;
					}
				}
				m_logger.Log(LogLevels.Error, "HasRight", "Cannot determine whether principal has right: {0}", ex);
				
			}
            catch( Exception ex )
            {
                m_logger.Log(LogLevels.Error, "HasRight", "Cannot determine whether principal has right: {0}", ex );
            }

			return false;
		}
	}
}
