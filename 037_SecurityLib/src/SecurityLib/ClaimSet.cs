/*
 * Resolves which claim governs a resource for one principal and one right, walking up through the
 * resource's parents. Explicit claims are kept per resource ID as they are loaded. GetClaim
 * combines them with the results for parent resources and memoises the outcome per resource ID in
 * a resolved-claim cache. Deny claims go into that cache when added and again after ClearCache, so
 * a Deny is found before any resolution runs. AddOrUpdateClaim lets a Deny replace a cached
 * non-Deny claim but never the reverse.
 */
using System;
using System.Collections.Generic;

using Seer.BaseLibCS;

namespace SecurityLib
{
    internal class ClaimSet
        : RightSet
    {
        internal ClaimSet( Guid principalID, SecurityRight right )
            : base( right )
        {
            m_principalID = principalID;
        }

        /// <summary>
        /// True only when the resolved claim is an Allow; a Deny, any other permission or no claim
        /// at all gives false.
        /// </summary>
        public bool HasRight( ISecurityObject resource )
        {
            SecurityClaim claim = GetClaim( resource );
            return claim != null && claim.Permission == Permission.Allow;
        }

        /// <summary>
        /// Precedence is a cached result, then the first explicit Deny on the resource, then the
        /// first Deny returned by a parent, then the last explicit non-Deny claim, then the last
        /// non-Deny claim from a parent. Example: resource R has an explicit Allow and its parent P
        /// has an explicit Deny; the parent loop returns P's Deny, so R resolves to Deny despite
        /// its own Allow. Each parent is resolved recursively, so its result is cached as well.
        /// </summary>
        public SecurityClaim GetClaim( ISecurityObject resource )
        {
            SecurityClaim allowClaim = null;
            SecurityClaim denyClaim = null;

            if ( resource == null )
            {
                m_logger.Log( LogLevels.Warning, "GetClaim", "Resource is NULL" );
                return null;
            }

            // A cache hit returns at once, so a Deny seeded by AddClaim or ClearCache is returned
            // without walking the parents.
            if ( m_resolvedClaims.TryGetValue( resource.SecurityId, out allowClaim ) )
            {
                return allowClaim;
            }

            if ( m_explicitClaims.TryGetValue( resource.SecurityId, out List<SecurityClaim> claims ) )
            {
                foreach ( SecurityClaim claim in claims )
                {
                    // A Deny anywhere in the resource's explicit list wins over non-Deny claims
                    // that came earlier in the list.
                    if ( claim.Permission == Permission.Deny )
                    {
                        AddOrUpdateClaim( resource.SecurityId, claim );
                        return claim;
                    }
                    // Later non-Deny claims overwrite earlier ones, so the last one in load order
                    // is kept.
                    allowClaim = claim;
                }
            }

            foreach ( ISecurityObject parentResource in resource.Parents )
            {
                SecurityClaim claim = GetClaim( parentResource );
                if ( claim != null )
                {
                    if ( claim.Permission == Permission.Deny )
                    {
                        AddOrUpdateClaim( resource.SecurityId, claim );
                        return claim;
                    }
                    // Keeps the last non-Deny claim from a parent; it is used only when the
                    // resource has no explicit non-Deny claim.
                    denyClaim = claim;
                }
            }

            if ( allowClaim != null )
            {
                AddOrUpdateClaim( resource.SecurityId, allowClaim );
                return allowClaim;
            }

            if ( denyClaim != null )
            {
                AddOrUpdateClaim( resource.SecurityId, denyClaim );
                return denyClaim;
            }

            // Nothing was found on the resource or any parent. The null result is not cached, so
            // the next call walks the parents again.
            m_logger.Log( LogLevels.Warning, "GetClaim", $"No claims on resource {resource.Name} ({resource.SecurityId}) -- has {resource.Parents.Count} parents" );
            return null;
        }

        /// <summary>
        /// Every claim is kept as explicit; a Deny also goes straight into the resolved cache so it
        /// takes effect without resolution.
        /// </summary>
        internal void AddClaim( SecurityClaim claim )
        {
            AddExplicitClaim( claim );

            if ( claim.Permission == Permission.Deny )
            {
                AddOrUpdateClaim( claim.ResourceID, claim );
            }
        }

        /// <summary>
        /// Unlike the other overload, the claim goes only into the resolved cache and not into the
        /// explicit claims, so the next ClearCache drops it.
        /// </summary>
        [Obsolete( "Use AddClaim method that takes SecurityClaim" )]
        internal void AddClaim( int iClaimID, Guid resourceID, SecurityRight right, Permission permission )
        {
            AssertRight( right );

            SecurityClaim claim = new SecurityClaim( iClaimID, m_principalID, resourceID, right, permission, true );
            AddOrUpdateClaim( claim.ResourceID, claim );
        }

        /// <summary>
        /// Drops every resolved result and re-seeds only the explicit Deny claims, restoring the
        /// state AddClaim leaves before any lookup.
        /// </summary>
        internal void ClearCache()
        {
            m_resolvedClaims.Clear();
            foreach ( KeyValuePair<Guid,List<SecurityClaim>> de in m_explicitClaims )
            {
                foreach ( SecurityClaim claim in de.Value )
                {
                    if ( claim.Permission == Permission.Deny )
                    {
                        AddOrUpdateClaim( claim.ResourceID, claim );
                    }
                }
            }

        }

        private void AddExplicitClaim( SecurityClaim claim )
        {
            if ( !m_explicitClaims.TryGetValue( claim.ResourceID, out List<SecurityClaim> claims ) )
            {
                claims = new List<SecurityClaim>();
                m_explicitClaims.Add( claim.ResourceID, claims );
            }
            claims.Add( claim );
        }

        /// <summary>
        /// With no cached entry the new claim is always stored. Otherwise the cached claim stays,
        /// and false is returned, unless the cached claim is not Deny and the new one is Deny. So
        /// the first claim cached for a resource stays until a Deny replaces it.
        /// </summary>
        private bool AddOrUpdateClaim( Guid resourceID, SecurityClaim claim )
        {
            if ( m_resolvedClaims.TryGetValue( resourceID, out SecurityClaim curClaim ) )
            {
                if ( curClaim.Permission == Permission.Deny || claim.Permission != Permission.Deny )
                {
                    return false;
                }
            }

            m_resolvedClaims[resourceID] = claim;
            return true;
        }

        private Guid m_principalID;
        /// <summary>
        /// Resolved claim per resource ID, filled lazily by GetClaim.
        /// </summary>
        private Dictionary<Guid, SecurityClaim> m_resolvedClaims = new Dictionary<Guid, SecurityClaim>();
        /// <summary>
        /// Claims loaded through AddClaim, per resource ID in load order; one resource may have
        /// several.
        /// </summary>
        private Dictionary<Guid, List<SecurityClaim>> m_explicitClaims = new Dictionary<Guid, List<SecurityClaim>>();
    }
}
