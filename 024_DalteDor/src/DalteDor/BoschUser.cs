/*
 * Holds one panel user as settable values: IDs, passcode, name, card data and authority levels
 * keyed by byte. A new user starts with empty strings, an empty authority map and
 * UserPrimaryLanguage set to true.
 */
using System.Collections.Generic;

namespace DalteDor
{
    public class BoschUser
    {
        #region Properties

        public ushort UserID { get; set; }
        public ushort GroupID { get; set; }
        public string Passcode { get; set; }
        public string Username { get; set; }

        /// <summary>
        /// The constructor creates this map empty, so callers can add entries at once, although the
        /// setter still allows it to be replaced with null.
        /// </summary>
        public Dictionary<byte, byte> AuthorityLevels { get; set; }
        public bool UserPrimaryLanguage { get; set; }
        public bool Supervised { get; set; }
        public byte CardType { get; set; }
        public ushort FacilityCode { get; set; }
        public uint CardNumber { get; set; }
        
        #endregion

        /// <summary>
        /// CardType is not assigned here and starts at 0 through the C# default.
        /// </summary>
        public BoschUser()
        {
            this.UserID = 0;
            this.GroupID = 0;
            this.Passcode = string.Empty;
            this.Username = string.Empty;
            this.AuthorityLevels = new Dictionary<byte, byte>();
            this.UserPrimaryLanguage = true;
            this.Supervised = false;
            this.FacilityCode = 0;
            this.CardNumber = 0;
        }
    }
}
