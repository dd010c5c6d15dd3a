using System;
using System.Collections.Generic;


namespace SecurityLib
{
	/// <summary>
	/// A Seer Device, Sensor, General Object, or folder
	/// </summary>
	public interface ISecureResource : ISecurityObject
	{
		string ResourceType { get; }

		List< string > SupportedResourceRightTypes { get; }

		SecurityRight EditSecurityRight { get; }  // retained for backwards compatibility with 1.x security
	}
}
