/*
 * Holds the claims for one right, split by resource ID into PermissionSets that are created on
 * demand. MakeClaim and AddClaim route a claim to the set for its resource, creating that set if
 * it is missing. Lookups either target one resource or, in GetClaims, merge the principal's claims
 * across every resource held.
 */
using System;
using System.Collections.Generic;

namespace SecurityLib
{
    internal class RightResourceSet
        : RightSet
    {
        public RightResourceSet( SecurityRight right )
            : base( right )
        {

        }

        /// <summary>
        /// A PermissionSet created here gets a temporary negative ID, which marks it as new.
        /// </summary>
        public SecurityClaim MakeClaim( Guid resourceID, Guid principalID, Permission permission )
        {
            PermissionSet permSet = null;
            if ( !m_dictResource.TryGetValue( resourceID, out permSet ) )
            {
                permSet = new PermissionSet( resourceID, Right );
                m_dictResource.Add( resourceID, permSet );
            }

            return permSet.MakeClaim( principalID, permission );
        }

        public SecurityClaim GetExplicitClaim( ISecureResource resource, ISecurityObject principal )
        {
            if ( resource == null || principal == null )
            {
                return null;
            }

            PermissionSet resourceClaims;

            if ( m_dictResource.TryGetValue( resource.SecurityId, out resourceClaims ) )
            {
                return resourceClaims.GetExplicitClaim( principal );
            }

            return null;
        }

        /// <summary>
        /// Merges across all resources in dictionary order. Each resource contributes the
        /// principal's own claim and its ancestors' claims, so the result is empty when none apply.
        /// </summary>
        public ICollection<SecurityClaim> GetClaims( ISecurityObject principal )
        {
            List<SecurityClaim> claims = new List<SecurityClaim>();
            foreach ( PermissionSet claimList in m_dictResource.Values )
            {
                claims.AddRange( claimList.GetClaims( principal ) );
            }
            return claims;
        }

        public  PermissionSet GetPermissionSet( Guid resourceId )
        {
            PermissionSet claims = null;
            m_dictResource.TryGetValue( resourceId, out claims );
            return claims;
        }

        /// <summary>
        /// A new PermissionSet takes its right from the claim rather than from this set's Right.
        /// </summary>
        internal void AddClaim( SecurityClaim claim )
        {
            PermissionSet loadClaims = null;
            if ( !m_dictResource.TryGetValue( claim.ResourceID, out loadClaims ) )
            {
                loadClaims = new PermissionSet( claim.ResourceID, claim.Right );
                m_dictResource.Add( claim.ResourceID, loadClaims );
            }
            loadClaims.AddClaim( claim );
        }

        /// <summary>
        /// The supplied group ID is used only when the resource has no set yet; an existing set
        /// keeps its ID.
        /// </summary>
        [Obsolete( "Use AddClaim that takes SecurityClaim" )]
        internal void AddClaim( int iClaimID, int iClaimGroupID, Guid principalID, Guid resourceID, SecurityRight right, Permission permission )
        {
            AssertRight( right );
            PermissionSet loadClaims = null;
            if ( !m_dictResource.TryGetValue( resourceID, out loadClaims ) )
            {
                loadClaims = new PermissionSet( iClaimGroupID, resourceID, right );
                m_dictResource.Add( resourceID, loadClaims );
            }

            loadClaims.AddClaim( iClaimID, principalID, resourceID, right, permission );
        }

        /// <summary>
        /// Keyed by resource ID, one PermissionSet per resource.
        /// </summary>
        private Dictionary<Guid, PermissionSet> m_dictResource = new Dictionary<Guid, PermissionSet>();

    }
}
