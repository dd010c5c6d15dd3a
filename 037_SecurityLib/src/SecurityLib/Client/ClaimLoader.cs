/*
 * Gathers a security object's ID together with all its ancestors' IDs, queries Signals for claims
 * or permissions under a profile, and converts the resulting DataSet through the manager. It also
 * lists group resources when the server supports that feature.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace SecurityLib.Client
{
	public class ClaimLoader
	{
		/// <summary>
		/// Load claims
		/// </summary>
		public static List< SecurityClaim > LoadClaimsForPrincipal( CSecurityManager manager, ISecurityObject principal, int profileId )
		{
			List< Guid > vidList = GenerateIdList( principal );

			// Add claims for the resource the principal sits in
			DataSet claims = manager.Signals.GetPrincipalClaims( string.Empty, string.Empty, vidList.ToArray(), profileId );

			return manager.ExtractClaims( claims );
		}

		public static List< SecurityClaim > LoadClaimsAgainstResource( CSecurityManager manager, ISecureResource resource, int profileId )
		{
			List< Guid > vidList = GenerateIdList( resource );

			DataSet claims = manager.Signals.GetResourcePermissions( string.Empty, string.Empty, vidList.ToArray(), profileId );

			return manager.ExtractClaims( claims );
		}

		public static List< Guid > GetGroupResources( CSecurityManager manager )
		{
			List< Guid > resources = new List< Guid >();

			// Servers without the feature yield an empty list rather than an error.
			if( !manager.Signals.FeatureExists( "GetGroupResources" ) )
				return resources;

			resources.AddRange( manager.Signals.GetGroupResources() );

			return resources;
		}


		/// <summary>
		/// The object's own ID always comes first, followed by ancestors in the order the
		/// collection returns them; duplicates are not removed.
		/// </summary>
		private static List< Guid > GenerateIdList( ISecurityObject obj )
		{
			List< Guid > idList = new List< Guid >();

			idList.Add( obj.SecurityId );

			foreach( ISecurityObject ancestor in obj.Ancestors )
			{
				idList.Add( ancestor.SecurityId );
			}

			return idList;
		}
	}
}
