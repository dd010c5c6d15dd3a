using System;
using System.Data;

namespace SecurityLib
{
	/// <summary>A security profile: a named set of claims, one of which is active (row of table SecurityProfile).</summary>
	[Serializable]
	public class SecurityProfile
	{
		public SecurityProfile(DataRow row)
		{
			ID = Convert.ToInt32(row["ID"]);
			Name = row["Name"].ToString();
		}

		public int ID { get; private set; }
		public string Name { get; private set; }

		public override string ToString()
		{
			return Name;
		}
	}

	/// <summary>Edits a copy of the profile table; Save hands it to the security manager.</summary>
	public class SecurityProfileSession
	{
		private readonly CSecurityManagerBase m_manager;

		public SecurityProfileSession(CSecurityManagerBase manager, DataTable profileTable)
		{
			m_manager = manager;
			ProfileTable = profileTable;
		}

		public DataTable ProfileTable { get; private set; }

		public void Save()
		{
			m_manager.SaveProfiles(ProfileTable);
		}
	}

	/// <summary>The token of the system user: one fixed token id, every right granted.</summary>
	[Serializable]
	public class SystemToken : IPrincipalToken
	{
		private static readonly Guid s_tokenId = new Guid("53797374-656d-546f-6b65-6e0000000000");
		private static readonly Guid s_principalId = new Guid("53797374-656d-0000-0000-000000000000");

		public SystemToken() : this(s_principalId, s_tokenId) { }

		public SystemToken(Guid principalId, Guid tokenId)
		{
			PrincipalID = principalId;
			TokenID = tokenId;
		}

		public Guid TokenID { get; private set; }
		public Guid PrincipalID { get; private set; }
		public SecurityClaim[] AllClaims { get { return new SecurityClaim[0]; } }

		public bool HasRight(ISecurityObject resource, SecurityRight right)
		{
			return true;
		}
	}
}
