// Seer base library (the maker's own, in no registry): data access of the user model on MariaDB (db/037_securitylib.sql).
using System;
using System.Data;
using System.Data.Common;
using MySqlConnector;
using Seer.BaseLibCS;

namespace Seer.DataAccess.UserModel.Server
{
    /// <summary>
    /// Loads the user model tables (users, groups, memberships, group nesting, settings, reports)
    /// into one DataSet and writes a changed set back inside one transaction. Both methods take the
    /// table names and selects from Tables. SaveData relies on that order: it deletes from the last
    /// table to the first, inserts and updates from the first to the last, and then runs a caller's
    /// action in the same transaction before the commit.
    /// </summary>
    public static class CUserManagerDAL
    {
        /// <summary>The tables of the user model, in the order that inserts need (deletes go backwards).</summary>
        private static readonly string[][] Tables =
        {
            new[] { "users", "SELECT id, SecurityId, LoginId, Descr, nm, PasswordHash, disabled, phone, email, XML, ActiveDirectoryID FROM users" },
            new[] { "UserGroup", "SELECT SecurityId, Name, Description, ActiveDirectoryID, ActiveDirectoryName, ShowHierarchy FROM UserGroup" },
            new[] { "UserToUserGroup", "SELECT UserID, GroupID FROM UserToUserGroup" },
            new[] { "UserGroupToUserGroup", "SELECT GroupID, ParentGroupID FROM UserGroupToUserGroup" },
            new[] { "Settings", "SELECT K, V FROM Settings" },
            new[] { "Reports", "SELECT Owner, Scheduled, Shared, Name FROM Reports" },
        };

        public static DataSet GetData(DbTransaction tx)
        {
            var ds = new DataSet();
            // Given a transaction, the tables are read on its connection, which stays open for the
            // caller. Otherwise a connection is opened here and disposed in the finally.
            var cn = tx != null ? (MySqlConnection)tx.Connection : DbUtils.Open();
            try
            {
                foreach (var t in Tables)
                {
                    var dt = new DataTable(t[0]);
                    new MySqlDataAdapter(new MySqlCommand(t[1], cn, (MySqlTransaction)tx)).Fill(dt);
                    ds.Tables.Add(dt);
                }
            }
            finally
            {
                if (tx == null) cn.Dispose();
            }
            // Groups are found by SecurityId.
            ds.Tables["UserGroup"].PrimaryKey = new[] { ds.Tables["UserGroup"].Columns["SecurityId"] };
            return ds;
        }

        /// <summary>Writes the changed rows of the data set and then runs saveMore (the claims) in the same transaction.</summary>
        public static void SaveData(DataSet changes, Action<DbConnection, DbTransaction> saveMore, bool federate)
        {
            using (var cn = DbUtils.Open())
            using (var tx = cn.BeginTransaction())
            {
                for (int pass = 0; pass < 2; pass++)
                {
                    // deletes first (children before parents), then inserts and updates (parents first)
                    var state = pass == 0 ? DataRowState.Deleted : DataRowState.Added | DataRowState.Modified;
                    for (int i = 0; i < Tables.Length; i++)
                    {
                        // With six tables, pass 0 visits index 5 (Reports) down to 0 (users), and
                        // pass 1 visits 0 up to 5.
                        var t = Tables[pass == 0 ? Tables.Length - 1 - i : i];
                        var table = changes.Tables[t[0]];
                        if (table == null) continue;
                        // Only rows in the current pass's state reach the adapter, so the deletes
                        // of all tables run before any insert. After Update the adapter accepts
                        // each row it wrote, so that row is not written again.
                        var rows = table.Select(null, null, state == DataRowState.Deleted ? DataViewRowState.Deleted : DataViewRowState.Added | DataViewRowState.ModifiedCurrent);
                        if (rows.Length == 0) continue;
                        using (var da = new MySqlDataAdapter(new MySqlCommand(t[1], cn, tx)))
                        using (var cb = new MySqlCommandBuilder(da) { ConflictOption = ConflictOption.OverwriteChanges })
                        {
                            // The builder's commands are fetched and given the transaction
                            // explicitly, as MySqlConnector requires for commands run on a
                            // connection with an active transaction.
                            da.InsertCommand = cb.GetInsertCommand();
                            da.UpdateCommand = cb.GetUpdateCommand();
                            da.DeleteCommand = cb.GetDeleteCommand();
                            da.InsertCommand.Transaction = da.UpdateCommand.Transaction = da.DeleteCommand.Transaction = tx;
                            da.Update(rows);
                        }
                    }
                }
                // saveMore runs on the same connection and transaction before Commit. If it or any
                // update throws, the transaction is disposed uncommitted and rolled back, so none
                // of the data set is kept.
                saveMore?.Invoke(cn, tx);
                tx.Commit();
            }
        }
    }
}
