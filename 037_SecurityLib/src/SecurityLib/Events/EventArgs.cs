using System.Collections.Generic;


namespace SecurityLib.Events
{
	/// <summary>
	/// Base class for security object changed event args.
	/// </summary>
	public class SecurityObjectChangeEventArgs<T> : System.Collections.Generic.IEnumerable< T >
	{
		private System.Collections.Generic.List<T> _changeList;

		public SecurityObjectChangeEventArgs()
		{
			_changeList = new System.Collections.Generic.List<T>();
		}

		public void AddChange( T change )
		{
			_changeList.Add( change );
		}

		#region IEnumerable<T> Members

		System.Collections.Generic.IEnumerator<T> System.Collections.Generic.IEnumerable<T>.GetEnumerator()
		{
			return _changeList.GetEnumerator();
		}

		#endregion

		#region IEnumerable Members

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return ( (System.Collections.Generic.IEnumerable<T>)this ).GetEnumerator();
		}

		#endregion
	}


	/// <summary>
	/// Resource changed event args.
	/// </summary>
	public class ResourceChangeEventArgs : SecurityObjectChangeEventArgs<SecurityLib.Events.ResourceChange>
	{
		public ResourceChangeEventArgs()
		{
		}
	}

	/// <summary>
	/// User (Account/Group/Personnel) changed event args.
	/// </summary>
	public class UserChangeEventArgs : SecurityObjectChangeEventArgs<SecurityLib.Events.UserChange>
	{
		public UserChangeEventArgs() : base()
		{
		}
	}

	/// <summary>
	/// Legacy security change event args.
	/// </summary>
	public class LegacySecurityChangeEventArgs : SecurityObjectChangeEventArgs<SecurityLib.Events.LegacySecurityChange>
	{
		public LegacySecurityChangeEventArgs()
		{
		}
	}
}
