///////////////////////////////////////////////////////////////
// ResourceChange.cs
//
// Purpose: Define events that can be fired when we modify the
// resource tree.
//
///////////////////////////////////////////////////////////////

using System;

namespace SecurityLib.Events
{
	[Serializable]
	public class ResourceChange : SecurityObjectChange
	{
		ISecureResource m_resource;

		public ISecureResource Resource
		{
			get { return m_resource; }
		}

		public ResourceChange( ISecureResource resource, SecurityObjectChangeType changes )
			: base( resource, changes )
		{
			m_resource = resource;
		}

		// this should only be used for deleted resources
		public ResourceChange( Guid resourceID, SecurityObjectChangeType changes )
			: base( resourceID, changes )
		{
			m_resource = null;
		}
	}
}
