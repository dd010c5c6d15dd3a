/*
 * Event whose arguments are a list of ResourceChange entries.
 */
using Seer.Events;

namespace SecurityLib.Events
{
	public class ResourceChangeEvent : Event< ResourceChangeEventArgs >
	{
		public ResourceChangeEvent()
		{
		}
	}
}
