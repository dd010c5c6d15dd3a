using System;
using System.Collections;
using System.Collections.Generic;
using Seer.BaseLibCS;

namespace SecurityLib
{
	/// <summary>
	/// Holds a profile's claims. Derived classes track each claim in LoadClaim and drop that
	/// tracking in ClearClaims.
	/// </summary>
	public abstract class SecurityTokenBase : IEnumerable<SecurityClaim>
	{
		/// <summary>This token's claim list</summary>
		private List<SecurityClaim> m_claimList = new List<SecurityClaim>();
		/// <summary>Private variable for profile ID (for caching)</summary>
		private int m_iProfileID = -1;
		/// <summary>Private GUID for this token (for debugging)</summary>
		private Guid m_tokenId;

		/// <summary>Local for logger object</summary>
		private Logger m_logger;

		/// <summary>
		/// Constructor authorizing by token ID and profile ID
		/// </summary>
		protected SecurityTokenBase(int iProfileID, Guid tokenId)
		{
			m_tokenId = tokenId;
			m_iProfileID = iProfileID;

			// The token ID is passed into the logger.
			m_logger = new Logger(this, m_tokenId.ToString(), FunctionalArea.Security);
		}

		/// <summary>
		/// Constructor authorizing by profile
		/// </summary>
		protected SecurityTokenBase(int iProfileID) : this(iProfileID, Guid.NewGuid())
		{
		}

		public Guid TokenID
		{
			get
			{
				return m_tokenId;
			}
		}

		/// <summary>
		/// Profile ID
		/// </summary>
		internal int ProfileID
		{
			get
			{
				return m_iProfileID;
			}
		}

		/// <summary>
		/// Returns a new array, so callers cannot change the token's list.
		/// </summary>
		public SecurityClaim[] AllClaims
		{
			get
			{
				return m_claimList.ToArray();
			}
		}

		/// <summary>
		/// The list becomes a copy of the array, and each claim is then passed to LoadClaim.
		/// Derived state from earlier loads is not cleared here. A null array throws
		/// ArgumentNullException.
		/// </summary>
		public void LoadClaims(SecurityClaim[] claims)
		{
			m_claimList = new List<SecurityClaim>(claims);
			foreach (SecurityClaim claim in m_claimList)
			{
				LoadClaim(claim); // call derived 
			}
		}

		protected abstract void LoadClaim(SecurityClaim claim);

		/// <summary>
		/// Clears the base list first, then the derived state.
		/// </summary>
		public void ClearAllClaims()
		{
			m_claimList.Clear();
			ClearClaims();
		}

		protected abstract void ClearClaims();

		#region IEnumerable Members

		public IEnumerator<SecurityClaim> GetEnumerator()
		{
			return m_claimList.GetEnumerator();
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		#endregion
	}
}
