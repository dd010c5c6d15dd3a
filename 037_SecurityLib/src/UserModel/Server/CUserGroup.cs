using System.Data;

namespace UserModel.Server
{
    /// <summary>
    /// Server-side group type; all behaviour comes from CUserGroupBase.
    /// </summary>
    public class CUserGroup : CUserGroupBase
    {
        internal CUserGroup(DataRow row, CUserManager userManager) : base (row, userManager)
        {
            // do nothing
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public CUserGroup() : base()
        {
            // do nothing
        }
    }
}
