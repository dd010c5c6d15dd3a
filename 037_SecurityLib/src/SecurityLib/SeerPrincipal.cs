using System;
using System.Security.Principal;

using Seer.Internationalization;

namespace SecurityLib
{
    /// <summary>
    /// Contains authorization information.
    /// </summary>
    public class SeerPrincipal : IPrincipal
    {
        #region Data members

        private IPrincipalToken m_token;
        private IIdentity m_identity;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="SeerPrincipal"/> class.
        /// </summary>
        /// <param name="identity">The identity.</param>
        /// <param name="token">The token.</param>
        public SeerPrincipal(IIdentity identity, IPrincipalToken token)
        {
            m_identity = identity;
            m_token = token;
        }

        #endregion

        #region Identity

        /// <summary>
        /// Retrieves the identity object associated with the current principal.
        /// </summary>
        public IIdentity Identity
        {
            get { return m_identity; }
        }

        [Obsolete("Not implemented")]
        public bool IsInRole(string role)
        {
            throw new Exception("Role-based authorization is not implemented."); ;
        }

        #endregion

        #region Access

        /// <summary>
        /// Demands the right.
        /// </summary>
        /// <param name="resource">The resource.</param>
        /// <param name="right">The right.</param>
        /// <exception cref="System.UnauthorizedAccessException">Throws if the principal does not have the right.</exception>
        internal virtual void DemandRight(ISecureResource resource, SecurityRight right)
        {
            // The message names the identity, the right and the resource, so all three must be
            // non-null here.
            if (HasRight(resource, right) == false)
            {
                throw new UnauthorizedAccessException(string.Format(Translator.GetString(ResourceID.T_Global_AccessExceptionCannotPerform),
                     Identity.Name,
                     right.Name,
                     resource.ResourceType,
                     resource.Name));
            }
        }

        /// <summary>
        /// Determines whether the principal has the right on the resource.
        /// </summary>
        internal virtual bool HasRight(ISecureResource resource, SecurityRight right)
        {
            return m_token.HasRight(resource, right);
        }

        #endregion

        internal Guid TokenID
        {
            get { return m_token.TokenID; }
        }

        internal Guid PrincipalID
        {
            get { return m_token.PrincipalID; }
        }

        internal IPrincipalToken Token
        {
            get { return m_token; }
        }
    }
}
