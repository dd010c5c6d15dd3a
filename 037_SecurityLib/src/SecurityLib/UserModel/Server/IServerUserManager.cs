/*
 * Server-side lookup of users by ID and group-membership checks.
 */
using System;
using UserModel;
using UserModel.Server;

namespace SecurityLib.UserModel.Server
{
	public interface IServerUserManager
	{
		global::UserModel.Server.CUser GetUser( Guid userId );

		bool IsUserInGroup( Guid userId, Guid groupId );
	}
}
