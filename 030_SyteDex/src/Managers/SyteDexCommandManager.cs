using SyteDex.Objects;
using SyteDex.Plugin;
using System;
using System.Linq;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Managers
{
    public class SyteDexCommandManager : ACCommandManager
    {
        /// <summary>
        /// Held as the interface, though the constructor only accepts SyteDexSystem. This is
        /// what makes the cast in RetrieveEvents hold.
        /// </summary>
        private ISystem _system;

        //######################################################################
        internal SyteDexCommandManager(SyteDexSystem system)
        {
            _system = system;
        }

        #region - ACC Event Implementations -
        //######################################################################
        public override ACCommandResult ExecuteCommand(string operationableInstanceId, string commandTypeId)
        {
            // Identifies this request in the log and inside the queued message, so debug and
            // performance lines can be tied to one command.
            Guid requestID = Guid.NewGuid();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, string.Format("ExecuteCommand() - {0} - {1}", requestID.ToString(), commandTypeId));
            var swatch = new System.Diagnostics.Stopwatch();
            swatch.Start();

            //The default response is false and returns a failure message
            ACCommandResult result = new ACCommandResult(false, "Item not found");

            string serverCommand = string.Empty;
            try
            {
                switch (commandTypeId)
                {

                    #region RC000
                    // Request the controller state
                    case "GetControllerState":
                        // Every message is pipe-delimited and ends with a NUL character. Fields
                        // are code, time, target, target type, user, then request ID, e.g.
                        // "RC000|<now>|<id>|ACM|admin|<guid>\0".
                        serverCommand = string.Format("RC000|{0}|{1}|ACM|{2}|{3}\0", DateTime.Now, operationableInstanceId, "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC001
                    // Request the subcontroller state
                    case "GetSubcontrollerState":
                        serverCommand = string.Format("RC001|{0}|{1}|ACM|{2}|{3}\0", DateTime.Now, operationableInstanceId, "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC002
                    // Request Door State
                    case "GetDoorState":
                        serverCommand = string.Format("RC002|{0}|{1}|ACM|{2}|{3}\0", DateTime.Now, operationableInstanceId, "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC003
                    // Request Device state
                    case "GetDeviceState":
                        serverCommand = string.Format("RC003|{0}|{1}|ACM|{2}|{3}\0", DateTime.Now, operationableInstanceId, "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC008
                    // RECEIVED - Activate Panic Mode.  Sent to a door controller, this command puts the door in panic mode.  This means that access is automatically granted to every credential presented to this reader.  To deactivate Panic Mode, use the corresponding command.
                    case "PanicModeOn":
                        // Door commands go to the reader found under the door, not to the door ID
                        // itself, so the door must have a reader child in the configuration.
                        serverCommand = string.Format("RC008|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC009
                    // RECEIVED - Deactivate Panic Mode.  Sent to a door controller, this command cancels Panic Mode on a door.  To activate panic mode, use the corresponding command.
                    case "PanicModeOff":
                        serverCommand = string.Format("RC009|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC010
                    // RECEIVED - Unlock Door.  Sent to a door controller, this command instructs the controller to unlock the door.  The door will remain unlocked until a Lock Door command is issued.
                    case "UnlockDoor":
                        serverCommand = string.Format("RC010|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC011
                    // RECEIVED - Lock Door.  Sent to a door controller, this command instructs the controller to lock the door.  The door will remain locked until an Unlock Door command is issued.
                    case "LockDoor":
                        serverCommand = string.Format("RC011|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC012
                    // RECEIVED - Momentary Unlock Door.  Sent to a door controller, this command instructs the controller to unlock the door for the amount of time configured in the door Strike Time setting, after which the door will relock.
                    case "MomentaryUnlock":
                        serverCommand = string.Format("RC012|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC013
                    // RECEIVED - Disable Reader.  Turns external mode off and put the reader in a Disabled mode which does not grant access to anyone.
                    case "DisableReader":
                        serverCommand = string.Format("RC013|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC014
                    // RECEIVED - Card Only Mode.  Grants access to any credential with a good HID checksum.  Good for testing readers.
                    case "CardOnly":
                        serverCommand = string.Format("RC014|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC015
                    // RECEIVED - Card And PIN Mode.  Grants access to any credential that contains both a good HID checksum and a valid PIN.
                    case "CardAndPIN":
                        serverCommand = string.Format("RC015|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC016
                    // RECEIVED - Card OR PIN Mode.  If a PIN number is entered without a card, access will be granted to any 5 digit entry.  If a card only is presented, only those with a good HID checksum will be granted access.
                    case "CardOrPIN":
                        serverCommand = string.Format("RC016|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC017
                    // RECEIVED - PIN Only Mode.  Grants access to any credential with a valid PIN number..
                    case "PINOnly":
                        serverCommand = string.Format("RC017|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region RC018
                    // RECEIVED - Facility Code Only Mode.  Grants access to any credential that contains a good HID checksum and a valid Facility Code.
                    case "FacilityCodeOnly":
                        serverCommand = string.Format("RC018|{0}|{1}|DOOR|{2}|{3}\0", DateTime.Now, GenerateReaderAddress(operationableInstanceId), "admin", requestID.ToString());
                        break;
                    #endregion

                    #region newly added

                    #region  RC020
                    case "GetUserInfo":
                        // Here the operationable ID is not the target. It travels as an extra
                        // field after the user, and the target is the server ID.
                        serverCommand = string.Format("RC020|{0}|{1}|System|{2}|{3}|{4}\0", DateTime.Now, _system.ConfigurationManager.ServerID, "admin", operationableInstanceId, requestID.ToString());
                        break;
                    #endregion
                    #region  RC022
                    case "PopulateCredentialCache":
                        serverCommand = string.Format("RC022|{0}|{1}|System|{2}|{3}\0", DateTime.Now, _system.ConfigurationManager.ServerID, "admin", requestID.ToString());
                        break;
                    #endregion
                    
                    #region  RC600
                    case "IdentifyServer":
                        serverCommand = string.Format("RC600|{0}|{1}|System|{2}|{3}\0", DateTime.Now, _system.ConfigurationManager.ServerID, "admin", requestID.ToString());
                        break;
                    #endregion
                    #region  RC601
                    case "RetrieveEvents":
                        // Sends the last event ID the system holds, so the server can return
                        // events after that point. The cast means _system must be an
                        // SyteDexSystem here, or the catch turns this into a failure
                        // result.
                        serverCommand = string.Format("RC601|{0}|{1}|System|{2}|{3}|{4}\0", DateTime.Now, _system.ConfigurationManager.ServerID, "admin", ((SyteDexSystem)_system).LastEventID, requestID.ToString());
                        break;
                    #endregion
                    #endregion
                    // An unrecognised command leaves serverCommand as string.Empty, and that empty
                    // string still reaches QueueCommand below.
                    default:
                        break;
                }

                // Only the queueing is checked here, not delivery. The result is true as soon as
                // the text is queued, and the server's reply is matched later by requestID.
                _system.ConnectionManager.QueueCommand(serverCommand);
                result = new ACCommandResult(true);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            // Timing covers building and queueing, and is logged whether or not an exception
            // occurred.
            swatch.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "ExecuteCommand() - Elapsed Time : " + swatch.ElapsedMilliseconds.ToString());

            return result;
        }
        //######################################################################
        /// <summary>
        /// Send event ACK as outlined in the UNIVERSAL PROTOCOL SPECIFICATION
        /// </summary>
        /// <param name="eventID"></param>
        internal void SendEventAck(string eventID)
        {
            // Unlike the RC messages, the ACK writes its timestamp in the fixed "MMM dd, yyyy
            // HH:mm:ss:fff" pattern and ends with an empty field before the NUL.
            string serverCommand = string.Format("ACKEVENT|{0}|{1}|{2}|\0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), _system.ConfigurationManager.ServerID, eventID);
            _system.ConnectionManager.QueueCommand(serverCommand);
        }
        //######################################################################
        private string GenerateReaderAddress(string address)
        {
            // Picks the first configuration item whose parent is the given door and whose ID
            // contains "R"; if several match, the dictionary's enumeration order decides which one
            // wins.
            var item = _system.ConfigurationManager._configurationItems.Values.FirstOrDefault(z => z.Parent == address && z.ID.Contains("R"));
            if (item != null)
            {
                return item.ID;
            }
            // With no matching item the address field is empty, so the door command is still built
            // and queued, just with nothing between its pipes.
            return string.Empty;
        }
        #endregion

    }
}
