/*
 * Client-side user node built from a DataRow; it exposes the base's XML field as AdditionalData.
 */
using System.Data;
using SecurityLib;
using UserModel.Server;

namespace UserModel.Client
{
    public class CUser : CUserBase
    {
        internal CUser(DataRow row, CUserManager userManager) : base(row, userManager)
        { }

        public string AdditionalData
        {
            get { return XML; }
            set { XML = value; }
        }
    }
}
