/*
 * Describes a change to a user principal. It keeps the principal object itself alongside the
 * change flags passed to PrincipalChange; the second constructor also takes security-object change
 * flags.
 */
using System;

namespace SecurityLib.Events
{
	/// <summary>
	/// Event fired by the server on change.
	/// </summary>
	[Serializable]
	public class UserChange : PrincipalChange
	{
		ISecurityObject m_principal;
		public ISecurityObject Principal
		{
			get
			{
				return m_principal;
			}
		}

		public UserChange( ISecurityObject principal, PrincipalChangeType principalChanges )
			: base( principal, principalChanges )
		{
			m_principal = principal;
		}

		public UserChange( ISecurityObject principal, SecurityObjectChangeType changes, PrincipalChangeType principalChanges )
			: base( principal, changes, principalChanges )
		{
			m_principal = principal;
		}
	}
}
