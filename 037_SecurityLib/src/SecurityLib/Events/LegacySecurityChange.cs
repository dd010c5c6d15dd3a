using System;

namespace SecurityLib.Events
{
	/// <summary>
	/// Event fired by the server when legacy security personnel permissions are restored.
	/// </summary>
	[Serializable]
	public class LegacySecurityChange
	{
		Guid m_securityID;
		string m_xml;

		public Guid SecurityID
		{
			get
			{
				return m_securityID;
			}
		}

		public string XML
		{
			get
			{
				return m_xml;
			}
		}

		public LegacySecurityChange( Guid securityID, string xml )
		{
			m_securityID = securityID;
			m_xml = xml;
		}
	}
}
