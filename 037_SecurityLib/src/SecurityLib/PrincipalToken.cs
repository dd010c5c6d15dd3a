/*
 * Answers whether one principal holds a right on a resource, using claims grouped into one
 * ClaimSet per right ID. The LoadClaim and ClearClaims overrides fill and empty that grouping.
 * HasRight delegates to the matching ClaimSet, which resolves inheritance through the resource's
 * parents. Every access to the claim-set dictionary takes a lock on it, so loading, clearing and
 * lookups on different threads do not interleave.
 */
using System;
using System.Collections.Generic;

using Seer.BaseLibCS;

namespace SecurityLib
{
    internal sealed class PrincipalToken
        : SecurityTokenBase, IPrincipalToken
    {
        internal PrincipalToken( Guid principalId, int profileID )
            : base( profileID )

        {
            m_principalId = principalId;
        }

        internal PrincipalToken( Guid principalId, Guid tokenId, int profileID )
            : base( profileID, tokenId )

        {
            m_principalId = principalId;
        }

        public Guid PrincipalID
        {
            get { return m_principalId; }
        }


        /// <summary>
        /// A right with no loaded claims at all yields false and logs a warning.
        /// </summary>
        public bool HasRight( ISecurityObject resource, SecurityRight right )
        {
            lock ( m_dictClaimsets )
            {
                if ( m_dictClaimsets.TryGetValue( right.ID, out ClaimSet claimSet ) )
                {
                    return claimSet.HasRight( resource );
                }

                Seer.BaseLibCS.AILog.Log( LogLevels.Warning, "PrincipalToken.HasRight: Couldn't find claims for right " + right.ID );
                return false;
            }
        }

        /// <summary>
        /// Resets each set's resolved results but keeps its loaded claims; ClearClaims discards the
        /// sets themselves.
        /// </summary>
        internal void ClearCache()
        {
            lock ( m_dictClaimsets )
            {
                foreach ( ClaimSet set in m_dictClaimsets.Values )
                {
                    set.ClearCache();
                }
            }
        }

        /// <summary>
        /// Claims with Unspecified permission or no right are dropped. The first claim for a right
        /// creates its ClaimSet, and that set takes the claim's principal ID.
        /// </summary>
        protected override void LoadClaim( SecurityClaim claim )
        {
            lock ( m_dictClaimsets )
            {
                if ( claim.Permission == Permission.Unspecified || claim.Right == null )
                {
                    return;
                }

                if ( !m_dictClaimsets.TryGetValue( claim.Right.ID, out ClaimSet claimSet ) )
                {
                    claimSet = new ClaimSet( claim.PrincipalID, claim.Right );
                    m_dictClaimsets.Add( claim.Right.ID, claimSet );
                }
                claimSet.AddClaim( claim );
            }
        }

        protected override void ClearClaims()
        {
            lock ( m_dictClaimsets )
            {
                m_dictClaimsets.Clear();
            }
        }

        private Guid m_principalId;
        private Dictionary<int, ClaimSet> m_dictClaimsets = new Dictionary<int, ClaimSet>();
    }
}
