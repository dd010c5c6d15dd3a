/*
 * Keeps iLoq controllers in a single shared instance and turns driver requests into UCommand
 * objects on the base command queue. Start must run first: it arms a one-shot timer whose
 * CommandWatcher moves each queued command to its controller's own queue. CommandWatcher then
 * starts ProcessQueues for every controller on a task and re-arms the timer. AddController builds
 * a controller with its credentials and known locks and connects it, and UpdateLockInfo later adds
 * or replaces entries in that lock table. Webhook requests are answered 200 when the body parses
 * as JSON and 400 otherwise.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;
using DalleMex.iLoq.APIObjects;

namespace DalleMex.iLoq
{
    internal class ILoqManager : UBaseManager, IAccessManager
    {
        #region Ctors and Singleton

        /// <summary>
        /// Created once by the static initializer. The driver and the timer callback both use this
        /// instance.
        /// </summary>
        public static ILoqManager Instance { get; } = new ILoqManager();

        #endregion

        public override bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, object> parameters)
        {
            ConsoleLogger.Debug($"Attempting to add controller {controllerID}...");
            bool result = false;
            try
            {
                // A duplicate id returns false and leaves the existing controller untouched,
                // including its lock list.
                if (!_controllers.ContainsKey(controllerID))
                {
                    // Missing credential keys fall back to empty strings. "LockList" has no
                    // fallback, so a dictionary without it fails below, is logged and returns
                    // false.
                    string password = parameters.ContainsKey("password") ? (string)parameters["password"] : string.Empty;
                    string username = parameters.ContainsKey("username") ? (string)parameters["username"] : string.Empty;
                    string servicecode = parameters.ContainsKey("serviceCode") ? (string)parameters["serviceCode"] : string.Empty;
                    ILoqController iLoqController = new ILoqController(controllerID, ipAddress, port, UBaseService.DriverId)
                    {
                        Username = username,
                        AdminPassword = password,
                        ServiceCode = servicecode,
                    };

                    // The handlers are subscribed before Connect, so events raised while
                    // connecting already reach the manager.
                    iLoqController.EventAvailable += HandleControllerEvent;
                    iLoqController.DebugMessageAvailable += HandleDebugEvent;
                    foreach (ILoqInfo lockInfo in (List<ILoqInfo>)parameters["LockList"])
                    {
                        // TryAdd keeps the first entry when two locks share a serial number.
                        iLoqController.KnownLocks.TryAdd(lockInfo.SerialNumber, lockInfo);
                    }
                    // The controller is registered before Connect. If Connect throws, it stays in
                    // the table while the method returns false.
                    _controllers.Add(controllerID, iLoqController);
                    iLoqController.Connect();
                    Logger.Info($"Added Controller [{controllerID}] with ServiceCode [{iLoqController.ServiceCode}]");
                    result = true;
                    ConsoleLogger.Debug($"Controller {controllerID} added...");
                }
                else
                {
                    ConsoleLogger.Debug($"Controller {controllerID} already exists.");
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return result;
        }

        public void AddOrModifyHoliday(uint controllerID, List<Holiday> holidays)
        {

        }

        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
            try
            {
                // Requests for ids that are not registered are dropped without any log entry.
                if (_controllers.ContainsKey(controllerID))
                {
                    ILoqController controller = (ILoqController) _controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = UCommandType.SyncSchedules,
                        IPAddress = controller.Address
                    };
                    command.Parameters.Add("schedules", timeSchedules);
                    // Queuing only stores the command; it runs on the next CommandWatcher pass.
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void AddOrModifyUser(uint controllerID, List<Personnel> user, bool isFullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    ILoqController controller = (ILoqController) _controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = isFullDownload ? UCommandType.SyncUsers : UCommandType.AddUser,
                        IPAddress = controller.Address
                    };
                    command.Parameters.Add("users", user);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void DownloadAccessLevels(uint controllerID, List<AccessLevel> accessLevels, bool isFullDownload)
        {
            try
            {
                if(_controllers.ContainsKey(controllerID))
                {
                    ILoqController controller = (ILoqController) _controllers[controllerID];
                    UCommand command = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = UCommandType.DownloadPrivileges,
                        IPAddress = controller.Address
                    };
                    command.Parameters.Add("accessLevels", accessLevels);
                    // The flag travels with the command so the controller can tell a full download
                    // from a partial one.
                    command.Parameters.Add("FullDownload", isFullDownload);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void RemoveCredential(uint controllerID, List<Personnel> user)
        {
            // There is no ContainsKey check or try block, so an unknown id fails inside this call
            // instead of being skipped.
            ILoqController controller = (ILoqController) _controllers[controllerID];
            UCommand command = new UCommand()
            {
                ControllerID = controllerID,
                CommandType = UCommandType.RemoveUser,
                IPAddress = controller.Address
            };
            command.Parameters.Add("personnel", user);
            QueueCommand(command);
        }

        public override void Start()
        {
            // Unlocks the Chilkat component at start-up, before any command work is scheduled.
            Chilkat.Http http = new Chilkat.Http();
            bool success;
            success = http.UnlockComponent("<chilkat-unlock-code>");

            Logger.Info("Starting iLoqManager...");
            running = true;
            //Start Command Watcher
            _commandWatcherCallback = new TimerCallback(Instance.CommandWatcher);
            // Period -1 makes the timer fire once. CommandWatcher re-arms it at the end of each
            // run, so two runs of it never overlap.
            _commandWatcherTimer = new Timer(_commandWatcherCallback, null, TIMER_START_DELAY, -1);
        }

        public void UpdateLockInfo(uint controllerID, ILoqInfo lockInfo)
        {
            try
            {

                ILoqController controller = _controllers.ContainsKey(controllerID) ? (ILoqController)_controllers[controllerID] : null;
                if (controller != null)
                {
                    controller.KnownLocks.AddOrUpdate(lockInfo.SerialNumber, lockInfo, (key, oldvalue) => { return lockInfo; });
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        protected override void CommandWatcher(object placeholder)
        {
            try
            {
                Logger.Trace("{0} - Commandwatcher timer called");

                // Drains the shared queue. A failed dequeue ends the loop, null commands are
                // skipped, and commands for controllers that are not registered are dropped.
                while (_commandQueue.Count > 0)
                {
                    UCommand command = null;
                    bool valid = _commandQueue.TryDequeue(out command);
                    if (!valid)
                        break;
                    if (command == null)
                        continue;
                    if (!_controllers.ContainsKey(command.ControllerID))
                        continue;
                    _controllers[command.ControllerID].QueueCommand(command, false);
                }

                foreach (ILoqController controller in _controllers.Values)
                {
                    // A local copy gives each lambda its own controller reference.
                    ILoqController tController = controller;
                    // The tasks are not awaited, so the timer is re-armed without waiting for
                    // ProcessQueues to finish.
                    Task.Factory.StartNew(() =>
                    {
                        tController.ProcessQueues();
                    });
                }
            }
            catch (Exception ex)
            { 
                 Logger.Error(ex);
             }
             finally
            {
                 // In finally, so the next run is scheduled even after an exception.
                 _commandWatcherTimer.Change(COMMANDWATCHER_HEARTBEAT, -1);
             }
        }

        protected override void ProcessHttpRequest(HttpListenerContext context)
        {
            try
            {
                string body;
                using (var reader = new StreamReader(context.Request.InputStream, context.Request.ContentEncoding))
                {
                    body = reader.ReadToEnd();
                }

                Console.WriteLine("Received webhook payload: " + body);

                // The parsed object is discarded. Parsing only decides between 200 and an
                // exception that leads to 400.
                JObject.Parse(body);

                context.Response.StatusCode = 200;

                context.Response.Close();
            }
            catch (Exception ex)
            {
                // A failure while sending the 400 is ignored so that the original exception is
                // still logged.
                try
                {
                    context.Response.StatusCode = 400;
                    context.Response.Close();
                }
                catch
                {
                }

                Logger.Error(ex);
            }
        }
        #region Invalid Methods
        /// <summary>
        /// These interface members have no effect in this manager; calls return without queuing a
        /// command.
        /// </summary>
        public void RemoveHoliday(uint controllerID, ushort pointID, List<Holiday> holidays)
        {
        }

        public void RemoveTimeSchedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
        }

        public void TimeScheduleCommand(uint controllerID, uint scheduleID, ScheduleCommand sCommand)
        {
        }

        public void RebootController(uint controllerID)
        {
        }

        public void ModifyCardFormat(uint controllerID, ushort pointID, List<CardFormat> format)
        {
        }

        public void ChangeReaderMode(uint controllerID, ushort pointID, ReaderMode mode)
        {
        }

        public void InputMasking(uint controllerID, Input input, bool mask)
        {
        }

        #endregion
    }
}
