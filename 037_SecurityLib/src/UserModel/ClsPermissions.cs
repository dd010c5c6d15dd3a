/*
 * Defines the fixed catalogues of security rights for users and for user groups. Each right is a
 * static, read-only instance that passes a numeric id, a group resource, a name resource and a
 * description resource to SecurityRight, along with a category string of "User" or "User Group".
 * User rights take ids 4000 to 4005 and group rights take 4100 to 4106, so no id is shared between
 * the two sets. The constructors are internal, so other assemblies can read these rights but
 * cannot create new ones.
 */
using Seer.Internationalization;
using SecurityLib;

namespace UserModel
{
  #region Right Collections

  /// <summary>
  /// Rights that apply to a single user object; every instance is tagged with the category "User".
  /// </summary>
  public class UserRight : SecurityRight
  {
    // DO NOT CHANGE THE VALUES HERE AFTER RELEASE
    internal UserRight( int iId, ResourceIDItem sResourceIdGroup, ResourceIDItem sResourceIdName, ResourceIDItem sResourceIdDescription )
      : base( iId, sResourceIdGroup, sResourceIdName, sResourceIdDescription, "User" )
    {
    }

    /// <summary>
    /// A new user right needs the next unused id in this block, such as 4006, so that it stays
    /// clear of the 4100 range used by group rights.
    /// </summary>
    public static readonly UserRight EditMembership = new UserRight( 4000, ResourceID.T_UserRightGroupConfiguration, ResourceID.T_6_3233_4000_1, ResourceID.T_6_3233_4000_2 );
    public static readonly UserRight EditSettings = new UserRight( 4001, ResourceID.T_UserRightGroupConfiguration, ResourceID.T_6_3233_4001_1, ResourceID.T_6_3233_4001_2 );
    public static readonly UserRight EditSecurity = new UserRight( 4002, ResourceID.T_UserRightGroupConfiguration, ResourceID.T_6_3233_4002_1, ResourceID.T_6_3233_4002_2 );

    /// <summary>
    /// ViewUser and TerminateSession are filed under the miscellaneous group resource, while the
    /// other user rights sit under configuration.
    /// </summary>
    public static readonly UserRight ViewUser = new UserRight( 4003, ResourceID.T_UserRightGroupMisc, ResourceID.T_6_3233_4003_1, ResourceID.T_6_3233_4003_2 );
    public static readonly UserRight DeleteUser = new UserRight( 4004, ResourceID.T_UserRightGroupConfiguration, ResourceID.T_6_3233_4004_1, ResourceID.T_6_3233_4004_2 );
    public static readonly UserRight TerminateSession = new UserRight( 4005, ResourceID.T_UserRightGroupMisc, ResourceID.T_6_3233_4005_1, ResourceID.T_6_3233_4005_2 );
  }

  public class UserGroupRight : SecurityRight
  {
    // DO NOT CHANGE THE VALUES HERE AFTER RELEASE
    internal UserGroupRight( int iId, ResourceIDItem sResourceIdGroup, ResourceIDItem sResourceIdName, ResourceIDItem sResourceIdDescription )
      : base( iId, sResourceIdGroup, sResourceIdName, sResourceIdDescription, "User Group" )
    {
    }

    public static readonly UserGroupRight ViewGroup = new UserGroupRight( 4100, ResourceID.T_UserGroupRightGroupMisc, ResourceID.T_6_3233_4100_1, ResourceID.T_6_3233_4100_2 );
    public static readonly UserGroupRight EditGroupProperties = new UserGroupRight( 4101, ResourceID.T_UserGroupRightGroupConfiguration, ResourceID.T_6_3233_4101_1, ResourceID.T_6_3233_4101_2 );
    public static readonly UserGroupRight AddMembersToGroup = new UserGroupRight( 4102, ResourceID.T_UserGroupRightGroupConfiguration, ResourceID.T_6_3233_4102_1, ResourceID.T_6_3233_4102_2 );
    public static readonly UserGroupRight RemoveMembersFromGroup = new UserGroupRight( 4103, ResourceID.T_UserGroupRightGroupConfiguration, ResourceID.T_6_3233_4103_1, ResourceID.T_6_3233_4103_2 );
    public static readonly UserGroupRight ChangeGroupSecurity = new UserGroupRight( 4104, ResourceID.T_UserGroupRightGroupConfiguration, ResourceID.T_6_3233_4104_1, ResourceID.T_6_3233_4104_2 );
    /// <summary>
    /// Shares its name with UserRight.EditMembership but is a distinct right, with id 4105 instead
    /// of 4000 and the "User Group" category.
    /// </summary>
    public static readonly UserGroupRight EditMembership = new UserGroupRight( 4105, ResourceID.T_UserGroupRightGroupConfiguration, ResourceID.T_6_3233_4105_1, ResourceID.T_6_3233_4105_2 );
    public static readonly UserGroupRight DeleteGroup = new UserGroupRight( 4106, ResourceID.T_UserGroupRightGroupConfiguration, ResourceID.T_6_3233_4106_1, ResourceID.T_6_3233_4106_2 );
  }

  #endregion //Right Collections

}
