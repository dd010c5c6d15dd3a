/*
 * Loads security claims and saves new ones. Both loaders get the shared security manager and pass
 * it the object's id list and a profile id: GetClaims for a principal, GetPermissions for a
 * resource. The manager then turns the returned data into a list of SecurityClaim. ClaimMaker
 * saves the rows in its inherited claim table through the same manager, with the caller's optional
 * connection and transaction.
 */
#region using

using System;
using System.Collections.Generic;
using Ixtano.CommonLib.DirectoryServices;
using Seer.BaseLibCS.Objects;
using Seer.BaseLibCS.Utilities;
using System.Linq;

#endregion

namespace SecurityLib.Server
{
    public class ClaimLoader
    {
        public static List<SecurityClaim> LoadClaimsForPrincipal(ISecurityObject principal, int profileId)
        {
            var security = CSecurityManager.GetSecurityManager();
            var ds = security.GetClaims(GenerateIdList(principal), profileId);

            return security.ExtractClaims(ds);
        }

        public static List<SecurityClaim> LoadClaimsAgainstResource(ISecureResource resource, int profileId)
        {
            var security = CSecurityManager.GetSecurityManager();
            var ds = security.GetPermissions(GenerateIdList(resource), profileId);

            return security.ExtractClaims(ds);
        }

        private static Guid[] GenerateIdList(ISecurityObject obj)
        {
            var idList = new List<Guid>();
            // The object's own id comes first, then one id per ancestor in enumeration order; with
            // two ancestors the array holds three ids.
            idList.Add(obj.SecurityId);
            foreach (ISecurityObject id in obj.Ancestors)
                idList.Add(id.SecurityId);

            return idList.ToArray();
        }
    }

    public class ClaimMaker : ClaimMakerBase
    {
        #region constructors

        public ClaimMaker() { }

        public ClaimMaker(SecurityClaimDS.ClaimTableDataTable claimTable) : base(claimTable) { }

        #endregion

        public override void Save(System.Data.Common.DbConnection cn = null, System.Data.Common.DbTransaction tx = null)
        {
            // With an empty table the manager is never called, so nothing is saved.
            if (m_claimTable.Rows.Count > 0)
            {
                SecurityClaimDS.ClaimTableDataTable claimTable;
                lock (m_claimTable)
                {
                    // The copy is taken under the lock, and the lock is released before the save.
                    // The save then works on a snapshot, so rows added to m_claimTable meanwhile
                    // are not part of it.
                    claimTable = (SecurityClaimDS.ClaimTableDataTable)m_claimTable.Copy();
                }

                CSecurityManager.GetSecurityManager().SaveClaims(claimTable, cn, tx);
            }
        }
    }
}
