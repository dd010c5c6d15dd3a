using Seer.Events;

namespace SecurityLib.Events
{
	/// <summary>
	/// Raised when "legacy security" data (sec_personnel, sec_accounts, sec_positions) is modified.  This
	/// is used to trigger a re-sync of the "path permissions."
	/// </summary>
	public class LegacySecurityChangeEvent : Event< LegacySecurityChangeEventArgs >
	{
		public LegacySecurityChangeEvent()
		{
		}
	}
}
