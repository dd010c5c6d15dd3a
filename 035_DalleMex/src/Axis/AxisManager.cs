/*
 * Keeps the registered Axis controllers in the inherited _controllers table and turns
 * access-control and hardware requests into UCommand objects handed to the inherited QueueCommand.
 * AddController builds an A16xController or A12xController from a parameter dictionary, subscribes
 * to its events and registers it, and RemoveController disconnects it and drops it. After Start,
 * two self-rescheduling one-shot timers run. CommandWatcher drains _commandQueue into each
 * controller's own queue and then starts a pool task per controller to process those queues, while
 * ControllerTimeWatcher asks each controller for its system time. The queuing methods catch and
 * log exceptions instead of throwing, and a certificate callback registered by the constructor
 * lets HTTPS requests to registered controller hosts pass despite certificate errors.
 */
using Chilkat;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;

namespace DalleMex.Axis
{
    internal class AxisManager : UBaseManager, IAccessManager
    {
        /// <summary>
        /// Shared instance created by the static initializer; the constructor is protected, so
        /// callers reach the manager through this property, which can also be replaced.
        /// </summary>
        public static AxisManager Instance { get; set; } = new AxisManager();

        public static int MaxRequestWaitTime { get; set; } = 3;

        /// <summary>
        /// Callback and one-shot timer for the controller clock poll; both are created in Start,
        /// and ControllerTimeWatcher re-arms the timer at the end of each run.
        /// </summary>
        protected TimerCallback _getControllerTimeCallback;
        protected Timer _getControllerTimeTimer;

        protected AxisManager() {
            // The handler is appended to the static ServicePointManager callback, so it judges
            // certificates for every HttpWebRequest in the process, not only for those of this
            // manager.
            ServicePointManager.ServerCertificateValidationCallback += (sender, cert, chain, sslPolicyErrors) => {
                // Certificates without policy errors are accepted unchanged, which keeps normal
                // validation for every other host.
                if (sslPolicyErrors == SslPolicyErrors.None)
                    return true;

                // Only an HttpWebRequest sender has a RequestUri to compare, so any other sender
                // whose certificate has a policy error is rejected.
                var tSender = sender as HttpWebRequest;
                if (tSender == null)
                    return false;

                // A failing certificate is accepted only when the request host equals the Address
                // of a controller that is currently in _controllers, checked at validation time. A
                // controller added later is covered as soon as it is registered, and a removed one
                // no longer is. The comparison is an exact ordinal string match, so a request made
                // by host name to a controller registered by IP is rejected.
                if (_controllers.Values.Any(z => z.Address.Equals(tSender.RequestUri.Host)))
                    return true;

                return false; // do not simplify
            };
        }

        /// <summary>
        /// Adds an Axis Controller instance to the AxisManager. Multiple controllers may have the same IP address, separated by port number.
        /// </summary>
        /// <param name="ipAddress">IP address of the Axis Controller</param>
        /// <param name="port">Port of the controller. If port is 0, then the standard port 80 is assumed.</param>
        /// <param name="controllerID">ControllerID to be added to the driver.</param>
        /// <returns>True if the controller instance was  successfully created, returns false otherwise.</returns>
        public override bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, object> parameters)
        {
            // Stays false when the id is already registered or when any step below throws; an
            // existing controller with the same id is never replaced.
            bool retVal = false;

            try
            {
                if (!_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = null;
                    // parameters must hold "controllerType" as a boxed UnityPanelType; a missing
                    // key or a different boxed type throws, the error is logged and nothing is
                    // registered. IS2100 maps to A16xController and IS2200 to A12xController.
                    switch (((UnityPanelType)parameters["controllerType"]))
                    {
                        case UnityPanelType.IS2100:
                            controller = new A16xController(UBaseService.DriverId, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.IS2200:
                            controller = new A12xController(UBaseService.DriverId, controllerID, ipAddress, port);
                            break;
                        default:
                            break;
                    }
                    //Get the controllers SSL
                    var useSsl = parameters.ContainsKey("useSsl") ? (bool)parameters["useSsl"] : false;
                    //Get the controllers password
                    var password = parameters.ContainsKey("password") ? (string)parameters["password"] : string.Empty;
                    // Optional settings fall back to defaults when their key is absent: no SSL, an
                    // empty password, user "root", no last event and UseUniversal off. A key that
                    // is present but holds the wrong boxed type throws and is caught below.
                    var username = parameters.ContainsKey("username") ? (string)parameters["username"] : "root";
                    var lastEvent = parameters.ContainsKey("LastReceivedEvent") ? (string)parameters["LastReceivedEvent"] : null;
                    var useUniversal = parameters.ContainsKey("UseUniversal") ? (bool)parameters["UseUniversal"] : false;
                    controller.UseSsl = useSsl;
                    controller.Username = username;
                    controller.AdminPassword = password;

                    // LastReceivedEvent must match UConstants.UTC_DATE_FORMAT_STRING exactly,
                    // parsed with the invariant culture so the host locale has no effect; a
                    // mismatch makes ParseExact throw, and since registration comes later the
                    // controller is then not added.
                    if (!string.IsNullOrEmpty(lastEvent))
                    {
                        Logger.Info($"Controller {controller.ControllerID} -  Retrieved LastReceivedEvent from Database {lastEvent}");
                        // Convert back to DateTime right now
                        controller.LastRetrievedEvent = DateTime.ParseExact(lastEvent, UConstants.UTC_DATE_FORMAT_STRING, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
                    }

                    // The handlers are attached before the controller enters _controllers, so the
                    // manager is already subscribed by the time the controller can be reached
                    // through the table.
                    controller.EventAvailable += HandleControllerEvent;
                    controller.DebugMessageAvailable += HandleDebugEvent;
                    controller.UseUniversal = useUniversal;

                    // Registration is the last step: an exception anywhere above leaves
                    // _controllers unchanged, and true is returned only after Add succeeds.
                    _controllers.Add(controllerID, controller);
                    Logger.Info($"Added Controller [{controllerID}] @ [{controller.Address}]");
                    retVal = true;
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }

            return retVal;
        }

        public override void Start()
        {
            // Unlocks the Chilkat component with the configured unlock string; the result is only
            // logged, so startup continues even if unlocking fails.
            Http http = new Http();
            var res = http.UnlockComponent("CHILKAT_UNLOCK_CODE");
            Logger.Info($"Chilkat unlocked : {res}");
            Logger.Info("AxisDriver - Starting AxisManager...");
            running = true;
            _commandWatcherCallback = new TimerCallback(CommandWatcher);
            // Both timers are one-shot (period Infinite) and first fire after TIMER_START_DELAY.
            // Each callback re-arms its own timer in finally, so a slow run is never overlapped by
            // the next run of the same timer, and each gap is measured from the end of a run.
            _commandWatcherTimer = new Timer(_commandWatcherCallback, null, TIMER_START_DELAY, Timeout.Infinite);
            _getControllerTimeCallback = new TimerCallback(ControllerTimeWatcher);
            _getControllerTimeTimer = new Timer(_getControllerTimeCallback, null, TIMER_START_DELAY, Timeout.Infinite);
        }

        public override void Stop()
        {
            base.Stop();
        }

        /// <summary>
        /// placeholder receives the timer state, which Start passes as null, and is not read.
        /// </summary>
        protected void ControllerTimeWatcher(object placeholder)
        {
            try
            {
                // Controllers are asked one after another on the timer thread; an exception from
                // one of them ends the pass and skips the rest until the next tick.
                foreach (AxisController controller in _controllers.Values)
                {
                    if (controller != null)
                        controller.GetSystemDateTime();
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
            finally
            {
                // Re-arming in finally keeps the poll alive after an exception; the next run
                // starts CONTROLLER_TIME_POLL_INTERVAL after this one ends.
                _getControllerTimeTimer.Change(CONTROLLER_TIME_POLL_INTERVAL, Timeout.Infinite);
            }
        }

        protected override void CommandWatcher(object placeholder)
        {
            try
            {
                Logger.Trace($"{{0}} - Commandwatcher timer called");
                // Count is only a hint while other threads may enqueue; TryDequeue is the real
                // check, and a failed dequeue ends the drain for this tick.
                while (_commandQueue.Count > 0)
                {
                    UCommand command = null;
                    if (!_commandQueue.TryDequeue(out command))
                    {
                        break;
                    }
                    //Make sure the controller is still present
                    if (command != null && _controllers.ContainsKey(command.ControllerID))
                    {
                        (_controllers[command.ControllerID] as AxisController).QueueCommand(command, false);
                    }
                }

                // After draining, each registered controller gets a pool task running
                // ProcessQueues. The tasks are started but not awaited, so controllers are
                // processed in parallel and this callback re-arms its timer without waiting; if
                // processing is slower than the heartbeat, a new task for the same controller can
                // start while the previous one still runs.
                foreach (UBaseController controller in _controllers.Values)
                {
                    // The cast happens here, outside the task, so a registered controller that is
                    // not an AxisController throws on the timer thread, is logged below and ends
                    // the loop for this tick.
                    AxisController tController = (AxisController)controller;
                    Task.Factory.StartNew(() =>
                    {
                        tController.ProcessQueues();
                    });
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
            finally
            {
                // Re-armed in finally so command dispatch resumes after COMMANDWATCHER_HEARTBEAT
                // even if draining threw.
                _commandWatcherTimer.Change(COMMANDWATCHER_HEARTBEAT, Timeout.Infinite);
            }
        }

        #region IAccessManager
        public void AddOrModifyHoliday(uint controllerID, List<Holiday> holidays)
        {
        }

        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
        }
        /// <summary>
        /// Queues the command to add/update/delete a TimeSchedule in the specified controller.
        /// </summary>
        /// <param name="controllerID"></param>
        /// <param name="timeSchedules"></param>
        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules, List<SubtractiveSchedule> addSchedules, bool fullDownload)
        {
            try
            {
                // An unregistered controller id is skipped silently: no command is queued and
                // nothing is logged.
                if (_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID
                    };
                    // fullDownload only changes the command type; both variants carry the same
                    // "schedules" and "additiveSchedule" parameters, whose key spellings must
                    // match whatever reads the command.
                    command.CommandType = fullDownload ? UCommandType.AddOrModifyTimescheduleFull :
                        UCommandType.AddOrModifyTimeschedule;
                    command.IPAddress = controller.Address;
                    command.Parameters.Add("schedules", timeSchedules);
                    command.Parameters.Add("additiveSchedule", addSchedules);
                    // This is the inherited one-argument QueueCommand, not the per-controller
                    // AxisController.QueueCommand that CommandWatcher calls when dispatching.
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        public void AddOrModifyUser(uint controllerID, List<Personnel> user, bool isFullDownload)
        {
            //This function just queues the command.  The controller does the rest of the work
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID
                    };
                    // Without isFullDownload the Single command type is used even when the list
                    // holds several people; the list travels whole under "users".
                    command.CommandType = isFullDownload ? UCommandType.AddOrModifyCredentialsFull : UCommandType.AddOrModifyCredentialsSingle;
                    command.IPAddress = controller.Address;
                    command.Parameters.Add("users", user);
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        public void ChangeReaderMode(uint controllerID, ushort pointID, ReaderMode mode)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    // pointID is widened from ushort to uint before boxing, so code reading "Door"
                    // must unbox it as uint, not ushort.
                    uint door = pointID;
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = UCommandType.ReaderModeChange,
                        IPAddress = controller.Address
                    };
                    command.Parameters.Add("Door", door);
                    command.Parameters.Add("ReaderMode", mode);
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        public void SetDoorSchedule(uint controllerID, uint strikeAddress, uint scheduleId)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    // Unlike the other methods, this one casts to AxisAccessController; if the
                    // registered controller is of another type, the cast throws, the error is
                    // logged and nothing is queued.
                    AxisAccessController controller = (AxisAccessController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = UCommandType.SetScheduledUnlockMode,
                        IPAddress = controller.Address
                    };
                    // Both values are boxed uints; note the capital S in "ScheduleId", which
                    // differs from the "scheduleId" key used by TimeScheduleCommand.
                    command.Parameters.Add("strikeAddress", strikeAddress);
                    command.Parameters.Add("ScheduleId", scheduleId);
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        public void AddOrModifySubtractiveSchedule(uint controllerID, List<SubtractiveSchedule> subSchedules, List<SubtractiveSchedule> addSchedules)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID
                    };
                    command.CommandType = UCommandType.AddOrModifySubtractiveSchedule;
                    command.IPAddress = controller.Address;
                    command.Parameters.Add("subtractiveSchedules", subSchedules);
                    // The additive list reuses the "additiveSchedule" key of the time-schedule
                    // command, so both command types carry additive schedules under the same name.
                    command.Parameters.Add("additiveSchedule", addSchedules);
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        public void InputMasking(uint controllerID, Input input, bool mask)
        {
            Logger.Warn("Input Masking not implemented...");
        }

        public void ModifyCardFormat(uint controllerID, ushort pointID, List<CardFormat> format)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID
                    };
                    command.CommandType = UCommandType.ModifyCardFormat;
                    command.IPAddress = controller.Address;
                    // The whole card-format list is sent in one command under "cardFormats".
                    command.Parameters.Add("cardFormats", format);
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        public void RebootController(uint controllerID)
        {
        }

        public override bool RemoveController(uint controllerID)
        {
            bool retVal = false;

            try
            {
                // Disconnect runs while the controller is still in the table. If either step
                // throws, the error is logged and false is returned. The EventAvailable and
                // DebugMessageAvailable handlers attached in AddController are not detached here.
                _controllers[controllerID].Disconnect();
                _controllers.Remove(controllerID);
                retVal = true;
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }

            return retVal;
        }

        public void RemoveCredential(uint controllerID, List<Personnel> user)
        {
            //This function just queues the command.  The controller does the rest of the work
            try
            {
                // There is no ContainsKey check, so for an unregistered id the lookup fails into
                // the catch block and is logged, rather than being skipped silently as in the
                // other methods.
                AxisController controller = (AxisController)_controllers[controllerID];
                UCommand command = new UCommand()
                {
                    ControllerID = controllerID
                };
                // Removal always uses DeleteCredentialsSingle, with the whole list under
                // "credentials".
                command.CommandType = UCommandType.DeleteCredentialsSingle;
                command.IPAddress = controller.Address;
                command.Parameters.Add("credentials", user);
                QueueCommand(command);
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        public void RemoveHoliday(uint controllerID, ushort pointID, List<Holiday> holidays)
        {
        }

        public void RemoveTimeSchedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
        }

        public void SetControllerTime(uint controllerID, string timezone, bool useNtp, List<string> ntpServer)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID
                    };
                    command.CommandType = UCommandType.SetControllerSystemTime;
                    // The timezone string, NTP flag and server list are queued as given; nothing
                    // here checks them, so useNtp true with an empty server list is passed on
                    // unchanged.
                    command.Parameters.Add("timezone", timezone);
                    command.Parameters.Add("useNTP", useNtp);
                    command.Parameters.Add("ntpServer", ntpServer);
                    command.IPAddress = controller.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        public void TimeScheduleCommand(uint controllerID, uint scheduleID, ScheduleCommand sCommand)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID
                    };
                    command.CommandType = UCommandType.ScheduleCommand;
                    // The ScheduleCommand value is stored as is, and scheduleID as a boxed uint
                    // under the lower-case "scheduleId" key.
                    command.Parameters.Add("scheduleCommand", sCommand);
                    command.Parameters.Add("scheduleId", scheduleID);
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }
        #endregion
        #region IHardwareManager

        /// <summary>
        /// Queue command to download the input, relay, reader to the AxisController
        /// </summary>
        /// <param name="controllerID"></param>
        /// <param name="inputs"></param>
        /// <param name="relays"></param>
        public void DownloadHardware(uint controllerID, List<Input> inputs, List<Output> relays, List<Reader> readers, List<AccessPoint> doors, List<Programmable> programmables, List<SubController> subControllers, bool fullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID,
                        IPAddress = controller.Address
                    };
                    // With fullDownload, a DownloadSubControllerConfig command is queued first, so
                    // sub-controller setup sits ahead of the door configuration in the queue.
                    if (fullDownload)
                    {
                        command.CommandType = UCommandType.DownloadSubControllerConfig;
                        command.Parameters.Add("subControllers", subControllers);
                        QueueCommand(command);
                    }
                    // A fresh UCommand is built because the first one is already queued; reusing
                    // it would change the type and parameters of the queued object.
                    command = new UCommand()
                    {
                        ControllerID = controllerID,
                        IPAddress = controller.Address
                    };
                    command.CommandType = UCommandType.DownloadDoorConfig;
                    command.Parameters.Add("inputs", inputs);
                    command.Parameters.Add("outputs", relays);
                    command.Parameters.Add("readers", readers);
                    command.Parameters.Add("doorConfig", doors);
                    command.Parameters.Add("programmable", programmables);
                    // subControllers is sent again with the door configuration, so it is present
                    // whether or not the sub-controller command was queued.
                    command.Parameters.Add("subControllers", subControllers);
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }
        #endregion

        #region iControllerAccessManager

        /// <summary>
        /// Queues Access Level Command to the Axis Controller
        /// </summary>
        /// <param name="controllerID"> Targeted Controller</param>
        /// <param name="accesslevels">List of Access Levels</param>
        public void DownloadAccessLevels(uint controllerID, List<AccessLevel> accesslevels, bool isFullDownload)
        {
            //This function just queues the command.  The controller does the rest of the work
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    AxisController controller = (AxisController)_controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID
                    };
                    // Unlike the credential and schedule commands, full versus incremental
                    // download is not encoded in the command type. The single
                    // AddOrModifyAccessLevel type is always used, and the flag travels as a boxed
                    // bool under "FullDownload".
                    command.CommandType = UCommandType.AddOrModifyAccessLevel;
                    command.IPAddress = controller.Address;
                    command.Parameters.Add("accessLevels", accesslevels);
                    command.Parameters.Add("FullDownload", isFullDownload);
                    QueueCommand(command);
                }
            }
            catch (Exception exc)
            {
                Logger.Error(exc);
            }
        }

        #endregion
    }
}
