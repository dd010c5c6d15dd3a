/*
 * Extends ISecurityObjectManager with resource types, a root group ID, and suggested rights per
 * role.
 */
using System;
using System.Collections.Generic;

namespace SecurityLib
{
	public interface IResourceManager : ISecurityObjectManager
	{
		List< string > SupportedResourceTypes { get; }
		Guid RootGroupID { get; }
		ICollection< SecurityRight > GetSuggestedRights( global::UserModel.UserRoles userRole, ISecureResource resource );
	}
}
