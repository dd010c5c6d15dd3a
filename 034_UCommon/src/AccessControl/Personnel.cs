using System;
using System.Collections.Generic;
using UCommon.AccessControl;

namespace UCommon.AccessControl
{
    public class Personnel
    {
        /// <summary>
        /// ID is a Unique key used internally to identify the user in the Users table 
        /// This is not used at all in the Controllers and end users do not need to know this value.
        /// </summary>
        public int ID { get; set; }
        /// <summary>
        /// first name of the user (required)
        /// </summary>
        public string FirstName { get; set; } = string.Empty;
        /// <summary>
        /// user token is a string passed from the client. Its primary use 
        /// is to sync the user with an external system external to WaveSync
        /// </summary>
        public string Token { get; set; } = string.Empty;
        /// <summary>
        /// last name of the user (required)
        /// </summary>
        public string LastName { get; set; } = string.Empty;
        /// <summary>
        /// Callsign is a character string by which the user is Identified in the 
        /// controller or by the operator. Typically this is the same as the Badge ID.
        /// </summary>
        public string HotStamp { get; set; } = string.Empty;
        /// <summary>
        /// Determines if the user will get access or not. If this flag is set to false 
        /// the user will be denied access even if all the access levels assigned to the 
        /// user are valid.
        /// </summary>
        public bool UserEnabled { get; set; } = true;
        /// <summary>
        /// Time the user was last modified or added 
        /// </summary>
        public DateTime ModifiedDate { get; set; } = DateTime.MinValue;

        /// <summary>
        /// Skips levels already held, so AccessLevels stays free of duplicates only while callers
        /// use this method. The list itself is exposed and can be changed directly.
        /// </summary>
        public void AddAccessLevel(UInt16 level)
        {
            if (!AccessLevels.Contains(level))
            {
                AccessLevels.Add(level);
            }
        }

        /// <summary>
        /// Removing a level that is not held does nothing.
        /// </summary>
        public void RemoveAccessLevel(UInt16 level)
        {
            if (AccessLevels.Contains(level))
            {
                AccessLevels.Remove(level);
            }
        }

        /// <summary>
        /// The duplicate check uses AccessCredential's equality, which is reference equality unless
        /// that type overrides Equals.
        /// </summary>
        public void AddCredential(AccessCredential cred)
        {
            if (!Credentials.Contains(cred))
            {
                Credentials.Add(cred);
            }
        }

        public void RemoveCredential(AccessCredential cred)
        {
            if (Credentials.Contains(cred))
            {
                Credentials.Remove(cred);
            }
        }

        /// <summary>
        /// Getter-only, so the lists are never replaced and references held by callers stay valid.
        /// </summary>
        public List<UInt16> AccessLevels { get; } = new List<UInt16>();
        public List<AccessCredential> Credentials { get; } = new List<AccessCredential>();

        /// <summary>
        /// These start as null, unlike the name and token fields, which start empty.
        /// </summary>
        public string PhotoName { get; set; }
        public string EmailAddress { get; set; }
        public string Address1 { get; set; }
        public string Title { get; set; }
        public string Company { get; set; }
    }
}
