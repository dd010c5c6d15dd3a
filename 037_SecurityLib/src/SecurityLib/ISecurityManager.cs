using System;


namespace SecurityLib
{
	/// <summary>
	/// Determines Security Rights
	/// </summary>
	public interface ISecurityManager
	{
		/// <summary>
		/// Determines if the given principal has a the specified securityRight against the specified object
		/// </summary>
		/// <param name="resource">Resource that the action will be performed on</param>
		/// <param name="right">Security Action</param>
		bool HasRight( ISecureResource resource, SecurityRight right );
	}
}
