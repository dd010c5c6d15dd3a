using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace SecurityLib
{
	/// <summary>
	/// Grants a principal a permission on a resource through a right. The XML form carries only
	/// principal, resource, right ID and permission, so ClaimID and IsEditable are not written.
	/// </summary>
	[Serializable()]
	public class SecurityClaim : IXmlSerializable
	{
		/// <summary>Local Security Right object (for writing)</summary>
		private SecurityRight m_right;
		/// <summary>Local for Claim ID (using default)</summary>
		private int m_iClaimID = -1;
		/// <summary>Local for Principal ID (using default)</summary>
		private Guid m_principalID = Guid.Empty;
		/// <summary>Local for Resource ID (using default)</summary>
		private Guid m_resourceId = Guid.Empty;
		/// <summary>Local for Permission (using default)</summary>
		private Permission m_permission = Permission.Unspecified;
		/// <summary>Local for whether the claim is editable</summary>
		private bool m_isEditable = true;
		
		/// <summary>
		/// Default constructor for serialization purposes
		/// </summary>
		internal SecurityClaim()
		{
		}

		/// <summary>
		/// ClaimID is stored as given; the constructors that take no ID leave it at -1.
		/// </summary>
		public SecurityClaim(int iClaimID, Guid principalID, Guid resourceID, SecurityRight right, Permission permission, bool isEditable)
		{
			this.m_iClaimID = iClaimID;
			m_principalID = principalID;
			m_resourceId = resourceID;
			m_right = right;
			m_permission = permission;
			m_isEditable = isEditable;
		}

		/// <summary>
		/// Copy constructor
		/// </summary>
		internal SecurityClaim(SecurityClaim otherClaim)
		{
			m_iClaimID = otherClaim.ClaimID;
			m_principalID = otherClaim.PrincipalID;
			m_resourceId = otherClaim.ResourceID;
			m_right = otherClaim.Right;
			m_permission = otherClaim.Permission;
			m_isEditable = otherClaim.IsEditable;
		}

		/// <summary>
		/// Constructs a new claim that keeps the default claim ID
		/// </summary>
		internal SecurityClaim(Guid principalID, Guid resourceID, SecurityRight right, Permission permission, bool isEditable)
		{
			m_principalID = principalID;
			m_resourceId = resourceID;
			m_right = right;
			m_permission = permission;
			m_isEditable = isEditable;
		}

		/// <summary>
		/// Get only property for ClaimID
		/// </summary>
		internal int ClaimID
		{
			get
			{
				return m_iClaimID;
			}
		}

		/// <summary>
		/// Get only propert for Principal ID
		/// </summary>
		public Guid PrincipalID
		{
			get
			{
				return m_principalID;
			}
		}

		/// <summary>
		/// Get only property for Resource ID
		/// </summary>
		public Guid ResourceID
		{
			get
			{
				return m_resourceId;
			}
		}

		/// <summary>
		/// Get only property for Security Right
		/// </summary>
		public SecurityRight Right
		{
			get
			{
				return m_right;
			}
		}

		/// <summary>
		/// Get only property for Permission
		/// </summary>
		public Permission Permission
		{
			get
			{
				return m_permission;
			}
		}

		public bool IsEditable
		{
			get { return m_isEditable; }
		}

		XmlSchema IXmlSerializable.GetSchema()
		{
			return null;
		}

		/// <summary>
		/// Only XML content is applied here. ClaimID, IsEditable and Right keep whatever this
		/// instance already held, so Right must be resolved separately, as the comment below notes.
		/// </summary>
		void IXmlSerializable.ReadXml(XmlReader reader)
		{
			XmlDocument doc=new XmlDocument();
			reader.MoveToElement();
			doc.Load(reader);
			XmlNode nodPrincipal=doc.SelectSingleNode("/SecurityClaim/PrincipalID");
			string sPrincipalID=nodPrincipal.InnerText;
			this.m_principalID=new Guid(sPrincipalID);
			XmlNode nodResource=doc.SelectSingleNode("/SecurityClaim/ResourceID");
			string sResourceID=nodResource.InnerText;
			this.m_resourceId=new Guid(sResourceID);
			XmlNode nodRight=doc.SelectSingleNode("/SecurityClaim/RightID");
			string sRightID=nodRight.InnerText;// Cannot directly set security right because need a security right manager to find the right
			XmlNode nodPermission=doc.SelectSingleNode("/SecurityClaim/Permission");
			string sPermission=nodPermission.InnerText;
			m_permission=(Permission)Enum.Parse(typeof(Permission),sPermission);
		}

		/// <summary>
		/// Writes a SecurityClaim root with PrincipalID, ResourceID, RightID and Permission in that
		/// order. Right must be non-null, since its ID is written.
		/// </summary>
		void IXmlSerializable.WriteXml(XmlWriter writer)
		{
			XmlDocument doc=new XmlDocument();
			XmlNode rootNode=doc.CreateNode(XmlNodeType.Element, "SecurityClaim", null);
			doc.AppendChild(rootNode);
			XmlNode nodPrincipal=doc.CreateNode(XmlNodeType.Element, "PrincipalID", null);
			((XmlElement)nodPrincipal).InnerText=m_principalID.ToString();
			rootNode.AppendChild(nodPrincipal);
			XmlNode nodResource=doc.CreateNode(XmlNodeType.Element, "ResourceID", null);
			((XmlElement)nodResource).InnerText=m_resourceId.ToString();
			rootNode.AppendChild(nodResource);
			XmlNode nodRight=doc.CreateNode(XmlNodeType.Element, "RightID", null);
			((XmlElement)nodRight).InnerText=m_right.ID.ToString();
			rootNode.AppendChild(nodRight);
			XmlNode nodPermission=doc.CreateNode(XmlNodeType.Element, "Permission", null);
			((XmlElement)nodPermission).InnerText=m_permission.ToString();
			rootNode.AppendChild(nodPermission);
			// WriteContentTo writes the document's children, which is the root element with its
			// children, into the caller's writer.
			doc.WriteContentTo(writer);
		}

		/// <summary>
		/// Replaces Right with the instance the manager returns for the same ID. The current Right
		/// must be non-null because its ID is the lookup key.
		/// </summary>
		internal void FixRight(CSecurityManagerBase securityManager)
		{
			this.m_right = securityManager.GetRight(m_right.ID);
		}
	}

	/// <summary>
	/// Claim built for editing permissions and always editable. The constructor without an ID takes
	/// the next value from a shared static counter that starts at -1 and counts down: -1, then -2,
	/// then -3.
	/// </summary>
	internal class ModifiedSecurityClaim : SecurityClaim
	{
		/// <summary>Local shared variable to use for ClaimID (avoids local use limitation)</summary>
		private static int s_iClaimID = -1;

		/// <summary>
		/// Constructs a new claim with the claim ID and principal to give claim to, resource to claim and permission
		/// Note that this constructor can be used for permission clearing or claiming
		/// </summary>
		internal ModifiedSecurityClaim(int iClaimID, Guid principalID, Guid resourceID, SecurityRight right, Permission permission)
            : base(iClaimID, principalID, resourceID, right, permission, true)
		{
		}
        
        /// <summary>
		/// Constructs a new claim with the principal to give claim to, resource to claim and permission
		/// Note that this constructor can be used for permission clearing or claiming
		/// </summary>
		internal ModifiedSecurityClaim(Guid principalID, Guid resourceID, SecurityRight right, Permission permission)
			: base(s_iClaimID--, principalID, resourceID, right, permission, true) // decrement to generate new, unique ClaimID.
		{
		}

		/// <summary>
		/// Returns a plain claim copied from this claim that can then be used
		/// for saving permissions.
		/// </summary>
		public SecurityClaim SaveClaim()
		{
            // Returns a plain SecurityClaim with the same values, so the result no longer has the
            // ModifiedSecurityClaim type. Right is the same reference, not a new object.
            SecurityClaim claim = new SecurityClaim(
                ClaimID, PrincipalID, ResourceID, Right, Permission, IsEditable);
            return claim;
		}
	}
}
