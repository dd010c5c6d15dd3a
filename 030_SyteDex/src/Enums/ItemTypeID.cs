/*
 * Identifiers for the kinds of node in the hardware tree, from server down to inputs and outputs.
 * Five door variants besides Door have values containing spaces, and AssaDoor's value equals the
 * display text of ItemTypeDescription.AssaDoor; all fifteen values are distinct.
 */
namespace SyteDex.Enums
{    /// <summary>
    /// Constants to be used while building server's HW tree
    /// </summary>
    internal static class ItemTypeID
    {
        #region Constants

        internal const string   Server      = "Server";
        internal const string   Controller  = "Controller";        
        internal const string   SubController = "SubController";        
        internal const string   Door        = "Door";
        internal const string   AxisDoor    = "Axis Door";
        internal const string   DorveviaDoor = "Dorvevia Door";
        internal const string   HIDDoor = "HID Door";
        internal const string   AzureDoor = "Azure Door";
        internal const string   AssaDoor = "Assa Door";
        internal const string   AccessPoint = "AccessPoint";
        internal const string   Reader      = "Reader";
        internal const string   REX         = "REX";
        internal const string   Input       = "Input";
        internal const string   Programmable       = "Programmable";
        internal const string   Output      = "Output";

        #endregion
    }
}
