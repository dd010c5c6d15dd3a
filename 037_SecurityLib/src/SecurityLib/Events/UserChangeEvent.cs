/*
 * Event whose arguments are a list of UserChange entries.
 */
using Seer.Events;

namespace SecurityLib.Events
{
	public class UserChangeEvent : Event<UserChangeEventArgs>
	{
		public UserChangeEvent()
		{
		}
	}
}
