using System;
using Seer.Events;
using System.Collections.Generic;

namespace SecurityLib.Events
{
	[Serializable]
	public enum TokenStatus
	{
		ImplicitClaimsInvalid, // Implicit claims should be done
		TokenInvalid,  // Invalidate the whole token
		NotInUse  // Security context no longer exists
	}

	/// <summary>
	/// These args are used to notify clients that either explicit (database-stored) claims
	/// or implicit claims for a token have changed or no longer exist.
	/// </summary>
	[Serializable]
	public class TokenStatusEventArgs
	{
		TokenStatus _status;

		public IList< Guid > TokenIdList
		{
			get { return _tokenIdList; }
		}
		List<Guid> _tokenIdList = new List<Guid>();

		public TokenStatus Status
		{
			get { return _status; }
		}

		public TokenStatusEventArgs( TokenStatus status, IList< Guid > tokenIdList )
		{
			this._status = status;
			this._tokenIdList.AddRange( tokenIdList );
		}

		public TokenStatusEventArgs( TokenStatus status, Guid tokenId )
		{
			this._status = status;
			this._tokenIdList.Add( tokenId );
		}
	}

	public class TokenStatusChangedEvent : Event< TokenStatusEventArgs >
	{
	}

}
