/*
 * Maps a security ID to the name of its object.
 */
using System;

namespace SecurityLib
{
	public interface ISecurityObjectManager
	{
		string GetSecurityObjectName( Guid securityId );
	}
}
