// Seer base library (the maker's own, in no registry): data access of the security manager on MariaDB (db/037_securitylib.sql).
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using MySqlConnector;
using Seer.BaseLibCS;

namespace Seer.DataAccess.SecurityLib
{
    /// <summary>
    /// Reads and writes the security model on MariaDB through MySqlConnector: rights, profiles, the
    /// claims that allow or deny a right on a resource to a principal under a profile, and stored
    /// tokens. Most methods open their own connection through DbUtils.Open, run one statement and
    /// dispose it again. SaveClaims can instead use a caller's connection and transaction, so
    /// claims are written together with other changes. Value lists reach the SQL only as numbered
    /// parameters built by InList, so several lists in one statement must share one parameter list
    /// to keep their names unique.
    /// </summary>
    public static class CSecurityManagerDAL
    {
        /// <summary>
        /// Each call opens a new connection and fills a DataTable named after table, so the result
        /// can be added to a DataSet under that name. The command and connection are disposed
        /// before the table is returned.
        /// </summary>
        private static DataTable Query(string table, string sql, int timeout, params MySqlParameter[] args)
        {
            using (var cn = DbUtils.Open())
            using (var cmd = new MySqlCommand(sql, cn) { CommandTimeout = timeout })
            {
                cmd.Parameters.AddRange(args);
                var dt = new DataTable(table);
                new MySqlDataAdapter(cmd).Fill(dt);
                return dt;
            }
        }

        private static int Execute(string sql, int timeout, params MySqlParameter[] args)
        {
            using (var cn = DbUtils.Open())
            using (var cmd = new MySqlCommand(sql, cn) { CommandTimeout = timeout })
            {
                cmd.Parameters.AddRange(args);
                return cmd.ExecuteNonQuery();
            }
        }

        /// <summary>"@p0,@p1,..." for the values, added to args.</summary>
        private static string InList<T>(IEnumerable<T> values, List<MySqlParameter> args)
        {
            // Names are numbered from args.Count, so they continue after parameters already in the
            // list. With @profile already present, three values become @p1,@p2,@p3.
            var names = new List<string>();
            foreach (var v in values)
            {
                var n = "@p" + args.Count;
                args.Add(new MySqlParameter(n, v));
                names.Add(n);
            }
            // An empty sequence gives NULL, so "col IN (NULL)" matches no row instead of being the
            // invalid "IN ()". An empty id array passed to the GetPermissionsBy methods therefore
            // returns no claims.
            return names.Count == 0 ? "NULL" : string.Join(",", names);
        }

        public static DataSet LoadSecurityModel()
        {
            var ds = new DataSet();
            ds.Tables.Add(Query("SecurityRight", "SELECT ID, ResourceType, Name, Description, GroupName FROM SecurityRight", 30));
            ds.Tables.Add(Query("SecurityProfile", "SELECT ID, Name FROM SecurityProfile ORDER BY ID", 30));
            return ds;
        }

        /// <summary>The claims of the profile whose column is one of the values, as table ResolvedRights.</summary>
        private static DataSet Claims<T>(int profileId, string column, IEnumerable<T> values)
        {
            var args = new List<MySqlParameter> { new MySqlParameter("@profile", profileId) };
            var where = column == null ? "" : string.Format(" AND {0} IN ({1})", column, InList(values, args));
            var ds = new DataSet();
            // Only permissions 0 and 1 are returned, as the texts False and True; claims with any
            // other stored value are left out. These queries get a 300 second timeout.
            ds.Tables.Add(Query("ResolvedRights",
                "SELECT RightID, ResourceID, PrincipalID, CASE Permission WHEN 1 THEN 'True' WHEN 0 THEN 'False' END AS Permission " +
                "FROM SecurityClaim WHERE ProfileID = @profile AND Permission IN (0, 1)" + where, 300, args.ToArray()));
            return ds;
        }

        public static DataSet GetPermissionsByResourceID(int profileId, Guid[] resourceIds) { return Claims(profileId, "ResourceID", resourceIds); }
        public static DataSet GetPermissionsByPrincipalID(int profileId, Guid[] principalIds) { return Claims(profileId, "PrincipalID", principalIds); }
        public static DataSet GetPermissionsByRightID(int profileId, int[] rightIds) { return Claims(profileId, "RightID", rightIds); }
        public static DataSet GetPermissions(int profileId) { return Claims<int>(profileId, null, null); }

        /// <summary>Writes the claim rows: Allow/Deny are stored, Unspecified removes the claim.</summary>
        public static void SaveClaims(DataTable claimTable, int timeout, bool federateRoles, bool federateUsers, DbConnection cn, DbTransaction tx)
        {
            // When no connection is passed, one is opened here and disposed in the finally. A
            // caller's connection is left open so that its transaction can still be committed.
            var own = cn == null;
            var conn = (MySqlConnection)(cn ?? DbUtils.Open());
            try
            {
                foreach (DataRow row in claimTable.Rows)
                {
                    // A Deleted row's values can't be read through the indexer, so such rows are
                    // skipped and remove nothing. Removal happens only through permission 2.
                    if (row.RowState == DataRowState.Deleted) continue;
                    int permission = Convert.ToInt32(row["Permission"]);
                    // Permission 2 deletes the claim matching all four columns. Any other value is
                    // written with REPLACE, so a row that collides on a unique key of
                    // SecurityClaim is overwritten instead of failing.
                    var sql = permission == 2
                        ? "DELETE FROM SecurityClaim WHERE PrincipalID=@pr AND ResourceID=@res AND ProfileID=@prof AND RightID=@r"
                        : "REPLACE INTO SecurityClaim (PrincipalID, ResourceID, ProfileID, RightID, Permission) VALUES (@pr, @res, @prof, @r, @perm)";
                    using (var cmd = new MySqlCommand(sql, conn, (MySqlTransaction)tx) { CommandTimeout = timeout })
                    {
                        cmd.Parameters.AddWithValue("@pr", row["PrincipalID"]);
                        cmd.Parameters.AddWithValue("@res", row["ResourceID"]);
                        cmd.Parameters.AddWithValue("@prof", row["ProfileID"]);
                        cmd.Parameters.AddWithValue("@r", row["RightID"]);
                        cmd.Parameters.AddWithValue("@perm", permission);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            finally
            {
                if (own) conn.Dispose();
            }
        }

        public static void SaveProfiles(DataTable profiles)
        {
            // MySqlCommandBuilder derives insert, update and delete commands from the select, so
            // Update writes every Added, Modified and Deleted row of profiles. With
            // OverwriteChanges the update and delete match on the key alone, not on the row's
            // original values.
            using (var cn = DbUtils.Open())
            using (var da = new MySqlDataAdapter("SELECT ID, Name FROM SecurityProfile", cn))
            using (new MySqlCommandBuilder(da) { ConflictOption = ConflictOption.OverwriteChanges })
            {
                da.Update(profiles);
            }
        }

        public static List<Guid> GetGroupResources()
        {
            return Query("UserGroup", "SELECT SecurityId FROM UserGroup", 30).Rows.Cast<DataRow>().Select(r => (Guid)r[0]).ToList();
        }

        /// <summary>Login names of the users among the principals and of the members (also nested) of the groups among them.</summary>
        public static string[] GetUserNamesOfPrincipals(Guid[] principalIds)
        {
            var groupLinks = Query("g", "SELECT GroupID, ParentGroupID FROM UserGroupToUserGroup", 30).Rows.Cast<DataRow>().ToList();
            var ids = new HashSet<Guid>(principalIds);
            var todo = new Queue<Guid>(principalIds);
            // Walks breadth first from the principals down to their sub-groups: each link whose
            // ParentGroupID is the current id adds its GroupID. The set stops revisits, so cyclic
            // links still end. Example: principal A, with B under A and C under B, gives ids A, B,
            // C.
            while (todo.Count > 0)
            {
                var id = todo.Dequeue();
                foreach (var r in groupLinks.Where(r => (Guid)r["ParentGroupID"] == id))
                    if (ids.Add((Guid)r["GroupID"])) todo.Enqueue((Guid)r["GroupID"]);
            }
            var args = new List<MySqlParameter>();
            var list = InList(ids, args);
            // The one parameter list appears twice in the SQL. The LEFT JOIN keeps users that have
            // no membership, so principals that are users match directly. DISTINCT drops a user
            // found more than once, directly or through several groups. With no principals both
            // lists are NULL and no name is returned.
            return Query("u", string.Format("SELECT DISTINCT u.LoginId FROM users u LEFT JOIN UserToUserGroup m ON m.UserID = u.SecurityId " +
                "WHERE u.SecurityId IN ({0}) OR m.GroupID IN ({0})", list), 30, args.ToArray())
                .Rows.Cast<DataRow>().Select(r => r[0].ToString()).ToArray();
        }

        public static void InsertToken(string userName, Guid tokenId, byte[] token, int timeout)
        {
            Execute("REPLACE INTO SecurityToken (TokenId, UserName, Token) VALUES (@id, @name, @token)", timeout,
                new MySqlParameter("@id", tokenId), new MySqlParameter("@name", userName), new MySqlParameter("@token", token));
        }

        public static void DeleteTokens(int timeout, params Guid[] tokenIds)
        {
            if (tokenIds == null || tokenIds.Length == 0) return;
            var args = new List<MySqlParameter>();
            Execute(string.Format("DELETE FROM SecurityToken WHERE TokenId IN ({0})", InList(tokenIds, args)), timeout, args.ToArray());
        }

        private static byte[] Token(string where, int timeout, MySqlParameter arg)
        {
            var dt = Query("SecurityToken", "SELECT Token FROM SecurityToken WHERE " + where, timeout, arg);
            // Returns null when no row matches; with several matches, the first row read is
            // returned.
            return dt.Rows.Count == 0 ? null : (byte[])dt.Rows[0][0];
        }

        public static byte[] GetToken(Guid tokenId, int timeout) { return Token("TokenId = @v", timeout, new MySqlParameter("@v", tokenId)); }
        public static byte[] GetTokenByUser(string userName, int timeout) { return Token("UserName = @v", timeout, new MySqlParameter("@v", userName)); }

        public static Guid[] GetTokenIDs(int timeout)
        {
            return Query("SecurityToken", "SELECT TokenId FROM SecurityToken", timeout).Rows.Cast<DataRow>().Select(r => (Guid)r[0]).ToArray();
        }
    }
}
