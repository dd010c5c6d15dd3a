/*
 * Manages ZK BioSecurity controllers through one shared singleton. Requests to change users,
 * schedules, holidays, access levels, removals or door mode are not sent straight away. Each is
 * wrapped in a UCommand that carries the controller ID, the controller's address and a named
 * parameter, and is placed on the manager's command queue. Start arms a one-shot timer that runs
 * CommandWatcher. CommandWatcher moves each queued command to its controller's own queue, starts
 * every controller's ProcessQueues on the thread pool, and then re-arms itself. Lock data lives in
 * each controller's ZKLocks, keyed by door ID.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;

namespace DalleMex.ZK
{
    class ZKManager : UBaseManager, IAccessManager
    {
        /// <summary>
        /// The single shared instance, created when the type is first initialised; callers reach
        /// the manager through it.
        /// </summary>
        public static ZKManager Instance { get; } = new ZKManager();
        /// <summary>
        /// Process-wide cache of PhotoCache entries keyed by string, held in a ConcurrentDictionary
        /// so several threads can read and write it.
        /// </summary>
        internal static ConcurrentDictionary<string, PhotoCache> PersonnelPhotos = new ConcurrentDictionary<string, PhotoCache>();

        /// <summary>
        /// Returns true only when a new controller has been created, registered and started; an
        /// existing ID or any caught exception returns false. The parameters must hold "LockList"
        /// as a List&lt;ZKLockInfo&gt;. If that key is missing or holds another type, the exception
        /// is raised before registration, so the method logs it, returns false and leaves
        /// _controllers unchanged.
        /// </summary>
        public override bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, Object> parameters)
        {
            ConsoleLogger.Debug($"Attempting to add controller {controllerID}...");

            var result = false;

            try
            {
                if (!_controllers.ContainsKey(controllerID))
                {
                    // A missing "password" becomes an empty string and a missing "username"
                    // becomes "root"; the same password value is used as both AdminPassword and
                    // AccessToken below.
                    string password = parameters.ContainsKey("password") ? (string)parameters["password"] : string.Empty;
                    string username = parameters.ContainsKey("username") ? (string)parameters["username"] : "root";
                    
                    
                    var tController = new ZKBioSecurityController(controllerID, ipAddress, port, false) { Username = username, AdminPassword = password, AccessToken = password };
                    // The handlers are attached before CompleteStartup, so any events raised
                    // during startup already reach HandleControllerEvent and HandleDebugEvent.
                    tController.EventAvailable += HandleControllerEvent;
                    tController.DebugMessageAvailable += HandleDebugEvent;

                    (parameters["LockList"] as List<ZKLockInfo>).ForEach(x => tController.ZKLocks.TryAdd(x.DoorID, x));
                    // Registration comes after the locks are loaded, and CompleteStartup runs only
                    // once the controller is in _controllers.
                    _controllers.Add(controllerID, tController);
                    tController.CompleteStartup();

                    Logger.Info($"Added Controller [{controllerID}] @ [{tController.Address}]");
                    result = true;
                    ConsoleLogger.Debug($"Controller {controllerID} added...");
                }
                else
                {
                    // already have it
                    ConsoleLogger.Debug($"Controller {controllerID} already exists.");
                }
            }
            catch (Exception err)
            {
                Logger.Error(err);
            }

            return result;
        }

        /// <summary>
        /// Adds a lock whose DoorID is new; for a DoorID already present it changes only the stored
        /// entry. An unknown controller ID does nothing, and exceptions are logged.
        /// </summary>
        public void UpdateLockInfo(uint controllerID, ZKLockInfo lockInfo)
        {
            try
            {
                var ctrll = _controllers.ContainsKey(controllerID) ? (ZKBioSecurityController)_controllers[controllerID] : null;
                if (ctrll != null)
                {
                    if (!ctrll.ZKLocks.ContainsKey(lockInfo.DoorID))
                    {
                        ctrll.ZKLocks.TryAdd(lockInfo.DoorID, lockInfo);
                    }
                    else
                    {
                        // Only SubcontrollerAddress is copied onto the stored object; every other
                        // field of the existing entry keeps its old value.
                        ctrll.ZKLocks[lockInfo.DoorID].SubcontrollerAddress = lockInfo.SubcontrollerAddress;
                    }
                }
            }
            catch (Exception err)
            {
                Logger.Error(err);
            }
        }

        /// <summary>
        /// Queues a ZKDownloadHoliday command with the list under "holidays"; an unregistered
        /// controller ID queues nothing.
        /// </summary>
        public void AddOrModifyHoliday(uint controllerID, List<Holiday> holidays)
        {

            if (_controllers.ContainsKey(controllerID))
            {
                var ctrl = _controllers[controllerID] as ZKBioSecurityController;
                var cmd = new UCommand()
                {
                    ControllerID = controllerID
                };
                cmd.CommandType = UCommandType.ZKDownloadHoliday;
                cmd.IPAddress = ctrl.Address;
                cmd.Parameters.Add("holidays", holidays);
                QueueCommand(cmd);
            }
        }

        /// <summary>
        /// Convenience overload that always requests the partial download (fullDownload false).
        /// </summary>
        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
            AddOrModifyTimeschedule(controllerID, pointID, timeSchedules, false);
        }

        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules, bool fullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    var ctrl = _controllers[controllerID] as ZKBioSecurityController;
                    var cmd = new UCommand()
                    {
                        ControllerID = controllerID
                    };
                    // For example, fullDownload true selects ZKDownloadFullSchedule and false
                    // selects ZKDownloadSchedule; the list travels under "schedules" either way.
                    cmd.CommandType = fullDownload ?  UCommandType.ZKDownloadFullSchedule : UCommandType.ZKDownloadSchedule;
                    cmd.IPAddress = ctrl.Address;
                    cmd.Parameters.Add("schedules", timeSchedules);
                    QueueCommand(cmd);
                }
            }
            catch (Exception err)
            {
                Logger.Error(err);
            }
        }
        /// <summary>
        /// Works like the schedule overload: isFullDownload picks ZKDownloadFullPersonnel or
        /// ZKDownloadPersonnel, and the list goes under "users".
        /// </summary>
        public void AddOrModifyUser(uint controllerID, List<Personnel> user, bool isFullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    var ctrl = _controllers[controllerID] as ZKBioSecurityController;
                    var cmd = new UCommand() { ControllerID = controllerID };
                    cmd.CommandType = isFullDownload ? UCommandType.ZKDownloadFullPersonnel : UCommandType.ZKDownloadPersonnel;
                    cmd.IPAddress = ctrl.Address;
                    cmd.Parameters.Add("users", user);
                    QueueCommand(cmd);
                }
            }
            catch (Exception err)
            {
                Logger.Error(err);
            }
        }

        /// <summary>
        /// The interface members with empty bodies here and below accept the call and do nothing
        /// for ZK controllers.
        /// </summary>
        public void ChangeReaderMode(uint controllerID, ushort pointID, ReaderMode mode)
        {
            // no op
        }

        public void InputMasking(uint controllerID, Input input, bool mask)
        {
            //no op
        }

        public void ModifyCardFormat(uint controllerID, ushort pointID, List<CardFormat> format)
        {
            //no op
        }

        public void RebootController(uint controllerID)
        {
            //no op
        }

        /// <summary>
        /// Queues ZKRemovePersonnel with the list under "personnel". The controller is read by
        /// indexer with no ContainsKey check, so the ID must already be registered.
        /// </summary>
        public void RemoveCredential(uint controllerID, List<Personnel> user)
        {
            var ctrl = _controllers[controllerID] as ZKBioSecurityController;
            var cmd = new UCommand() { ControllerID = controllerID };
            cmd.CommandType = UCommandType.ZKRemovePersonnel;
            cmd.IPAddress = ctrl.Address;
            cmd.Parameters.Add("personnel", user);
            QueueCommand(cmd);
        }

        public void RemoveHoliday(uint controllerID, ushort pointID, List<Holiday> holidays)
        {
            //no op
        }

        public void RemoveTimeSchedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
            //no op
        }

        /// <summary>
        /// Maps a subcontroller address to a door and queues a ZKChangeDoorMode command. For
        /// example, "3" parses to 3, and the first lock whose SubcontrollerAddress is 3 supplies
        /// its DoorID as "doorId". If no lock matches, nothing is queued. A non-numeric address
        /// makes uint.Parse throw, and the catch below logs it.
        /// </summary>
        public void ChangeDoorMode(uint controllerID, string subcontrollerAddress, ReaderMode mode)
        {
            try
            {

                if (_controllers.ContainsKey(controllerID))
                {
                    var tSubAddress = uint.Parse(subcontrollerAddress);

                    var ctrl = _controllers[controllerID] as ZKBioSecurityController;
                    var lock1 = ctrl.ZKLocks.Values.FirstOrDefault(z => z.SubcontrollerAddress == tSubAddress);
                    if (lock1 != null)
                    {
                        var cmd = new UCommand() { ControllerID = controllerID };
                        cmd.CommandType = UCommandType.ZKChangeDoorMode;
                        cmd.IPAddress = ctrl.Address;
                        cmd.Parameters.Add("doorId", lock1.DoorID);
                        cmd.Parameters.Add("ReaderMode", mode);
                        QueueCommand(cmd);
                    }
                }
            }
            catch (Exception err)
            {
                Logger.Error(err);
            }
        }

        /// <summary>
        /// Unlike schedules and users, both kinds of download use one command type, and the
        /// full-download choice travels as the "FullDownload" parameter.
        /// </summary>
        public void DownloadAccessLevels(uint controllerID, List<AccessLevel> accessLevels, bool isFullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    var ctrl = _controllers[controllerID] as ZKBioSecurityController;
                    var cmd = new UCommand() { ControllerID = controllerID };
                    cmd.CommandType = UCommandType.ZKDownloadAccessLevels;
                    cmd.IPAddress = ctrl.Address;
                    cmd.Parameters.Add("accessLevels", accessLevels);
                    cmd.Parameters.Add("FullDownload", isFullDownload);
                    QueueCommand(cmd);
                }
            }
            catch (Exception err)
            {
                Logger.Error(err);
            }
        }

        /// <summary>
        /// Sets running and starts the command cycle; the first CommandWatcher run happens after
        /// TIMER_START_DELAY.
        /// </summary>
        public override void Start()
        {
            var http = new Chilkat.Http();
            Logger.Info("Starting ZKManager...");
            running = true;
            _commandWatcherCallback = new TimerCallback(CommandWatcher);
            // A period of -1 makes the timer fire once. CommandWatcher re-arms it in its finally
            // block, so one watcher run ends before the next is scheduled.
            _commandWatcherTimer = new Timer(_commandWatcherCallback, null, TIMER_START_DELAY, -1);
        }

        public override void Stop()
        {
            // Disarms the timer before base shutdown, so no new watcher run is scheduled from
            // here.
            _commandWatcherTimer.Change(-1, -1);
            base.Stop();
        }

        public void TimeScheduleCommand(uint controllerID, uint scheduleID, ScheduleCommand sCommand)
        {
            //no op
        }

        /// <summary>
        /// Drains the manager queue into the per-controller queues, then starts processing for
        /// every controller. The timer is re-armed in finally, even after an exception.
        /// </summary>
        protected override void CommandWatcher(object placeholder)
        {
            try
            {
                Logger.Trace(@"{0} - Commandwatcher timer called");
                // The count is checked first and TryDequeue can still fail, so a failed dequeue
                // ends the loop instead of spinning.
                while (_commandQueue.Count > 0)
                {
                    UCommand cmd = null;
                    if (!_commandQueue.TryDequeue(out cmd))
                        break;

                    // Null commands, and commands for IDs not in _controllers, are dequeued and
                    // dropped.
                    if (cmd != null && _controllers.ContainsKey(cmd.ControllerID))
                    {
                        (_controllers[cmd.ControllerID] as ZKBioSecurityController).QueueCommand(cmd, false);
                    }
                }

                foreach (var controller in _controllers.Values)
                {
                    var tController = (ZKBioSecurityController)controller;
                    // The started tasks are not awaited, so the timer is re-armed without waiting
                    // for controller processing to finish.
                    Task.Factory.StartNew(() => tController.ProcessQueues());
                }
            }
            catch (Exception err)
            {
                Logger.Error(err);
            }
            finally
            {
                //restart watcher
                _commandWatcherTimer.Change(COMMANDWATCHER_HEARTBEAT, -1);
            }
        }

        /// <summary>
        /// Searches the controllers in enumeration order and returns the lock from the first one
        /// whose ZKLocks holds lockId, or null if none does.
        /// </summary>
        internal ZKLockInfo GetLockInfo(string lockId)
        {
            ZKLockInfo result = null;

            var controller = _controllers.Values.FirstOrDefault(z => (z as ZKBioSecurityController).ZKLocks.ContainsKey(lockId));
            if (controller != null)
            {
                result = (controller as ZKBioSecurityController).ZKLocks[lockId];
            }

            return result;
        }
    }
}
