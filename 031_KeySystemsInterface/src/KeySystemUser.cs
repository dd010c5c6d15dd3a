/*
 * Holds one user's identity, card data, PIN, access level, active flag and permitted key numbers
 * for a key system. The constructor sets PIN, FacilityCode, CardNumber and AccessLevel to -1,
 * MaxKeys to 0, both names to empty strings, KeyList to an empty list and IsActive to true; UserID
 * stays null.
 */
using System;
using System.Collections.Generic;

namespace KeySystemsInterface
{
    public class KeySystemUser
    {
        #region Properties
        public int PIN { get; set; }
        public int MaxKeys { get; set; }
        public int FacilityCode { get; set; }
        public int CardNumber { get; set; }
        public List<int> KeyList { get; set; }
        public string UserID { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public int AccessLevel { get; set; }
        public bool IsActive { get; set; }
        #endregion

        #region Constructor
        public KeySystemUser()
        {
            KeyList = new List<int>();
            PIN = -1;
            MaxKeys = 0;
            FacilityCode = -1;
            CardNumber = -1;
            FirstName = String.Empty;
            AccessLevel = -1;
            LastName = String.Empty;
            IsActive = true;
        }
        #endregion
    }
}
