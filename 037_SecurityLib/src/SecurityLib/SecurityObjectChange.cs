using System;
namespace SecurityLib
{
    /// <summary>
    /// Represents a single change description for a security object.
    /// </summary>
    public class SecurityObjectChange
    {
        /// <summary>
        /// The Id of the object that was changed.
        /// </summary>
        private Guid _securityObjId;

        /// <summary>
        /// The type fo the change.
        /// </summary>
        private SecurityObjectChangeType _changeType;

        /// <summary>
        /// Gets the Id for the object that was change.
        /// </summary>
        /// <value>The Id as a <see cref="System.Guid"/>.</value>
        public Guid SecurityObjectID
        {
            get { return _securityObjId; }
        }

        /// <summary>
        /// Gets or sets the change type.
        /// </summary>
        /// <value>The change type as a <see cref="SecurityObjectChangeType"/>.</value>
        public SecurityObjectChangeType Changes
        {
            get { return _changeType; }
            set { _changeType = value; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecurityObjectChange"/> class with
        /// a <see cref="ISecurityObject"/> and a change mask.
        /// </summary>
        /// <param name="securityObject">The security object that was changed.</param>
        /// <param name="changeType">Defines what was changed at the object level.</param>
        public SecurityObjectChange(ISecurityObject securityObject, SecurityObjectChangeType changeType)
        {
            _securityObjId = securityObject.SecurityId;
            _changeType = changeType;
        }

        /// <summary>
        /// Creates a simple <see cref="SecurityObjectChange"/> with not further description of what was change at the object level.
        /// </summary>
        /// <param name="securityObjectID">The ID of the security object that changed.</param>
        public SecurityObjectChange(Guid securityObjectID, SecurityObjectChangeType changeType)
        {
            _securityObjId = securityObjectID;
            _changeType = changeType;
        }
    }

    /// <summary>
    /// Represents a change to a security principal.
    /// </summary>
    public class PrincipalChange : SecurityObjectChange
    {
        /// <summary>
        /// The type of the change that was made to the object.
        /// </summary>
        private PrincipalChangeType _changeType;

        /// <summary>
        /// Gets or sets the change type.
        /// </summary>
        /// <value>The change type as a value from <see cref="PrincipalChangeType"/>.</value>
        public PrincipalChangeType PrincipalChanges
        {
            get { return _changeType; }
            set { _changeType = value; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PrincipalChange"/> class
        /// describing a <see cref="ISecurityPrincipal"/> change using a 
        /// <see cref="ISecurityObject"/>, <see cref="SecurityObjectChangeType"/>,
        /// and <see cref="PrincipalChangeType"/>.
        /// </summary>
        /// <param name="principal">The principal that was changed.</param>
        /// <param name="principalChanges">What changed.</param>
        public PrincipalChange(ISecurityObject principal, SecurityObjectChangeType changes, PrincipalChangeType principalChanges)
            : base(principal, changes)
        {
            _changeType = principalChanges;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PrincipalChange"/> class.
        /// </summary>
        /// <param name="principal">The <see cref="ISecurityObject"/> that was changed.</param>
        /// <param name="principalChanges">The <see cref="PrincipalChangeType"/> that defines what of the principal was changed.</param>
        public PrincipalChange(ISecurityObject principal, PrincipalChangeType principalChanges)
            : base(principal, SecurityObjectChangeType.None)
        {
            _changeType = principalChanges;
        }
    }
}
