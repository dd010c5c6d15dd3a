/*
 * Client-side group node built from a DataRow for a CUserManager, adding nothing to its base.
 */
using System.Data;
using SecurityLib;
using UserModel.Server;

namespace UserModel.Client
{
    public class CUserGroup : CUserGroupBase
    {
        #region Constructors

        internal CUserGroup(DataRow row, CUserManager userManager) : base(row, userManager)
        {
        }
        #endregion
    }
}
