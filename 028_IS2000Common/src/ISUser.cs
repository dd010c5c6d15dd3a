/*
 * Holds one user's names, token, hot stamp, enabled flag and lists of credentials and access
 * levels. The Add methods append only values not already present and the Remove methods drop a
 * present value, so lists filled only through them carry no duplicates.
 */
using System.Collections.Generic;

namespace IS2000Common
{
    public class ISUser
    {
        private List<ISCredential> _credentials;
        private List<ushort> _accessLevels;

        /// <summary>
        /// Returns the live list, not a copy, so callers that add to it directly skip the duplicate
        /// check in AddAccessLevel.
        /// </summary>
        public List<ushort> AccessLevels
        {
            get { return _accessLevels; }
        }

        public List<ISCredential> Credentials
        {
            get { return _credentials; }
        }

        public bool UserEnabled
        {
            get;
            set;
        }

        public string FirstName
        {
            get;
            set;
        }

        public string Token
        {
            get;
            set;
        }

        public string LastName
        {
            get;
            set;
        }

        public string HotStamp
        {
            get;
            set;
        }
        public ISUser()
        {
            // Both lists and all strings start empty, never null, so callers can enumerate or
            // compare them right after construction.
            _credentials = new List<ISCredential>();
            _accessLevels = new List<ushort>();
            FirstName = string.Empty;
            LastName = string.Empty;
            Token = string.Empty;
            HotStamp = string.Empty;
        }

        public void AddAccessLevel(ushort level)
        {
            if (!_accessLevels.Contains(level))
            {
                _accessLevels.Add(level);
            }
        }
        
        public void RemoveAccessLevel(ushort level)
        {
            if (_accessLevels.Contains(level))
            {
                _accessLevels.Remove(level);
            }
        }

        /// <summary>
        /// Duplicate detection uses List.Contains, so it follows whatever Equals ISCredential
        /// defines, and reference equality if it defines none.
        /// </summary>
        public void AddCredential(ISCredential cred)
        {
            if (!_credentials.Contains(cred))
            {
                _credentials.Add(cred);
            }
        }

        public void RemoveCredential(ISCredential cred)
        {
            if (_credentials.Contains(cred))
            {
                _credentials.Remove(cred);
            }
        }
    }
}
