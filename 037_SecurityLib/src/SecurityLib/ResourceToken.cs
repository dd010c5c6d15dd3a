/*
 * Reports which principals hold which rights on one resource and its ancestors, and records edits
 * to those claims. Claims are grouped by right ID into RightResourceSets, each of which splits
 * them by resource. GetClaims gathers the claims that apply to a principal for one right and works
 * out an effective permission, counting only claims on resources the principal may view.
 * Visibility comes from the view-group rights and is checked only for resources listed in the
 * group-resource IDs; all other resources are visible.
 */
using System;
using System.Collections.Generic;

namespace SecurityLib
{
    public class ResourceToken
        : SecurityTokenBase
    {
        /// <summary>
        /// groupResources lists the resource IDs whose visibility is checked; the list reference is
        /// stored as given.
        /// </summary>
        public ResourceToken( ISecureResource resource, int profileId, List<Guid> groupResources )
            : base( profileId )
        {
            m_resource = resource;
            m_groupResources = groupResources;
        }

        /// <summary>
        /// Creates the RightResourceSet for the right on first use, then records an edited claim
        /// through it.
        /// </summary>
        public void MakeClaim( Guid resourceID, Guid principalID, SecurityRight right, Permission permission )
        {
            RightResourceSet set;
            if ( !m_dictResourceSet.TryGetValue( right.ID, out set ) )
            {
                set = new RightResourceSet( right );
                m_dictResourceSet.Add( right.ID, set );
            }

            set.MakeClaim( resourceID, principalID, permission );
        }

        /// <summary>
        /// Looks only at the token's own resource, not at its ancestors.
        /// </summary>
        public SecurityClaim GetExplicitClaim( ISecurityObject principal, SecurityRight right )
        {
            RightResourceSet set;
            if ( m_dictResourceSet.TryGetValue( right.ID, out set ) )
            {
                return set.GetExplicitClaim( m_resource, principal );
            }
            return null;
        }

        /// <summary>
        /// Any counted Deny beats any Allow. Example: the principal's group has Allow on the
        /// resource and the principal has Deny on a visible ancestor; both claims are observed and
        /// the result is Deny. With no counted claims the result is Unspecified. Claims on hidden
        /// resources are marked Ignored, except view-group rights, which are observed but not
        /// counted. Visibility is checked for the principal passed in, even for claims held by its
        /// groups.
        /// </summary>
        public ICollection<ObservedSecurityClaim> GetClaims( ISecurityObject principal, SecurityRight right, out Permission effectivePermission )
        {
            RightResourceSet set;
            if (!m_dictResourceSet.TryGetValue(right.ID, out set))
            {
                effectivePermission = Permission.Unspecified;
                return new List<ObservedSecurityClaim>();
            }
            
            var isDeny = false;
            var isAllow = false;
            var observed = new List<ObservedSecurityClaim>();
            foreach (SecurityClaim claim in set.GetClaims(principal))
            {
                if (CanViewResource(GetResourceFromId(claim.ResourceID), principal))
                {
                    isDeny = isDeny || claim.Permission == Permission.Deny;
                    isAllow = isAllow || claim.Permission == Permission.Allow;
                    observed.Add(ObservedSecurityClaim.Observed(claim));
                }
                else if (IsViewGroupPermission(claim.Right))
                {
                    // View group rights are observed, but they aren't taken into account in the effective permission
                    observed.Add(ObservedSecurityClaim.Observed(claim));
                }
                else
                {
                    observed.Add(ObservedSecurityClaim.Ignored(claim));
                }
            }
            effectivePermission = isDeny ? Permission.Deny : (isAllow ? Permission.Allow : Permission.Unspecified);
            return observed;
        }

        /// <summary>
        /// Maps a claim's resource ID to the token's resource or one of its ancestors. Any other ID
        /// throws, so every claim in the sets has to belong to that chain.
        /// </summary>
        private ISecureResource GetResourceFromId(Guid resourceId)
        {
            if (m_resource.SecurityId == resourceId)
            {
                return m_resource;
            }

            foreach (ISecureResource resource in m_resource.Ancestors)
            {
                if (resource.SecurityId == resourceId)
                {
                    return resource;
                }
            }

            throw new Exception(string.Format("Unable to find resource for resource Id: {0}", resourceId.ToString()));
        }

        protected override void LoadClaim( SecurityClaim claim )
        {
            if ( claim.Right == null )
            {
                return;
            }
            RightResourceSet claimList;
            if ( !m_dictResourceSet.TryGetValue( claim.Right.ID, out claimList ) )
            {
                claimList = new RightResourceSet( claim.Right );
                m_dictResourceSet.Add( claim.Right.ID, claimList );
            }
            claimList.AddClaim( claim );
        }

        protected override void ClearClaims()
        {
            m_dictResourceSet.Clear();
        }

        /// <summary>
        /// Checks the principal and then each of its ancestors. Any Deny hides the resource at
        /// once; otherwise one Allow is enough, and when all are Unspecified the resource stays
        /// hidden.
        /// </summary>
        private bool CanViewResource(ISecureResource resource, ISecurityObject principal)
        {
            Permission permission = GetViewGroupPermission(resource, principal);
            if (permission == Permission.Deny)
            {
                return false;
            }
            bool canView = permission == Permission.Allow;

            foreach (ISecurityObject ancestor in principal.Ancestors)
            {
                permission = GetViewGroupPermission(resource, ancestor);
                if (permission == Permission.Deny)
                {
                    return false;
                }
                if (permission == Permission.Allow)
                {
                    canView = true;
                }
            }

            return canView;
        }

        /// <summary>
        /// A Deny from either the explicit or the inherited check wins; otherwise an Allow from
        /// either is enough.
        /// </summary>
        private Permission GetViewGroupPermission(ISecureResource resource, ISecurityObject principal)
        {
            Permission explicitPermission = GetExplicitViewGroupPermission(resource, principal);
            if (explicitPermission == Permission.Deny)
            {
                return Permission.Deny;
            }
            Permission inheritedPermission = GetInheritedViewGroupPermission(resource, principal);
            if (inheritedPermission == Permission.Deny)
            {
                return Permission.Deny;
            }
            if (explicitPermission == Permission.Allow || inheritedPermission == Permission.Allow)
            {
                return Permission.Allow;
            }
            return Permission.Unspecified;
        }

        /// <summary>
        /// Only these three right IDs count as view-group rights, and
        /// GetExplicitViewGroupPermission looks up the same three IDs.
        /// </summary>
        private bool IsViewGroupPermission(SecurityRight right)
        {
            if (right == null)
            {
                return false;
            }
            return right.ID == 2100 ||
                   right.ID == 3100 ||
                   right.ID == 4100;
        }

        /// <summary>
        /// Resources not in the group list are always visible. Only the first of the three
        /// view-group sets found is consulted, in the order tried. Only a claim naming this exact
        /// resource and this exact principal counts, although GetClaims also returns claims of the
        /// principal's ancestors and on other resources.
        /// </summary>
        private Permission GetExplicitViewGroupPermission(ISecureResource resource, ISecurityObject principal)
        {
            if (!m_groupResources.Contains(resource.SecurityId))
            {
                return Permission.Allow;
            }

            RightResourceSet rights;
            if (!m_dictResourceSet.TryGetValue(2100, out rights) &&
                !m_dictResourceSet.TryGetValue(3100, out rights) &&
                !m_dictResourceSet.TryGetValue(4100, out rights))
            {
                return Permission.Unspecified;
            }

            foreach (SecurityClaim claim in rights.GetClaims(principal))
            {
                if (claim.ResourceID == resource.SecurityId && claim.PrincipalID == principal.SecurityId)
                {
                    return claim.Permission;
                }
            }

            return Permission.Unspecified;
        }

        /// <summary>
        /// Scans the resource's ancestors with the explicit check: any Deny returns Deny, even
        /// after an Allow, and otherwise one Allow gives Allow. Ancestors not in the group list
        /// count as Allow, so a group resource with such an ancestor inherits Allow unless another
        /// ancestor denies.
        /// </summary>
        private Permission GetInheritedViewGroupPermission(ISecureResource resource, ISecurityObject principal)
        {
            if (!m_groupResources.Contains(resource.SecurityId))
            {
                return Permission.Allow;
            }

            bool allow = false;
            foreach (ISecureResource ancestor in resource.Ancestors)
            {
                Permission permission = GetExplicitViewGroupPermission(ancestor, principal);
                if (permission == Permission.Deny)
                {
                    return Permission.Deny;
                }
                allow = allow || permission == Permission.Allow;
            }

            if (!allow)
            {
                return Permission.Unspecified;
            }
            return Permission.Allow;
        }

        private List<Guid> m_groupResources;
        private ISecureResource m_resource;
        /// <summary>
        /// Keyed by right ID; each set holds that right's claims split by resource.
        /// </summary>
        private Dictionary<int, RightResourceSet> m_dictResourceSet = new Dictionary<int, RightResourceSet>();
    }
}
