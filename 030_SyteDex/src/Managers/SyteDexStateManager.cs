/*
 * Reports server, controller and door states to the host platform, both when asked and when they
 * change. GetStates builds a snapshot for the requested IDs from the configuration manager's
 * items. The event manager calls SetControllerState and SetDoorState after changing an item, and
 * each call pushes that item's State. UpdateServerState pushes the server state and, once
 * connected, asks for fresh controller, subcontroller and door state.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using SyteDex.Objects;
using SyteDex.Plugin;
using VideoOS.Platform.AccessControl.Elements;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Managers
{
    public class SyteDexStateManager : ACStateManager
    {
        #region Private fields
        private ISystem _system;
        #endregion //Private fields

        #region Constructor
        internal SyteDexStateManager(ISystem system)
        {
            _system = system;
        }

        #endregion //Constructor

        /// <summary>
        /// IDs that are unknown, or that belong to items that are neither controllers nor doors,
        /// are skipped. An exception partway through is logged and the states collected so far are
        /// still returned.
        /// </summary>
        public override IEnumerable<ACState> GetStates(IEnumerable<string> operationableInstanceIds)
        {
            Stopwatch sw = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "GetStates()");
            sw.Start();

            List<ACState> states = new List<ACState>();

            try
            {
                foreach (string iid in operationableInstanceIds)
                {
                    ACState tempState = null;
                    ConfigurationItem tempItem = null;
                    // The server is matched by ID before the item dictionary is searched. Its
                    // state is rebuilt from the connection state each time, with an empty
                    // connection message.
                    if (iid == _system.ConfigurationManager.ServerID)
                    {
                        ACStateType serverState = ServerItem.ConvertState(_system.ConfigurationManager.ServerItem.State);
                        tempState = new ACState(_system.ConfigurationManager.ServerItem.ID, new string[] { serverState.Id }, serverState.IconKey, new ACProperty[] { new ACProperty(VideoOS.Platform.AccessControl.TypeCategories.ACBuiltInStateProperties.ServerStatusConnectionMessage, "") });
                        states.Add(tempState);
                    }
                    else
                    {
                        _system.ConfigurationManager._configurationItems.TryGetValue(iid, out tempItem);
                        if (tempItem != null)
                        {
                            // Exact type checks mean subclasses of these item types give no state.
                            if (tempItem.GetType() == typeof(ControllerItem))
                            {
                                tempState = ((ControllerItem)tempItem).State;
                                states.Add(tempState);
                            }
                            else if ((tempItem.GetType() == typeof(DoorItem)))
                            {
                                tempState = ((DoorItem)tempItem).State;
                                states.Add(tempState);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(e);
            }
            sw.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "GetStates() - Elapsed Time : " + sw.ElapsedMilliseconds);
            return states;
        }

        internal void UpdateServerState()
        {
            Stopwatch sw = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "UpdateServerState()");
            sw.Start();
            try
            {
                ACStateType serverState = ServerItem.ConvertState(_system.ConfigurationManager.ServerItem.State);
                ACState tempState = new ACState(_system.ConfigurationManager.ServerItem.ID, new string[] { serverState.Id }, serverState.IconKey, new ACProperty[] { new ACProperty(VideoOS.Platform.AccessControl.TypeCategories.ACBuiltInStateProperties.ServerStatusConnectionMessage, "") });
                FireStatesChanged(new ACState[] { tempState });

                // The three state queries are sent only while connected, after the server state
                // has been pushed.
                if (_system.ConfigurationManager.ServerItem.State == Enums.ConnectionState.Connected)
                {
                    _system.CommandManager.ExecuteCommand("", "GetControllerState");
                    _system.CommandManager.ExecuteCommand("", "GetSubcontrollerState");
                    _system.CommandManager.ExecuteCommand("", "GetDoorState");
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(e);
            }
            sw.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "UpdateServerState() - Elapsed Time : " + sw.ElapsedMilliseconds);
        }

        internal void SetControllerState(ControllerItem controller)
        {
            // Sends the item's State property as it stands, so callers must update the item's
            // fields before calling.
            FireStatesChanged(new ACState[] { controller.State });
        }

        internal void SetDoorState(DoorItem door)
        {
            FireStatesChanged(new ACState[] { door.State });
        }
    }
}
