/*
 * Display names for hardware tree items; members share names with ItemTypeID, but only eight of
 * its kinds appear here and SubController's text adds a space.
 */
namespace SyteDex.Enums
{
    static class ItemTypeDescription
    {
        #region Constants

        internal const string Server = "Jalbelix Corporation Access Control System";
        internal const string Controller = "Controller";
        internal const string SubController = "Sub Controller";
        internal const string Door = "Door";
        internal const string AssaDoor = "Assa Door";
        internal const string AccessPoint = "AccessPoint";
        internal const string Reader = "Reader";
        internal const string REX = "REX";

        #endregion
    }
}
