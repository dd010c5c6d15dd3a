using System;

using System.Data.Common;

namespace SecurityLib.Client
{
	/// <summary>
	/// This is to be used for making non-immediate changes to permissions,
	/// that is if you have multiple changes to make you can call the
	/// MakeClaim methods and then call Save to do the database updates in one fell
	/// swoop.
	/// </summary>
	public class ClaimMaker : SecurityLib.ClaimMakerBase
	{
		private Guid _principalId;
		private int _profileId;
		private CSecurityManager _manager;

		public ClaimMaker( CSecurityManager securityManager, int profileId )
			: this( securityManager, profileId, securityManager.GetCurrentPrincipal().PrincipalID )
		{
		}

		public ClaimMaker( CSecurityManager securityManager, int profileId, Guid principalId )
		{
			this._principalId = principalId;
			this._profileId = profileId;
			this._manager = securityManager;
		}

		/// <summary>
		/// Performs a MakeClaim, using the principal id and
		/// profile id that was passed in to the constructor.
		/// </summary>
		public void MakeClaim( Guid resourceId, int rightId, Permission permission )
		{
			this.MakeClaim( _principalId, resourceId, _profileId, rightId, permission );
		}

		/// <summary>
		/// Saves the claims that were set via MakeClaim
		/// to the server.  This does the actual database
		/// update for SecurityClaim.  This clears the pending
		/// claims after they are saved.
		/// </summary>
		public override void Save( DbConnection cn = null, DbTransaction tx = null )
		{
			if (m_claimTable.Rows.Count > 0)
			{
				using(var security = _manager.SecurityWS)
				{
					var claimTable = new SecurityLib.Proxy.Security.SecurityClaimDS.ClaimTableDataTable();
					claimTable.Merge(m_claimTable);
					security.MakeClaims(claimTable);
				}

				this.RemoveAllClaims();
			}
		}
	}
}
