/*
 * Claim permission states, authentication modes, and bit-flag change kinds.
 */
using System;

namespace SecurityLib
{
	public enum Permission
	{
		Deny = 0,
		Allow = 1,
		Unspecified = 2
	}

	public enum TAuthenticationMode
	{
		Uninitialized,
		Seer,
		AD
	}


	/// <summary>
	/// Values combine, e.g. CredentialsChanged | Disabled equals 3.
	/// </summary>
	[Flags]
	public enum PrincipalChangeType
	{
		None = 0x0,
		CredentialsChanged = 0x1,
		Disabled = 0x2,
		LegacySecurityChanged = 0x4
	}

	[Flags]
	public enum SecurityObjectChangeType
	{
		None = 0x0,
		MembershipChanged = 0x1,
		LegacySecurityChanged = 0x2
	}
}
