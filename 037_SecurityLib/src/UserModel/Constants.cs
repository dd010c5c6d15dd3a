/*
 * Resource type strings for users and user groups; "User" matches what CUserModelBase.ResourceType
 * returns.
 */
namespace UserModel
{
  public class Constants
  {
    public const string RESOURCE_TYPE = "User";
    public const string RESOURCE_GROUP_TYPE = "User Group";
  }
}
