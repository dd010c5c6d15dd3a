/*
 * Token contract: token and principal IDs, claims, and right checks against resources.
 */
using System;

namespace SecurityLib
{
	public interface IPrincipalToken
	{
		bool HasRight( ISecurityObject resource, SecurityRight right );
		Guid TokenID
		{
			get;
		}
		Guid PrincipalID
		{
			get;
		}

		SecurityClaim[] AllClaims
		{
			get;
		}
	}
}
