namespace UserModel
{
	/// <summary>
	/// Enumeration of the types of user roles supported
	/// </summary>
	public enum UserRoles
	{
		System = 0,
		Administrator = 1,
		MonitoringStationUser = 2,
		LimitedUser = 3,
		UpgradedUser = 4,
	}
}
