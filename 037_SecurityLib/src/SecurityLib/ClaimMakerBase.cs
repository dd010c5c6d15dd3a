using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

using Seer.Internationalization;
using Seer.Exceptions;

namespace SecurityLib
{
    /// <summary>
    /// Base class for claim maker.
    /// </summary>
    public abstract class ClaimMakerBase
    {
        #region DataMembers
        /// <summary>
        /// Storing all modifications regarding claim.
        /// </summary>
        protected SecurityClaimDS.ClaimTableDataTable m_claimTable;
        #endregion

        #region Constructors
        /// <summary>
        /// Default constructor
        /// </summary>
        protected ClaimMakerBase()
        {
            m_claimTable = new SecurityClaimDS.ClaimTableDataTable();
        }

        /// <summary>
        /// Construct a claim maker using the specify claim table.
        /// </summary>
        /// <param name="claimTable">Claim table</param>
        protected ClaimMakerBase(SecurityClaimDS.ClaimTableDataTable claimTable)
        {
            m_claimTable = claimTable;
        }
        #endregion

        #region Methods
        /// <summary>
        /// Save the changes to the database.
        /// </summary>
        /// <param name="cn">Connection to database</param>
        /// <param name="tx">Database transaction</param>
        public abstract void Save(DbConnection cn = null, DbTransaction tx = null);

        /// <summary>
        /// Make a security claim.
        /// </summary>
        /// <param name="principalID">Principal ID</param>
        /// <param name="resourceId">Resource ID</param>
        /// <param name="profileId">Profile ID</param>
        /// <param name="rightId">Right ID</param>
        /// <param name="permission">Permission to grant</param>
        public void MakeClaim(Guid principalID, Guid resourceId, int profileId, int rightId, Permission permission)
        {
            // Empty principal or resource IDs are rejected before any row is touched.
            if (principalID == Guid.Empty)
            {
                throw new UndefinedIdException("Principal ID is undefined. Cannot make security claim.");
            }
            if (resourceId == Guid.Empty)
            {
                throw new UndefinedIdException("Resource ID is undefined. Cannot make security claim.");
            }

            // A second claim for the same principal, right, profile and resource overwrites the
            // permission instead of adding a duplicate row.
            lock (m_claimTable)
            {
                SecurityClaimDS.ClaimTableRow claim = m_claimTable.FindByPrincipalIDRightIDProfileIDResourceID(principalID, rightId, profileId, resourceId);
                if (claim != null)
                {
                    claim.Permission = (int)permission;
                }
                else
                {
                    m_claimTable.AddClaimTableRow(principalID, resourceId, profileId, rightId, (int)permission);
                }
            }
        }

        /// <summary>
        /// Make a collection of security claims. 
        /// Usually used on an client.
        /// </summary>
        /// <param name="claimList">The claims.  Not null.</param>
        public void MakeClaims(IList<SecurityClaim> claimList, int profileId)
        {
            // The whole batch runs under one lock so no other thread's claims interleave with it;
            // the nested lock in MakeClaim is re-entrant on the same thread.
            lock (m_claimTable)
            {
                foreach (SecurityClaim claim in claimList)
                {
                    MakeClaim(claim.PrincipalID, claim.ResourceID, profileId, claim.Right.ID, claim.Permission);
                }
            }
        }

        /// <summary>
        /// Removes all of the claims made against a specific resource.
        /// </summary>
        /// <param name="resourceId">The ID of the resource that should have claims removed.</param>
        public void RemoveClaimsAgainstResource(Guid resourceId)
        {
            lock (m_claimTable)
            {
                // The GUID is formatted into a DataTable filter expression, matching its string
                // form against ResourceID.
                DataRow[] dataRows = m_claimTable.Select(string.Format("ResourceID='{0}'", resourceId));
                RemoveClaimRows(dataRows);
            }
        }

        /// <summary>
        /// Remove all pending claims.
        /// </summary>
        public virtual void RemoveAllClaims()
        {
            lock (m_claimTable)
            {
                m_claimTable.Clear();
            }
        }

        #region Utilities
        private void RemoveClaimRows(DataRow[] dataRows)
        {
            foreach (DataRow dr in dataRows)
            {
                // Rows already removed from the table are skipped, so removing the same rows twice
                // does no harm.
                if (m_claimTable.Rows.IndexOf(dr) >= 0)
                {
                    m_claimTable.Rows.Remove(dr);
                }
            }
        }
        #endregion Utilities
        #endregion
    }
}
