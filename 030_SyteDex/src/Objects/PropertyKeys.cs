/*
 * Key names for a connection's address, port, user and Pass settings; each value equals its member
 * name.
 */
using SyteDex.Plugin;

namespace SyteDex.Objects
{
    /// <summary>
    /// Keys of the connection properties
    /// </summary>
    internal static class PropertyKeys
    {
        #region Constants

        public const string Address     = "Address"; 
        public const string Port        = "Port"; 
        public const string User        = "User";       
        public const string Pass        = "Pass";
        #endregion
    }
}
