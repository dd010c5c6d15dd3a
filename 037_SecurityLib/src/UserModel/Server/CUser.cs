using System.Data;

namespace UserModel.Server
{
    /// <summary>
    /// Server-side user type; all behaviour comes from CUserBase.
    /// </summary>
    public class CUser : CUserBase
    {
        internal CUser(DataRow row, CUserManager userManager)
            : base(row, userManager)
        {
            // do nothing
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public CUser() : base()
        {
            // do nothing
        }
    }
}
