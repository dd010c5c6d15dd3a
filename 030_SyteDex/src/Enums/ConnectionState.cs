using System.Linq;

namespace SyteDex.Enums
{
    /// <summary>
    /// Keeps track of the ConnectionState of the Software module in any given time.
    /// </summary>
    public enum ConnectionState
    {
        #region Constants

        /// <summary>
        /// Not connected to Server
        /// </summary>
        Disconnected,
        /// <summary>
        /// Try to disconnect from Server
        /// </summary>
        Disconnecting,
        /// <summary>
        /// Try to connect to Server
        /// </summary>
        Connecting,
        /// <summary>
        /// Connected to Server
        /// </summary>
        Connected,
        /// <summary>
        /// Try to reconnect to Server
        /// </summary>
        Reconnecting,
        /// <summary>
        /// Shutting down the software module
        /// </summary>
        Shutdown,
        /// <summary>
        /// Server not reachable; a reconnect reuses the existing client
        /// </summary>
        Offline
      
        #endregion
    }
   
}
