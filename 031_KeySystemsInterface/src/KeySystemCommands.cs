/*
 * Names three user operations: get, add or modify, and remove.
 */
namespace KeySystemsInterface
{
    enum KeySystemCommands
    {
        GetUser,
        AddOrModifyUser,
        RemoveUser
    }
}
