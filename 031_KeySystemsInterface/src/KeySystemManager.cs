/*
 * Runs a single shared manager that keeps a set of key system controllers and feeds them commands
 * from one shared queue. Public methods build ISCommand objects for a controller id and enqueue
 * them under _commandLock. A timer created by Start calls CommandWatcher every 50 ms.
 * CommandWatcher drains the queue into each controller's own queue, raises delayed offline
 * messages and starts a thread-pool task for each controller that reports pending work. Events
 * raised by controllers come back through AddMessageToQueue and are passed to
 * HandleControllerEvent one at a time, while Pause holds delivery without stopping the timer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;

namespace KeySystemsInterface
{
    /// <summary>
    /// This class manages a collection of key systems, talking with each on its own thread.
    /// </summary>
    public class KeySystemManager : Manager
    {
        #region Constants

        /// <summary>
        /// Created once when the class is initialised; with the private constructor this is the
        /// only instance, reached through Instance.
        /// </summary>
        private static readonly KeySystemManager _instance = new KeySystemManager();

        private static readonly int TIMER_START_DELAY = 1000;   // Initializes the timer to wait 1 second for the remaining setup to complete then start running
        private static readonly int COMMAND_WATCHER_HEARTBEAT = 50;                            // Frequency, in ms, to peek into the command queue for new inbound commands

        #endregion
        #region Members
        /// <summary>
        /// Delegate the poll timer invokes; it points at CommandWatcher on the singleton, which is
        /// this same object.
        /// </summary>
        private System.Threading.TimerCallback tcb;
        /// <summary>
        /// Stays null until Start runs, which is why Stop checks it before disposing.
        /// </summary>
        private System.Threading.Timer _pollTimer;
        #endregion

        #region Accessor
        public static KeySystemManager Instance
        {
            get
            {
                return _instance;
            }
        }

        /// <summary>
        /// Seconds a controller must stay offline before CommandWatcher triggers its offline
        /// message; 0 means the first heartbeat after the recorded offline time.
        /// </summary>
        public int OfflineSecondsBuffer { get; set; }
        #endregion

        #region Constructor
        private KeySystemManager()
        {
            OfflineSecondsBuffer = 0; // Default to no delay before triggering offline messages
        }
        #endregion

        #region Methods

        /// <summary>
        /// Marks the manager running and creates the poll timer, so the first CommandWatcher call
        /// comes after TIMER_START_DELAY (1000 ms) and then every COMMAND_WATCHER_HEARTBEAT (50
        /// ms). It does not set active, so commands are delivered only once active is true.
        /// </summary>
        public override void Start()
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Inform, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Starting KeySystems thread...");

            running = true;
            tcb = new System.Threading.TimerCallback(Instance.CommandWatcher);
            // System.Threading.Timer does not wait for a previous callback to finish, so if one
            // CommandWatcher run takes longer than 50 ms another can start on a different
            // thread-pool thread.
            _pollTimer = new System.Threading.Timer(tcb, null, TIMER_START_DELAY, COMMAND_WATCHER_HEARTBEAT);

        }

        /// <summary>
        /// Adds a controller to the driver. To start any processing, you must start. This includes communication to the controller.
        /// </summary>
        /// <param name="controllerID">
        /// Unique controller id
        /// </param>
        /// <param name="ipAddress">
        /// IP Address needed to communicate to the specified controller.
        /// </param>
        /// <param name="port">
        /// Port needed to communicate to the specified controller.
        /// </param>
        /// <param name="username">
        /// User name needed to login to the controller's web interface
        /// </param>
        /// <param name="password">
        /// Password needed to login to the controller's web interface
        /// </param>
        /// <returns>
        /// Returns true if added new controller. Returns false if already existed controller with same id.
        /// </returns>
        public bool AddController(uint controllerID, string ipAddress, int port, string username, string password)
        {
            // Becomes true only after a new controller has been stored and subscribed; an
            // exception before that point leaves it false.
            bool returnStatus = false;

            try
            {
                // Held across creation, storage, subscription and Connect, so two concurrent
                // AddController calls run one after the other.
                lock (_controllerLock)
                {
                    if (!_webControllers.ContainsKey(controllerID))
                    {
                        KeySystemController temp = new KeySystemController(controllerID, ipAddress, port, username, password);
                        _controllers.Add(controllerID, temp);
                        // The handler is attached before Connect, so every event the controller
                        // raises from connection onward goes through AddMessageToQueue.
                        temp.EventAvailable += new ISEventHandler(AddMessageToQueue);
                        returnStatus = true;
                        temp.Connect();
                    }
                }
            }
            catch (Exception excep)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, excep);
            }

            return returnStatus;
        }

        /// <summary>
        /// Removes a controller. If already non-existent, nothing happens. Just a safe guard.
        /// </summary>
        /// <param name="controllerID">
        /// Unique Controller ID
        /// </param>
        /// <returns>
        /// Returns true if found the controller and deleted. Returns false if unable to
        /// find the controller or another error occurred.
        /// </returns>
        public override bool RemoveController(uint controllerID)
        {
            bool returnStatus = true;

            try
            {
                // An unknown id is not treated as an error: nothing is removed and returnStatus
                // stays true.
                if (_controllers.ContainsKey(controllerID))
                {
                    var temp = (KeySystemController)_controllers[controllerID];
                    // Removing with a freshly built delegate works because delegate equality
                    // compares target and method, so this detaches the handler AddController
                    // attached.
                    temp.EventAvailable -= new ISEventHandler(AddMessageToQueue);
                    temp.Disconnect();
                    _controllers.Remove(controllerID);
                }
            }
            catch
            {
                // Any exception turns the result into false; unlike the other methods, nothing is
                // logged here.
                returnStatus = false;
            }

            return returnStatus;
        }

        /// <summary>
        /// Queues two commands for one controller: first a GetUser read with DataRequestType
        /// GetUser, then a DownloadUser command carrying the whole user list under the Users key.
        /// Unknown ids are ignored without any log entry.
        /// </summary>
        public void FullDownloadUsers(uint controllerID, List<KeySystemUser> user)
        {
            try
            {
                // GetType() == typeof(...) matches the exact runtime type only, so a subclass of
                // KeySystemController would also be skipped; every enqueueing method below uses
                // this same guard.
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    ISCommand request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.GetUser;
                    request.Parameters.Add("DataRequestType", "GetUser");
                    request.IPAddress = temp.Address;
                    
                        // Each Enqueue takes the lock separately, so a command from another thread
                        // can land between the read and the download, while CommandWatcher still
                        // dequeues these two in the order they were added.
                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(request);
                        }

                    //Call DownloadUser
                    request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.DownloadUser;
                    // The list is passed as given; an empty list still produces a DownloadUser
                    // command.
                    request.Parameters.Add("Users", user);
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }
        }

        /// <summary>
        /// Follows the same two-step pattern as FullDownloadUsers: a read with DataRequestType
        /// GetAccessLevel goes first, then DownloadAccessLevels with the list under the
        /// AccessLevels key.
        /// </summary>
        public void DownloadAccessLevels(uint controllerID, List<KeySystemAccessLevel> acl)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    ISCommand request = new ISCommand(controllerID);
                    // The read step reuses ISCommandType.GetUser; only the DataRequestType value
                    // tells it apart from a user list request.
                    request.CommandType = ISCommandType.GetUser;
                    request.Parameters.Add("DataRequestType", "GetAccessLevel");
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }

                    //Call DownloadAccessLevels
                    request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.DownloadAccessLevels;
                    request.Parameters.Add("AccessLevels", acl);
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }

        }

        /// <summary>
        /// Queues a single SetDateTime command that carries no parameters, only the controller id
        /// and address.
        /// </summary>
        public void SetSystemDateTime(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    ISCommand request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.SetDateTime;
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }
        }

        /// <summary>
        /// Queues four commands in this order: a GetUser read, a ResetDownloadPersonnel request
        /// with NumExpected 1, the AddOrEditUser command carrying the user, and a
        /// Download:Personnel request with NumUsers 1 and CheckTotal false. CommandWatcher dequeues
        /// first in, first out, so they reach the controller's QueueCommand in that sequence,
        /// though commands from other threads can fall between them because each Enqueue locks
        /// separately.
        /// </summary>
        public void AddOrModifyUser(uint controllerID, KeySystemUser user)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    // Check user list
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];
                    ISCommand request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.GetUser;
                    request.Parameters.Add("DataRequestType", "GetUser");
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }

                    //Call AddOrModifyUser
                    request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.GetUser;
                    request.Parameters.Add("DataRequestType", "ResetDownloadPersonnel");
                    // Both counts in this sequence are the literal 1, matching the single user
                    // passed in.
                    request.Parameters.Add("NumExpected", 1);
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }

                    request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.AddOrEditUser;
                    request.Parameters.Add("User", user);
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }

                    request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.GetUser;
                    request.Parameters.Add("DataRequestType", "Download:Personnel");
                    request.Parameters.Add("NumUsers", 1);
                    request.Parameters.Add("CheckTotal", false);
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }
        }

        /// <summary>
        /// Queues one RemoveUser command per entry, each carrying a single id under UserToRemove.
        /// An empty list queues nothing, a null list makes foreach throw and the catch logs it, and
        /// duplicate ids are not filtered, so each produces its own command.
        /// </summary>
        public void RemoveUsers(uint controllerID, List<string> usersToRemove)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    foreach (string user in usersToRemove)
                    {
                        ISCommand request = new ISCommand(controllerID);
                        request.CommandType = ISCommandType.RemoveUser;
                        request.Parameters.Add("UserToRemove", user);
                        request.IPAddress = temp.Address;

                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(request);
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }
        }

        /// <summary>
        /// Queues only the GetUser read that the download methods send as their first step.
        /// </summary>
        public void GetUserList(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    ISCommand request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.GetUser;
                    request.Parameters.Add("DataRequestType", "GetUser");
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }

                  
                }
            }
            catch (Exception exc)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }
        }

        /// <summary>
        /// Queues a KeySysCustom command whose DataRequestType is Door; UnlockAsset uses the same
        /// command type with Asset instead.
        /// </summary>
        public void OpenDoor(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    ISCommand request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.KeySysCustom;
                    request.Parameters.Add("DataRequestType", "Door");
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }
        }

        /// <summary>
        /// Queues one UpdateKeyProperties command carrying the whole list of KeySystemKey settings
        /// under the lowercase key keys, with DataRequestType naming the same operation as the
        /// command type.
        /// </summary>
        public void SetKeyProperties(uint controllerID, List<KeySystemKey> keys)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    ISCommand request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.UpdateKeyProperties;
                    request.Parameters.Add("DataRequestType", "UpdateKeyProperties");
                    request.Parameters.Add("keys", keys);
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }
        }

        /// <summary>
        /// The key number travels as a UInt16 under AssetNumber, so the parameter type limits it to
        /// 0 through 65535.
        /// </summary>
        public void UnlockAsset(uint controllerID, UInt16 key)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    ISCommand request = new ISCommand(controllerID);
                    request.CommandType = ISCommandType.KeySysCustom;
                    request.Parameters.Add("DataRequestType", "Asset");
                    request.Parameters.Add("AssetNumber", key);
                    request.IPAddress = temp.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(request);
                    }
                }
            }
            catch (Exception exec)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exec);
            }
        }

        /// <summary>
        /// Queues one SendCardFormat command with the list of formats under the formats key and no
        /// DataRequestType.
        /// </summary>
        public void ModifyCardFormat(uint controllerID, UInt16 pointID, List<ISCardFormat> format)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(KeySystemController))
                {
                    KeySystemController temp = (KeySystemController)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID);
                    command.CommandType = ISCommandType.SendCardFormat;
                    command.IPAddress = temp.Address;
                    command.Parameters.Add("formats", format);
                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, e);
            }
        }

        /// <summary>
        /// Hands queued commands to their controllers and starts processing on the
        /// controllers that need it.
        /// </summary>
        /// <param name="placeholderObject">Placeholder object</param>
        protected override void CommandWatcher(object placeholderObject)
        {
            try
            {
                ISCommand nextCommand;

                bool noCommands = false;
                // Drains the queue in a loop, taking the lock once per command so enqueuing
                // threads are blocked only briefly; the loop ends when the queue is empty or the
                // manager is paused.
                while (!noCommands)
                {
                    nextCommand = null;

                    lock (_commandLock)
                    {
                        // While active is false nothing is dequeued, so commands keep piling up in
                        // order and are drained on the first heartbeat after Resume.
                        if (active && _commandQueue.Any())
                        {
                            nextCommand = _commandQueue.Dequeue();
                        }
                        else
                        {
                            noCommands = true;
                        }
                    }

                    // The controller lookup happens at dispatch time, not at enqueue time, so a
                    // controller removed after its commands were queued is reported as missing and
                    // its command is dropped with an Inform log.
                    if (nextCommand != null)
                    {
                        if (_controllers.ContainsKey(nextCommand.ControllerID))
                        {
                            ((KeySystemController)_controllers[nextCommand.ControllerID]).QueueCommand(nextCommand);
                        }
                        else
                        {
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Inform, "Controller " + nextCommand.ControllerID.ToString() + " does not exist. Command " + nextCommand.CommandType.ToString() + " ignored.");
                        }
                    }
                }

                // Once done inserting all commands to be processed, tell all controllers to process their commands
                List<uint> keys = _controllers.Keys.ToList();
                // Iterates over a copied key list rather than the collection itself, so changes to
                // _controllers during the loop do not change which keys are visited.
                foreach (uint key in keys)
                {
                    KeySystemController tempController = (KeySystemController)_controllers[key];

                    // DateTime.MinValue is treated as no recorded offline time. Example: with
                    // OfflineSecondsBuffer 30 and an offline time of T, the message fires on the
                    // first heartbeat after T + 30 s, and the ControllerOfflineSent check skips it
                    // once that flag is set.
                    if (tempController.ControllerOfflineTime != DateTime.MinValue && tempController.ControllerOfflineTime.AddSeconds(OfflineSecondsBuffer) < DateTime.Now && !tempController.ControllerOfflineSent)
                    {
                        tempController.TriggerControllerOfflineMessage();
                    }

                    if (tempController.NeedsProcessQueue()) // Will have false positives to avoid locking on controller every heartbeat
                    {
                        // The task is started but neither awaited nor stored, so CommandWatcher
                        // returns without waiting and exceptions inside ProcessQueues never reach
                        // this catch; TaskScheduler.Default runs it on the thread pool.
                        Task executingResponseTask = Task.Factory.StartNew(tempController.ProcessQueues,
                                                                               System.Threading.CancellationToken.None,
                                                                               TaskCreationOptions.None,
                                                                               TaskScheduler.Default);
                    }
                }

            }
            catch (Exception exc)
            {
                // One exception ends the whole tick, including any controllers not yet visited;
                // the next tick starts fresh 50 ms later.
                Logger.Instance.LogException(ISLoggingLevel.Minimal, exc);
            }
        }

        /// <summary>
        /// Stops the command timer; this manager runs no watcher thread for the base Stop to join.
        /// </summary>
        public override void Stop()
        {
            // running is cleared first; Dispose stops further timer callbacks, but a callback
            // already running can still finish. Controllers are not removed or disconnected here.
            running = false;
            if (_pollTimer != null)
                _pollTimer.Dispose();
        }

        /// <summary>
        /// Holds queued commands in the queue until Resume; the timer keeps running.
        /// </summary>
        public override void Pause()
        {
            // Taking _commandLock means a CommandWatcher loop already holding the lock finishes
            // its current dequeue before the flag changes, and its next check sees the new value.
            lock (_commandLock)
            {
                active = false;
            }
        }

        /// <summary>
        /// Queued commands are delivered on the next heartbeat, provided Start has already created
        /// the timer.
        /// </summary>
        public override void Resume()
        {
            lock (_commandLock)
            {
                active = true;
            }
        }

        /// <summary>
        /// Adds a controller without a login.
        /// </summary>
        public override bool AddController(string ipAddress, int port, uint controllerID)
        {
            // Reorders the arguments to put controllerID first and passes empty strings for
            // username and password to the full overload.
            return AddController(controllerID, ipAddress, port, string.Empty, string.Empty);
        }

        /// <summary>
        /// Controllers are processed on tasks, not through ProcessControllerQueue; nothing to finish.
        /// </summary>
        protected override void FinishedProcessingQueue(IAsyncResult ar)
        {
        }

        /// <summary>
        /// Runs on whatever thread the controller raises EventAvailable from; _responseLock makes
        /// events from different controllers log and forward one at a time.
        /// </summary>
        private void AddMessageToQueue(object sender, ISMessageArgs e)
        {
            lock (_responseLock)
            {
                // LogLevel is tested as a bit flag, so the per-result lines are built only when
                // DEBUG is among the enabled levels.
                if ((Logger.Instance.LogLevel & ISLoggingLevel.DEBUG) == ISLoggingLevel.DEBUG)
                {
                    foreach (string key in e.message.results.Keys)
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - KeySystemManager Received Event - " + e.message.IPAddress + " - " + key + " - " + e.message.results[key]);
                }

                // e is forwarded unchanged, but the sender passed on is this manager, not the
                // controller that raised the event.
                HandleControllerEvent(this, e);
            }
        }
        #endregion

    }
}
