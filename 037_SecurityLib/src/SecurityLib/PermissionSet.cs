/*
 * Holds the claims for one right on one resource, at most one claim per principal ID, and tracks
 * edits until they are saved. Claims come in through AddClaim when loaded and through MakeClaim
 * when edited. Edited claims are ModifiedSecurityClaim instances: GetModifiedClaims picks them
 * out, and SaveModifiedClaims replaces each with the result of its SaveClaim. GetClaims reads the
 * claims that apply to a principal directly or through its ancestors.
 */
using System;
using System.Collections.Generic;

namespace SecurityLib
{
    internal class PermissionSet
        : RightSet
    {
        internal PermissionSet( int iPermissionSetID, Guid resourceID, SecurityRight right )
            : base( right )
        {
            m_iPermissionSetID = iPermissionSetID;
            m_resourceID = resourceID;
        }

        /// <summary>
        /// Sets built here take a temporary ID from a shared static counter that counts down from
        /// -1, so the first is -1, the next -2 and so on. IsNew treats any negative ID as not yet
        /// stored, and PermissionSetID can later be set to the real ID.
        /// </summary>
        internal PermissionSet( Guid resourceID, SecurityRight right )
            : this( s_iPermissionSetID--, resourceID, right )
        {
        }

        public bool IsNew
        {
            get { return m_iPermissionSetID < 0; }
        }

        internal int PermissionSetID
        {
            get
            {
                return m_iPermissionSetID;
            }
            set
            {
                m_iPermissionSetID = value;
            }
        }

        /// <summary>
        /// An existing claim for the principal must be editable, or an ArgumentException is thrown.
        /// Its replacement keeps that claim's ClaimID. A principal with no claim gets a
        /// ModifiedSecurityClaim built without a ClaimID. Either way the new claim overwrites the
        /// principal's entry.
        /// </summary>
        public SecurityClaim MakeClaim( Guid principalID, Permission permission )
        {
            SecurityClaim claim;
            if ( m_dictClaims.TryGetValue( principalID, out claim ) )
            {
                if ( !claim.IsEditable )
                {
                    throw new ArgumentException( "Cannot make claim on readonly right: " + claim.Right.ID );
                }

                claim = new ModifiedSecurityClaim( claim.ClaimID, principalID, m_resourceID, Right, permission );
            }
            else
            {
                claim = new ModifiedSecurityClaim( principalID, m_resourceID, Right, permission );
            }

            m_dictClaims[principalID] = claim;

            return claim;
        }

        static int s_iPermissionSetID = -1;

        public SecurityClaim GetExplicitClaim( ISecurityObject principal )
        {
            SecurityClaim claim = null;
            if ( principal == null )
            {
                return null;
            }
            m_dictClaims.TryGetValue( principal.SecurityId, out claim );
            return claim;
        }

        /// <summary>
        /// Returns the principal's own claim first, then one claim for each ancestor that holds a
        /// claim on this resource, in the order Ancestors yields them. Principals with no claim add
        /// nothing.
        /// </summary>
        public ICollection<SecurityClaim> GetClaims( ISecurityObject principal )
        {
            List<SecurityClaim> claims = new List<SecurityClaim>();
            SecurityClaim claim = GetExplicitClaim( principal );
            if ( claim != null )
            {
                claims.Add( claim );
            }

            foreach ( ISecurityObject grp in principal.Ancestors )
            {
                claim = GetExplicitClaim( grp );
                if ( claim != null )
                {
                    claims.Add( claim );
                }
            }

            return claims;
        }

        public ICollection<SecurityClaim> GetModifiedClaims()
        {
            List<SecurityClaim> modClaims = new List<SecurityClaim>();

            foreach ( SecurityClaim claim in m_dictClaims.Values )
            {
                if ( claim is ModifiedSecurityClaim )
                {
                    modClaims.Add( claim );
                }
            }

            return modClaims;
        }

        /// <summary>
        /// GetModifiedClaims returns a separate list, so replacing dictionary entries inside this
        /// loop does not disturb the enumeration.
        /// </summary>
        public void SaveModifiedClaims()
        {
            foreach ( ModifiedSecurityClaim modClaim in GetModifiedClaims() )
            {
                m_dictClaims[modClaim.PrincipalID] = modClaim.SaveClaim();
            }
        }

        /// <summary>
        /// Overwrites any claim already held for the same principal, so the last one loaded wins.
        /// </summary>
        internal void AddClaim( SecurityClaim claim )
        {
            m_dictClaims[claim.PrincipalID] = claim;
        }

        /// <summary>
        /// Checks that the right and the resource match this set before storing; a mismatch throws
        /// InvalidOperationException.
        /// </summary>
        [Obsolete( "Use AddClaim that takes SecurityClaim" )]
        internal void AddClaim( int iClaimID, Guid principalID, Guid resourceID, SecurityRight right, Permission permission )
        {
            AssertRight( right );
            AssertResource( resourceID );
            m_dictClaims[principalID] = new SecurityClaim( iClaimID, principalID, resourceID, right, permission, true );
        }

        protected void AssertResource( Guid resourceId )
        {
            if ( m_resourceID != resourceId )
            {
                throw new System.InvalidOperationException( String.Format( "Resource {0} is invalid. Expecting resource {1}.", resourceId, m_resourceID ) );
            }
        }

        private Guid m_resourceID;
        private int m_iPermissionSetID = -1;
        /// <summary>
        /// Keyed by principal ID, one claim per principal.
        /// </summary>
        private Dictionary<Guid, SecurityClaim> m_dictClaims = new Dictionary<Guid, SecurityClaim>();
    }
}
