using System;
using System.Security.Principal;

namespace SecurityLib
{
    /// <summary>
    /// Represents the identity of a user in the Aira security model
    /// </summary>
    public sealed class SeerIdentity : IIdentity
    {
        #region IIdentity Members

        public string AuthenticationType
        {
            get { return m_sAuthenticationType; }
        }

        public bool IsAuthenticated
        {
            get { return true; }
        }

        public string Name
        {
            get { return m_sName; }
        }

        #endregion

        private string m_sName = string.Empty;
        private string m_sAuthenticationType = "Aira";

        /// <summary>
        /// Authentication modes other than Seer and AD give the type "Unknown".
        /// </summary>
        internal SeerIdentity(string sName, TAuthenticationMode authenticationMode)
        {
            m_sName = sName;

            switch (authenticationMode)
            {
                case TAuthenticationMode.Seer:
                    m_sAuthenticationType = "Seer";
                    break;
                case TAuthenticationMode.AD:
                    m_sAuthenticationType = "ActiveDirectory";
                    break;
                default:
                    m_sAuthenticationType = "Unknown";
                    break;
            }
        }

        internal SeerIdentity(WindowsIdentity identity)
            : this(identity.Name, TAuthenticationMode.AD)
        {
            // LastIndexOf returns -1 when there is no backslash, so the index is 0 and the whole
            // name is kept; "DOMAIN\bob" becomes "bob".
            int iDomainIndexEnd = m_sName.LastIndexOf('\\') + 1;
            if (iDomainIndexEnd >= 0)
            {
                m_sName = m_sName.Substring(iDomainIndexEnd, m_sName.Length - iDomainIndexEnd);
            }
        }

        /// <summary>
        /// <see cref="Object.Equals(object)"/>
        /// </summary>
        public override bool Equals(object obj)
        {
            SeerIdentity identity = obj as SeerIdentity;
            // Names compare case-insensitively, matching GetHashCode, which hashes the lower-cased
            // name so equal identities hash alike.
            return identity != null &&
                (identity.AuthenticationType == AuthenticationType
                && string.Equals(identity.Name, Name, StringComparison.InvariantCultureIgnoreCase)
                && identity.IsAuthenticated == IsAuthenticated);
        }

        /// <summary>
        /// Serves as a hash function for a particular type, suitable for use in hashing algorithms
        /// and data structures like a hash table. 
        /// </summary>
        /// <returns>A hash code for the current <see cref="SeerIdentity"/>.</returns>
        public override int GetHashCode()
        {
            return Name.ToLowerInvariant().GetHashCode();
        }
    }
}
