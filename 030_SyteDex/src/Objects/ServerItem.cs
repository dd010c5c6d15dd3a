/*
 * Root of the configuration tree: a server with no parent that holds controllers. It keeps its own
 * connection state and an ACServer element, and maps that state onto the platform's server state
 * constants.
 */
using SyteDex.Enums;
using System;
using VideoOS.Platform.AccessControl;
using VideoOS.Platform.AccessControl.Elements;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Objects
{
    internal class ServerItem : ConfigurationItem<Object, ControllerItem>
    {
        #region Properties
        internal VideoOS.Platform.AccessControl.Elements.ACServer Server { get; set; }
        /// <summary>
        /// Unlike the State properties of controllers and doors, this holds the plugin's own enum;
        /// ConvertState produces the platform value from it.
        /// </summary>
        internal SyteDex.Enums.ConnectionState State { get; set; }
        #endregion

        #region Constructors
        internal ServerItem(string id, string name) : base(id, name, null)
        {
            // A new server starts Disconnected until State is set.
            State = SyteDex.Enums.ConnectionState.Disconnected;
        }
        #endregion

        /// <summary>
        /// Maps each of the five connection states to its matching ConfigurationConstants value.
        /// Any other value, such as an integer cast to the enum, falls to the default branch. That
        /// branch reports the server as disconnected, the same result as Disconnected.
        /// </summary>
        internal static ACStateType ConvertState(SyteDex.Enums.ConnectionState state)
        {
            var accessControlState = default(ACStateType);
            switch (state)
            {
                case SyteDex.Enums.ConnectionState.Connected:
                    {
                        accessControlState = ConfigurationConstants.StateServerConnected;
                        break;
                    }
                case SyteDex.Enums.ConnectionState.Connecting:
                    {
                        accessControlState = ConfigurationConstants.StateServerConnecting;
                        break;
                    }
                case SyteDex.Enums.ConnectionState.Reconnecting:
                    {
                        accessControlState = ConfigurationConstants.StateServerReconnecting;
                        break;
                    }
                case SyteDex.Enums.ConnectionState.Disconnected:
                    {
                        accessControlState = ConfigurationConstants.StateServerDisconnected;
                        break;
                    }
                case SyteDex.Enums.ConnectionState.Disconnecting:
                    {
                        accessControlState = ConfigurationConstants.StateServerDisconnecting;
                        break;
                    }
                default:
                    {
                        accessControlState = ConfigurationConstants.StateServerDisconnected;
                        break;
                    }
            }
            return accessControlState;
        }
    }
}
