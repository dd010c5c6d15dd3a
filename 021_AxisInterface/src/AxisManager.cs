/*
 * Keeps one process-wide registry of Axis door controllers and I/O relay units, keyed by
 * controller ID, and turns almost every public request into an ISCommand placed on the manager's
 * shared command queue or priority queue. Start creates a thread-pool timer that first calls
 * CommandWatcher after 5 s and then every 500 ms. Each tick moves queued commands onto the
 * matching controller's own queue and starts a task for any controller that reports its queue
 * needs processing. Controllers report results by raising EventAvailable. AddMessageToQueue
 * receives those events and passes them one at a time, under _responseLock, to the base class's
 * HandleControllerEvent. An internal token-to-card-number cache sits alongside the registry.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;

namespace AxisInterface
{
    //********************************************************************************************
    public class AxisManager : ControllerManager
    {
        //****************************************************************************************
        // LOCALS
        //****************************************************************************************

        public static int MaxRequestWaitTime { get; set; } = 3;

        /// <summary>
        /// The limit defaults to 1. This class changes the live count only in
        /// CompletedPersonnelDownload, which decrements it, so the matching increment has to happen
        /// wherever a personnel download begins.
        /// </summary>
        public static int MaxSimulatenousPersonnelDownload { get; set; } = 1;
        public static int CurrentSimultaneousPersonnelDownload { get; set; } = 0;

        /// <summary>
        /// Token-to-card-number cache behind AddCredentialInfo, GetCredentialInfo and
        /// RemoveCredentialInfo. ConcurrentDictionary lets those methods run from any thread
        /// without _controllerLock. An entry stays until RemoveCredentialInfo removes it, and
        /// nothing here limits the number of entries.
        /// </summary>
        ConcurrentDictionary<string, string> _credentialInfo = new ConcurrentDictionary<string, string>();

        /// <summary>
        /// Timer timing in milliseconds: the first CommandWatcher tick runs 5000 ms after Start,
        /// then one runs every 500 ms. So a queued command waits at most about half a second before
        /// it reaches its controller's queue, apart from the initial delay.
        /// </summary>
        static readonly int TIMER_START_DELAY = 5000;
        static readonly int COMMANDWATCHER_HEARTBEAT = 500; 

        /// <summary>
        /// Eager singleton. The private constructor runs during type initialization, so
        /// EnableUnsafeHeaderParsing and the Chilkat unlock happen once per process, before any
        /// controller can be added through Instance.
        /// </summary>
        static readonly AxisManager _instance = new AxisManager();
        /// <summary>
        /// Stored and exposed through EventPort only; nothing in this class reads it.
        /// </summary>
        static int _eventPort = 1001;
        static bool _useServerTimeForEvents = false;

        /// <summary>
        /// The callback and timer are held in fields so the timer stays referenced while the
        /// manager lives. A System.Threading.Timer with no live reference can be garbage-collected
        /// and stop firing.
        /// </summary>
        private System.Threading.TimerCallback _tcb;
        private System.Threading.Timer _pollTimer;
        //****************************************************************************************
        // PROPERTIES
        //****************************************************************************************
        public static AxisManager Instance
        {
            get { return _instance; }
        }

        public static int EventPort
        {
            get { return _eventPort; }
            set { _eventPort = value; }
        }

        /// <summary>
        /// Read only inside AddController, where it is copied onto the new AxisController. Changing
        /// it later does not affect controllers already in the registry, and the A8004 and A9188
        /// add methods never read it.
        /// </summary>
        public static bool RealtimeErrorDisconnects { get; set; }

        /// <summary>
        /// Like RealtimeErrorDisconnects, this value is copied onto each AxisController only when
        /// that controller is added. The setter below stores the value and logs it but does not
        /// push it to registered controllers.
        /// </summary>
        public static bool UseServerTimeForEvents
        {
            get { return _useServerTimeForEvents; }
            set
            {
                _useServerTimeForEvents = value;
                // Logged at ERROR level, the same level AddController and RemoveController use, so
                // the change appears in the log next to the registry changes it affects.
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, "UseServerTime value changed to " + _useServerTimeForEvents);
            }
        }

        //****************************************************************************************
        // CONSTRUCTOR
        //****************************************************************************************

        private AxisManager()
        {
            // Runs first so the reflected System.Net setting is in place before any controller
            // issues an HTTP request through System.Net.
            EnableUnsafeHeaderParsing();
            try
            {
                // A throwaway Chilkat.Http instance is created only to call UnlockComponent with
                // the configured literal. Both the boolean result and any exception are only
                // logged, and construction continues either way.
                bool unlocked = new Chilkat.Http().UnlockComponent("CHILKAT_UNLOCK_CODE");
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, unlocked ? "Chilkat successfully unlocked" : "Chilkat not successfully unlocked");
            }
            catch (Exception ex)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, "Could not unlock component");
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        //****************************************************************************************
        // PUBLIC METHODS
        //****************************************************************************************

        public bool IsProcessing(uint controllerID)
        {
            // Only an AxisController can report true: it is busy while its command queue holds
            // items or its ProcessingQueue flag is set. Unknown IDs, other controller types and
            // any exception all give false. ProcessingPriorityQueue is not consulted.
            bool isProcessing = false;
            try
            {
                // The test compares exact runtime types, so an instance of a class derived from
                // AxisController would not match here or in any other type branch in this class.
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController axisController = (AxisController)_webControllers[controllerID];
                    isProcessing = axisController.CommandQueueCount > 0 || axisController.ProcessingQueue;
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return isProcessing;
        }

        /// <summary>
        /// Starts the background thread that manages Command and Response Queues
        /// </summary>
        public override void Start()
        {
            // Called once at startup. It sets the running flag, creates the watcher timer on
            // Instance, and then raises the thread pool's minimum thread counts, logging the
            // before and after values.
            try
            {
                int workerThreads;
                int completitionPortThreads;
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + "Starting AxisManager thread...");
                running = true;
                // The callback is bound to the singleton's CommandWatcher(object) overload. The
                // parameterless override further down is empty and is never scheduled.
                _tcb = new TimerCallback(Instance.CommandWatcher);
                // System.Threading.Timer runs callbacks on pool threads and does not wait for one
                // tick to finish before starting the next. A tick that takes longer than 500 ms
                // can therefore overlap the following tick.
                _pollTimer = new Timer(_tcb, null, TIMER_START_DELAY, COMMANDWATCHER_HEARTBEAT);

                ThreadPool.GetMinThreads(out workerThreads, out completitionPortThreads);
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + "Starting GetMinThreads() WorkerThreads:" + workerThreads + " CompletitionPortThreads" + completitionPortThreads);
                // Quadruples both minimums. For example, 8 worker and 8 I/O threads become 32 and
                // 32, so the pool can start that many threads on demand for the per-controller
                // processing tasks before its slower thread-injection throttling applies. Calling
                // Start again would multiply them once more and create a second timer.
                ThreadPool.SetMinThreads(workerThreads * 4, completitionPortThreads * 4);
                ThreadPool.GetMinThreads(out workerThreads, out completitionPortThreads);
                // The second GetMinThreads records what the pool actually accepted. SetMinThreads
                // rejects values above the current maximums by returning false, and that result is
                // not checked.
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + "Starting GetMinThreads() WorkerThreads:" + workerThreads + " CompletitionPortThreads" + completitionPortThreads);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Has no effect. The timer keeps ticking, and queued commands keep moving to controllers.
        /// </summary>
        public override void Pause()
        {
        }

        /// <summary>
        /// Has no effect, because Pause stops nothing.
        /// </summary>
        public override void Resume()
        {
        }

        // for supporting facility code in credentials
        public void UseFacilityCode(bool mode)
        {
            // Sets the flag only on AxisControllers registered at the time of the call.
            // Controllers added afterwards do not inherit it, because AddController does not set
            // it. ToList takes a snapshot of the values so concurrent adds or removals cannot
            // break the enumeration. An exception for one controller is swallowed, and the loop
            // moves on to the next.
            foreach (WebController controller in _webControllers.Values.ToList())
            {
                try
                {
                    if (controller.GetType() == typeof(AxisController))
                    {
                        ((AxisController)controller).UseFacilityCode = mode;
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Queues a command rather than talking to the device. Like most public methods below, it
        /// checks that the ID is registered as an AxisController, builds an ISCommand, and puts it
        /// on the manager's shared queue. CommandWatcher forwards it on a later tick. An unknown ID
        /// or a different controller type is ignored silently, and nothing reports whether the
        /// device accepted the change.
        /// </summary>
        public void AddOrModifyDoorSchedule(uint controllerID, ushort pointID, ushort doorSchedule)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    // The point ID travels with the command so the controller knows which door the
                    // schedule applies to. The schedule number goes into Parameters under
                    // "doorSchedule", the key the controller side looks up for this command type.
                    ISCommand command = new ISCommand(controllerID, pointID);
                    command.CommandType = ISCommandType.SetDoorSchedule;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("doorSchedule", doorSchedule);
                    // The base class's QueueCommand adds the command to the shared _commandQueue.
                    // CommandWatcher drains that queue under _commandLock and hands each command
                    // to its controller.
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Same flow as AddOrModifyDoorSchedule, with no parameters, so the controller receives
        /// only the door's point ID and the RemoveDoorSchedule command type.
        /// </summary>
        public void RemoveDoorSchedule(uint controllerID, ushort pointID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, pointID);
                    command.CommandType = ISCommandType.RemoveDoorSchedule;
                    command.IPAddress = a1001.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Registers an AxisController under the ID and returns true only when it was added. An
        /// existing ID returns false and leaves the current controller untouched. The whole
        /// check-and-insert runs under _controllerLock, so two concurrent adds of the same ID
        /// cannot both succeed.
        /// </summary>
        public override bool AddController(string ipAddress, int port, uint controllerID)
        {
            bool addedSuccessfully = false;
            try
            {
                lock (_controllerLock)
                {
                    if (!_webControllers.ContainsKey(controllerID))
                    {
                        // The https URL is built only so Uri.TryCreate can check it. The
                        // controller itself receives the raw IP address and port. A string that
                        // fails the check returns false without logging anything.
                        string controlleraddress = "https://" + ipAddress + ":" + port.ToString();
                        Uri result;
                        if (Uri.TryCreate(controlleraddress, UriKind.RelativeOrAbsolute, out result))
                        {
                            // 554 is the standard RTSP port. Every add method in this class passes
                            // the same fixed value.
                            int axisRTSPport = 554;
                            AxisController controller = new AxisController(controllerID, ipAddress, port, axisRTSPport);
                            // The two static settings are copied now, at registration time, so
                            // later changes to RealtimeErrorDisconnects or UseServerTimeForEvents
                            // do not reach this controller.
                            controller.RealtimeDisconnectTriggersControllerOffline = RealtimeErrorDisconnects;
                            _webControllers.Add(controllerID, controller);
                            // Subscribing here routes every event this controller raises into
                            // AddMessageToQueue and from there to HandleControllerEvent.
                            // RemoveController does not unsubscribe.
                            controller.EventAvailable += AddMessageToQueue;
                            controller.UseServerTime = UseServerTimeForEvents;
                            addedSuccessfully = true;
                            // The same line goes to both the main log and the performance log at
                            // ERROR level, so additions are recorded whatever the configured
                            // verbosity.
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, String.Format("{0} - {1} - {2} : Controller {3}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), ipAddress, "AddController()", controllerID));
                            Logger.Instance.PerformanceWriteLine(ISLoggingLevel.ERROR, String.Format("{0} - {1} - {2} : Controller {3}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), ipAddress, "AddController()", controllerID));

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return addedSuccessfully;
        }

        /// <summary>
        /// Variant of AddController that passes an explicit SSL flag to the controller and skips
        /// the URI check. Otherwise it follows the same rules: returns false for an existing ID,
        /// copies the two static settings, and subscribes to events. It writes only to the main
        /// log.
        /// </summary>
        public bool AddController(string ipAddress, int port, uint controllerID, bool SSL)
        {
            bool addedSuccessfully = false;
            try
            {
                lock (_controllerLock)
                {
                    if (!_webControllers.ContainsKey(controllerID))
                    {
                        string controlleraddress = ipAddress + ":" + port.ToString();
                        int axisRTSPport = 554;
                        AxisController controller = new AxisController(controllerID, ipAddress, port, axisRTSPport, SSL);
                        controller.RealtimeDisconnectTriggersControllerOffline = RealtimeErrorDisconnects;
                        _webControllers.Add(controllerID, controller);
                        controller.EventAvailable += AddMessageToQueue;
                        controller.UseServerTime = UseServerTimeForEvents;
                        addedSuccessfully = true;
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, String.Format("{0} - {1} - {2} : Controller {3}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), ipAddress, "AddController()", controllerID));
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return addedSuccessfully;
        }

        // For door relays
        public bool AddA8004Controller(string ipAddress, int port, uint controllerID)
        {
            // Registers an A8004 relay unit. Unlike the AxisController adds, it does not copy
            // RealtimeErrorDisconnects or UseServerTimeForEvents and writes no log line. A
            // duplicate ID returns false.
            bool addedSuccessfully = false;
            try
            {
                lock (_controllerLock)
                {
                    if (!_webControllers.ContainsKey(controllerID))
                    {
                        int axisRTSPport = 554;
                        // The A8004 unit is created with the same fixed RTSP port as the door
                        // controllers and is held in the same registry, so CommandWatcher treats
                        // it as one more controller ID.
                        A8004Controller controller = new A8004Controller(controllerID, ipAddress, port, axisRTSPport);
                        _webControllers.Add(controllerID, controller);
                        controller.EventAvailable += AddMessageToQueue;
                        addedSuccessfully = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return addedSuccessfully;
        }

        /// <summary>
        /// Registers an A9188 I/O unit under the same rules as AddA8004Controller: insertion under
        /// _controllerLock, false for an existing ID, events routed to AddMessageToQueue, and no
        /// static settings copied.
        /// </summary>
        public bool AddA9188Controller(string ipAddress, int port, uint controllerID)
        {
            bool addedSuccessfully = false;
            try
            {
                lock (_controllerLock)
                {
                    if (!_webControllers.ContainsKey(controllerID))
                    {
                        int axisRTSPport = 554;
                        A9188Controller controller = new A9188Controller(controllerID, ipAddress, port, axisRTSPport);
                        _webControllers.Add(controllerID, controller);
                        controller.EventAvailable += AddMessageToQueue;
                        addedSuccessfully = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return addedSuccessfully;
        }

        /// <summary>
        /// Stores the username and password directly on the registered controller object, on the
        /// caller's thread and without _controllerLock. Returns true whenever the ID exists, even
        /// when its type matches none of the three branches; in that case nothing is set and the
        /// timing line shows an empty IP.
        /// </summary>
        public bool SetCredentials(uint controllerID, string username, string password)
        {
            bool addedSuccessfully = false;
            string IP = string.Empty;
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    Stopwatch watch = new Stopwatch();
                    watch.Start();
                    // Each branch casts to its exact type before writing. Username and Password
                    // are assigned in all three branches in the same way.
                    if (_webControllers[controllerID].GetType() == typeof(AxisController))
                    {
                        WebController controller = (AxisController)_webControllers[controllerID];
                        IP = controller.Address;
                        controller.Username = username;
                        controller.Password = password;
                    }
                    else if (_webControllers[controllerID].GetType() == typeof(A8004Controller))
                    {
                        A8004Controller controller = (A8004Controller)_webControllers[controllerID];
                        IP = controller.Address;
                        controller.Username = username;
                        controller.Password = password;
                    }
                    else if (_webControllers[controllerID].GetType() == typeof(A9188Controller))
                    {
                        A9188Controller controller = (A9188Controller)_webControllers[controllerID];
                        IP = controller.Address;
                        controller.Username = username;
                        controller.Password = password;
                    }
                    watch.Stop();
                    // Logged at the Timing level with the elapsed milliseconds, which covers only
                    // the in-memory assignments.
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.Timing, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + IP + " - " + "SetCredentials() Elapsed Time:" + watch.ElapsedMilliseconds);
                    addedSuccessfully = true;
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return addedSuccessfully;
        }

        /// <summary>
        /// Stops the controller, queues a synthetic offline event for it and removes it from the
        /// registry. Returns true when the ID was not registered, and false only when an exception
        /// occurs. The work happens under _controllerLock, so it cannot interleave with an add of
        /// the same ID.
        /// </summary>
        public override bool RemoveController(uint controllerID)
        {
            bool removedSuccessfully = true;
            string ipAddress = string.Empty;
            lock (_controllerLock)
            {
                try
                {
                    if (_webControllers.ContainsKey(controllerID))
                    {
                        if (_webControllers[controllerID].GetType() == typeof(AxisController))
                        {
                            AxisController controller = (AxisController)_webControllers[controllerID];
                            ipAddress = controller.Address;
                            // Stop is called before the controller leaves the registry. A
                            // CommandWatcher tick running at the same moment can still see the
                            // entry and forward a command to the stopping controller.
                            controller.Stop();
                        }
                        else if (_webControllers[controllerID].GetType() == typeof(A8004Controller))
                        {
                            A8004Controller controller = (A8004Controller)_webControllers[controllerID];
                            ipAddress = controller.Address;
                            controller.Stop();
                        }
                        else if (_webControllers[controllerID].GetType() == typeof(A9188Controller))
                        {
                            A9188Controller controller = (A9188Controller)_webControllers[controllerID];
                            ipAddress = controller.Address;
                            controller.Stop();
                        }
                        // The offline message is built for every registered ID, whatever its type.
                        // For an unmatched type, ipAddress stays empty.
                        ISMessage offlineMessage = new ISMessage();
                        offlineMessage.ControllerID = controllerID;
                        offlineMessage.CommandType = ISCommandType.ControllerOffline;
                        offlineMessage.IPAddress = ipAddress;
                        offlineMessage.PointType = ISPoint.Controller;
                        // The result key is a fresh GUID, so it never collides with another
                        // result. The value is pipe-delimited: "PO003", then the time in "MMM dd,
                        // yyyy  HH:mm:ss" with two spaces, then the ID and "CONTROLLER", then
                        // three empty fields. For controller 12 this gives
                        // "PO003|<time>|12|CONTROLLER|||".
                        offlineMessage.results.Add(Guid.NewGuid().ToString(), "PO003|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + controllerID + "|CONTROLLER|||");
                        // The message goes through the same path as a real controller event. That
                        // path takes _responseLock while _controllerLock is still held, so locks
                        // are acquired in that order here.
                        AddMessageToQueue(this, new ISMessageArgs { message = offlineMessage });

                        // Removal comes after the offline event is queued, so by the time the
                        // offline event is handled in HandleControllerEvent the controller has
                        // been stopped. A later call to any queueing method for this ID is then
                        // silently ignored.
                        _webControllers.Remove(controllerID);
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, String.Format("{0} - {1} - {2} : Controller {3}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), ipAddress, "RemoveController()", controllerID));
                        Logger.Instance.PerformanceWriteLine(ISLoggingLevel.ERROR, String.Format("{0} - {1} - {2} : Controller {3}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), ipAddress, "RemoveController()", controllerID));


                    }
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
                    removedSuccessfully = false;
                }
            }
            return removedSuccessfully;
        }

        /// <summary>
        /// Queues RebootController for an AxisController with point 0, meaning the whole
        /// controller. It goes on the ordinary queue, so any commands already queued ahead of it
        /// are forwarded first.
        /// </summary>
        public override void RebootController(uint controllerID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.RebootController;
                    command.IPAddress = a1001.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues a GetControllerInformation request. The answer does not come back from this call;
        /// it arrives later as a controller event through AddMessageToQueue.
        /// </summary>
        public void GetControllerInformation(uint controllerID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GetControllerInformation;
                    command.IPAddress = a1001.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// The whole user list goes into a single command under the key "user". An empty list still
        /// produces a command, and the list object is stored as passed, not copied.
        /// </summary>
        public override void AddOrModifyUser(uint controllerID, List<ISUser> user)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.AddModifyUser;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("user", user);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues removal of one user, carried under the same "user" key that AddOrModifyUser uses
        /// for a list. The controller tells the two apart by the command type.
        /// </summary>
        public override void RemoveUser(uint controllerID, ISUser user)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.RemoveUser;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("user", user);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues a ClearUsers command with no parameters for an AxisController.
        /// </summary>
        public void ClearUsers(uint controllerID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ClearUsers;
                    command.IPAddress = a1001.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues a FullDownloadUsers command carrying the complete user list under "user". Only
        /// the key is checked before the cast to AxisController.
        /// </summary>
        public void FullDownloadUsers(uint controllerID, List<ISUser> user)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.FullDownloadUsers;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("user", user);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }


        /// <summary>
        /// The pointID argument is not used: the command is built with point 0, and the schedules
        /// list is the only payload, under "schedules".
        /// </summary>
        public override void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<ISTimeSchedule> timeSchedules)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.AddModifyTimeSchedule;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("schedules", timeSchedules);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Unlike AddOrModifyTimeschedule, this passes pointID into the command along with the
        /// schedules to remove.
        /// </summary>
        public override void RemoveTimeSchedule(uint controllerID, ushort pointID, List<ISTimeSchedule> timeSchedules)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, pointID);
                    command.CommandType = ISCommandType.RemoveTimeSchedule;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("schedules", timeSchedules);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues ClearTimeSchedule with point 0 and no parameters.
        /// </summary>
        public void ClearTimeSchedule(uint controllerID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ClearTimeSchedule;
                    command.IPAddress = a1001.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }


        //ADD HOLIDAY
        public override void AddOrModifyHoliday(uint controllerID, ushort holidayGroup, List<ISHoliday> holidays)
        {
            // Queues one command carrying both the group number ("group") and its holidays
            // ("holidays"). Only the key is checked before the cast to AxisController.
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.AddModifyHolidayGroup;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("group", holidayGroup);
                    command.Parameters.Add("holidays", holidays);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        //REMOVE HOLIDAY
        public override void RemoveHoliday(uint controllerID, ushort pointID, List<ISHoliday> holidays)
        {
            // pointID is not used: the command has point 0 and carries only the holidays list
            // under "holidays", with no group number.
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.RemoveHolidayGroup;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("holidays", holidays);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Goes to the priority queue. CommandWatcher forwards it into the controller's separate
        /// priority queue, which the controller processes in its own task, apart from any long
        /// normal queue.
        /// </summary>
        public override void ChangeReaderMode(uint controllerID, ushort pointID, ISReaderMode mode)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, pointID);
                    command.CommandType = ISCommandType.ChangeReaderMode;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("mode", mode);
                    QueuePrioirtyCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues the subtractive schedules as one list under "schedules", the same key that
        /// time-schedule commands use; the command type tells them apart.
        /// </summary>
        public void AddOrModifySubtractiveSchedule(uint controllerID, List<AxisSubtractiveSchedule> schedules)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.AddModifySubtractiveSchedule;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("schedules", schedules);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Requests door status as a StatusUpdate command. The status comes back later as an event,
        /// not from this method.
        /// </summary>
        public void GetDoorStatus(uint controllerID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.StatusUpdate;
                    command.IPAddress = a1001.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Priority path like ChangeReaderMode. The mode travels under "mode", the same key the
        /// reader-mode command uses, and the command type tells the controller which enum it holds.
        /// </summary>
        public void ChangeDoorMode(uint controllerID, ushort pointID, AxisDoorMode mode)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, pointID);
                    command.CommandType = ISCommandType.ChangeDoorMode;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("mode", mode);
                    QueuePrioirtyCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// The event-ID form of the base contract does nothing here. Audit trails for Axis
        /// controllers are requested only through the DateTime overload below.
        /// </summary>
        public override void GetAuditTrail(uint controllerID, uint lastEventID)
        {
        }

        /// <summary>
        /// Queues a GetAuditTrail command with the start time under "start". Events found are
        /// delivered later through the event path.
        /// </summary>
        public void GetAuditTrail(uint controllerID, DateTime start)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GetAuditTrail;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("start", start);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// pointID is not used: the command has point 0, and the format list travels under
        /// "formats".
        /// </summary>
        public override void ModifyCardFormat(uint controllerID, ushort pointID, List<ISCardFormat> format)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.AddModifyCardFormat;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("formats", format);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues InitializePanel with the settings object under "controllerSettings", the same key
        /// that UpdatePanelSettings uses; the command type tells the two apart.
        /// </summary>
        public void InitializePanel(uint controllerID, AxisPanelSettings controllerSettings)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.InitializePanel;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("controllerSettings", controllerSettings);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// No type check: any registered controller type receives SetDateTime, and CommandWatcher
        /// forwards it to whichever of the three queue types the ID belongs to. The timezone string
        /// and DST flag are passed through unchanged.
        /// </summary>
        public void SetDateTime(uint controllerID, string timezone, bool adjustDST)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SetDateTime;
                    command.Parameters.Add("timezone", timezone);
                    command.Parameters.Add("adjustDST", adjustDST);
                    command.IPAddress = _webControllers[controllerID].Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues UpdatePanelSettings with the settings under "controllerSettings".
        /// </summary>
        public void UpdatePanelSettings(uint controllerID, AxisPanelSettings controllerSettings)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.UpdatePanelSettings;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("controllerSettings", controllerSettings);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Priority command addressed to the door's point ID, with no parameters. It bypasses the
        /// ordinary queue so an unlock is not stuck behind long downloads.
        /// </summary>
        public void MomentaryUnlockDoor(uint controllerID, ushort doorID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, doorID);
                    command.CommandType = ISCommandType.MomentaryUnlockDoor;
                    command.IPAddress = a1001.Address;
                    QueuePrioirtyCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues a single access level built from its ID ("AccessLevelID"), the door points
        /// ("points") and one schedule ("schedule"). Only the key is checked before the cast to
        /// AxisController.
        /// </summary>
        public void AddOrModifyAccessLevel(uint controllerID, ushort accessLevelID, ushort[] pointID, ISTimeSchedule schedule)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.AddModifyAccessLevel;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("points", pointID);
                    command.Parameters.Add("schedule", schedule);
                    command.Parameters.Add("AccessLevelID", accessLevelID);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Sends many access levels as one command under "AccessLevels", instead of one command per
        /// level as AddOrModifyAccessLevel does.
        /// </summary>
        public void BulkAddOrModifyAccessLevel(uint controllerID, List<AxisAccessLevel> accessLevels)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.BulkAddModifyAccessLevel;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("AccessLevels", accessLevels);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues removal of one access level, identified by its ID under "AccessLevelID".
        /// </summary>
        public void RemoveAccessLevel(uint controllerID, ushort accessLevelID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.RemoveAccessLevel;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("AccessLevelID", accessLevelID);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// The clear command carries an access-level list under "AccessLevels", the same key the
        /// bulk add uses.
        /// </summary>
        public void ClearAccessLevels(uint controllerID, List<AxisAccessLevel> accessLevels)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ClearAccessLevels;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("AccessLevels", accessLevels);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Only the file location string is queued under "FileLocation"; the file is neither opened
        /// nor checked here.
        /// </summary>
        public void UpgradeFirmware(uint controllerID, string fileLocation)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.UpgradeFirmware;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("FileLocation", fileLocation);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues ResetController with point 0 and no parameters for an AxisController.
        /// </summary>
        public void ResetController(uint controllerID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ResetController;
                    command.IPAddress = a1001.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// The path goes under the key "FileName", not "FileLocation" as in UpgradeFirmware. Only
        /// the key is checked before the cast to AxisController.
        /// </summary>
        public void ExportUserData(uint controllerID, string fileLocation)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ExportUserData;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("FileName", fileLocation);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Runs synchronously on the caller's thread and bypasses both queues, calling straight
        /// into the AxisController. It returns false for unknown IDs, other types, or any
        /// exception, so false does not tell those cases apart from "no sync performed".
        /// </summary>
        public bool CheckSyncStateUsers(uint controllerID, List<ISUser> users)
        {
            bool performedSync = false;
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    performedSync = a1001.CheckSyncStateUsers(users);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return performedSync;
        }

        /// <summary>
        /// Synchronous like CheckSyncStateUsers, for access levels; same false-on-anything-else
        /// rule.
        /// </summary>
        public bool CheckSyncStateAccessLevels(uint controllerID, List<AxisAccessLevel> acls)
        {
            bool performedSync = false;
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    performedSync = a1001.CheckSyncStateAccessLevels(acls);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return performedSync;
        }

        /// <summary>
        /// Synchronous like CheckSyncStateUsers, for time schedules; same false-on-anything-else
        /// rule.
        /// </summary>
        public bool CheckSyncStateTimeschedules(uint controllerID, List<ISTimeSchedule> timeSchedules)
        {
            bool performedSync = false;
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    performedSync = a1001.CheckSyncStateTimeschedules(timeSchedules);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
            return performedSync;
        }

        /// <summary>
        /// No type check: the command carries the base WebController's Address and goes to whatever
        /// controller type owns the ID. The macros list travels under "macros".
        /// </summary>
        public void AddTriggerAndMacro(uint controllerID, List<AxisTriggerAndMacro> macros)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.AddModifyTriggerMacro;
                    command.IPAddress = _webControllers[controllerID].Address;
                    command.Parameters.Add("macros", macros);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queues ClearTriggerMacro for any registered controller type, without a type check.
        /// </summary>
        public void ClearTriggersAndMacros(uint controllerID)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ClearTriggerMacro;
                    command.IPAddress = _webControllers[controllerID].Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Queued as a ChangeDoorModes command with the I/O number, I/O type and normally-open flag
        /// as separate parameters. ChangeIOType builds the same command type with a "definitions"
        /// list for A9188 units.
        /// </summary>
        public void ChangeIOMode(uint controllerID, uint ioNumber, IOType type, bool normallyOpen)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ChangeDoorModes;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("IONumber", ioNumber);
                    command.Parameters.Add("ioType", type);
                    command.Parameters.Add("NormallyOpen", normallyOpen);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// The relay number and desired state travel as "IONum" and "IsActive" on the ordinary
        /// queue. This overload is limited to AxisController.
        /// </summary>
        public void ChangeRelayState(uint controllerID, ushort ioNumber, bool isActive)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ChangeRelayState;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("IONum", ioNumber);
                    command.Parameters.Add("IsActive", isActive);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Does not queue anything: PulseRelay runs immediately on the caller's thread, so any
        /// delay in it blocks the caller.
        /// </summary>
        public void PulseA8004Relay(uint controllerID, ushort relayNumber, uint duration)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(A8004Controller))
                {
                    A8004Controller relayController = (A8004Controller)_webControllers[controllerID];
                    relayController.PulseRelay(relayNumber, duration);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Priority command carrying the virtual port number ("port") and desired state ("active").
        /// </summary>
        public void SetVirtualIO(uint controllerID, ushort virtualIO, bool activeVirtualIO)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SetVirtualIO;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("port", virtualIO);
                    command.Parameters.Add("active", activeVirtualIO);
                    QueuePrioirtyCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Priority command that sets the anti-passback area for one credential; the credential
        /// string and area number are passed through unchanged.
        /// </summary>
        public void SetAntipassback(uint controllerID, string credential, ushort area)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SetAPB;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("credential", credential);
                    command.Parameters.Add("area", area);
                    QueuePrioirtyCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Priority command that clears the anti-passback state for one credential.
        /// </summary>
        public void ResetAntipassback(uint controllerID, string credential)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(AxisController))
                {
                    AxisController a1001 = (AxisController)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ResetAPB;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("credential", credential);
                    QueuePrioirtyCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// A9188 only. The I/O definitions list travels under "definitions" as a ChangeDoorModes
        /// command, so the A9188 controller receives the same command type that ChangeIOMode uses
        /// for other units.
        /// </summary>
        public void ChangeIOType(uint controllerID, List<AxisIoDefinition> def)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(A9188Controller))
                {
                    A9188Controller a1001 = (A9188Controller)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ChangeDoorModes;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("definitions", def);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// A9188 overload: the definitions list is queued under the MomentaryUnlockDoor command
        /// type. The AxisController overload above uses ChangeRelayState instead.
        /// </summary>
        public void ChangeRelayState(uint controllerID, List<AxisIoDefinition> def)
        {
            try
            {
                if (_webControllers.ContainsKey(controllerID) && _webControllers[controllerID].GetType() == typeof(A9188Controller))
                {
                    A9188Controller a1001 = (A9188Controller)_webControllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.MomentaryUnlockDoor;
                    command.IPAddress = a1001.Address;
                    command.Parameters.Add("definitions", def);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        //****************************************************************************************
        // INTERNAL METHODS
        //****************************************************************************************

        internal void CompletedPersonnelDownload()
        {
            try
            {
                // The decrement has no lower bound, so a call with no matching increment leaves
                // the count below zero.
                CurrentSimultaneousPersonnelDownload--;
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, "AxisManager.Instance.CompletedPersonnelDownload()", "Failed to decrement", ex);
            }
        }

        internal void AddCredentialInfo(string token, string cardNumber)
        {
            try
            {
                // A repeated token overwrites the card number stored for it, so the cache always
                // holds the most recent value. A null token throws inside ConcurrentDictionary,
                // and the exception is caught and logged.
                _credentialInfo.AddOrUpdate(token, cardNumber, (key, oldvaule) => cardNumber);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, "AxisManager.Instance.AddCredentialInfo()", "Attempting to add to the credential cache", ex);
            }
        }

        internal string GetCredentialInfo(string token)
        {
            string cardNumber = string.Empty;
            try
            {
                // On a miss, TryGetValue sets its out argument to null, replacing the empty-string
                // start value. Callers therefore get null, not "", for an unknown token.
                _credentialInfo.TryGetValue(token, out cardNumber);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, "AxisManager.Instance.GetCredentialInfo()", "Attempting to get from the credential cache", ex);
            }
            return cardNumber;
        }

        internal void RemoveCredentialInfo(string token)
        {
            string cardNumber = string.Empty;
            try
            {
                // Removing a token that is not present does nothing and raises no error; the
                // removed card number is discarded.
                _credentialInfo.TryRemove(token, out cardNumber);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, "AxisManager.Instance.RemoveCredentialInfo()", "Attempting to remove from the credential cache", ex);
            }
        }

        /// <summary>
        /// Allows the use of the useUnsafeHeaderParsing option
        /// </summary>
        private void EnableUnsafeHeaderParsing()
        {
            try
            {
                // Reaches the internal System.Net configuration object through reflection and sets
                // its useUnsafeHeaderParsing field, the same switch as the useUnsafeHeaderParsing
                // configuration setting. HttpWebRequest then accepts device responses whose
                // headers break strict HTTP rules. Each lookup is null-checked, so if a type,
                // property or field is missing on the running framework, nothing changes and
                // nothing is logged.
                Assembly aNetAssembly = Assembly.GetAssembly(typeof(System.Net.Configuration.SettingsSection));
                if (aNetAssembly != null)
                {
                    Type aSettingsType = aNetAssembly.GetType("System.Net.Configuration.SettingsSectionInternal");
                    if (aSettingsType != null)
                    {
                        // Section is a non-public static property, so InvokeMember with a null
                        // target and no arguments returns the process-wide settings instance.
                        // Changing that instance affects every request in the process, not only
                        // those to controllers.
                        object anInstance = aSettingsType.InvokeMember("Section", BindingFlags.Static | BindingFlags.GetProperty | BindingFlags.NonPublic, null, null, new object[] { });
                        if (anInstance != null)
                        {
                            FieldInfo aUseUnsafeHeaderParsing = aSettingsType.GetField("useUnsafeHeaderParsing", BindingFlags.NonPublic | BindingFlags.Instance);
                            if (aUseUnsafeHeaderParsing != null)
                            {
                                aUseUnsafeHeaderParsing.SetValue(anInstance, true);
                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }

        }

        /// <summary>
        /// Required by the base class but never scheduled; the timer uses the overload that takes a
        /// state object.
        /// </summary>
        protected override void CommandWatcher()
        {
        }

        /// <summary>
        /// Handles State Machine commands and responses
        /// </summary>
        protected void CommandWatcher(object placeholderObject)
        {
            // Each tick works in three stages. It drains the shared command queue, then the shared
            // priority queue, forwarding each command to its controller. Then it walks every
            // controller and starts a processing task where one is needed. An exception in any
            // stage ends the tick after logging, and the next tick begins again from the first
            // stage.
            try
            {
                bool done = false;
                while (!done)
                {
                    ISCommand command = null;
                    // Only the dequeue happens under _commandLock. Forwarding happens outside the
                    // lock, so callers queueing new commands are not held up by it. Commands
                    // queued while the loop runs are picked up in the same pass.
                    lock (_commandLock)
                    {
                        // When active is false, the loop ends at once and commands stay queued
                        // until a later tick finds the flag set.
                        if (active && _commandQueue.Count > 0)
                        {
                            command = DequeueCommand();
                        }
                        else
                        {
                            done = true;
                        }
                    }
                    // A command whose controller was removed after it was queued is logged and
                    // dropped here. A registered ID whose type matches none of the three branches
                    // drops the command with no log entry.
                    if (command != null && _webControllers.ContainsKey(command.ControllerID))
                    {
                        if (_webControllers[command.ControllerID].GetType() == typeof(AxisController))
                        {
                            ((AxisController)_webControllers[command.ControllerID]).QueueCommand(command);
                        }
                        else if (_webControllers[command.ControllerID].GetType() == typeof(A8004Controller))
                        {
                            ((A8004Controller)_webControllers[command.ControllerID]).QueueCommand(command);
                        }
                        else if (_webControllers[command.ControllerID].GetType() == typeof(A9188Controller))
                        {
                            ((A9188Controller)_webControllers[command.ControllerID]).QueueCommand(command);
                        }
                    }
                    else if (command != null)
                    {
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, "Controller " + command.ControllerID + " does not exist. Command " + command.CommandType + " ignored.");
                    }
                }

                done = false;
                while (!done)
                {
                    ISCommand pCommand = null;
                    // Priority commands are only ever forwarded to AxisControllers. For an A8004
                    // or A9188 ID the command is dropped with no log entry, because the ID exists
                    // and so the "does not exist" branch is never reached.
                    if (active && _priorityQueue.Count > 0)
                    {
                        pCommand = DequeuePriorityCommand();
                    }
                    else
                    {
                        done = true;
                    }
                    if (pCommand != null && _webControllers.ContainsKey(pCommand.ControllerID))
                    {
                        if (_webControllers[pCommand.ControllerID].GetType() == typeof(AxisController))
                        {
                            ((AxisController)_webControllers[pCommand.ControllerID]).QueuePriorityCommand(pCommand);
                        }
                    }
                    else if (pCommand != null)
                    {
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, "Controller " + pCommand.ControllerID + " does not exist. Priority Command " + pCommand.CommandType + " ignored.");
                    }
                }

                // ToList snapshots the IDs so controllers added or removed during the walk cannot
                // break the enumeration.
                foreach (uint controllerID in _webControllers.Keys.ToList<uint>())
                {
                    WebController controller = (WebController)_webControllers[controllerID];
                    if (controller.GetType() == typeof(AxisController))
                    {
                        AxisController a1001 = (AxisController)controller;

                        // The priority check comes before the normal check, so in the same tick
                        // the priority task is started first.
                        if (a1001.NeedsProcessPriorityQueue())
                        {
                            // The flag is set on the watcher thread before the task is started, so
                            // from this point IsProcessing and later ticks see the controller as
                            // busy, even before the task has actually begun running.
                            a1001.ProcessingPriorityQueue = true;
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, String.Format("{0} - {1} -  A1001 ProcessingPriorityQueue Changed : {2}  ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controller.Address, a1001.ProcessingPriorityQueue));
                            // TaskScheduler.Default places the work on the thread pool regardless
                            // of the current scheduler, which is why Start raised the pool's
                            // minimum threads. The task is not awaited, and nothing here observes
                            // its exceptions.
                            Task.Factory.StartNew(a1001.ProcessPriorityQueue, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                        }

                        if (a1001.NeedsProcessQueue())
                        {
                            a1001.ProcessingQueue = true;
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, String.Format("{0} - {1} -  A1001 ProcessingQueue Changed : {2}  ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controller.Address, a1001.ProcessingQueue));
                            Task.Factory.StartNew(a1001.ProcessQueues, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                        }
                    }
                    else if (controller.GetType() == typeof(A8004Controller))
                    {
                        A8004Controller r8004 = (A8004Controller)controller;

                        // A8004 and A9188 units have only the normal queue, so only ProcessQueues
                        // is started for them, following the same flag-then-start order.
                        if (r8004.NeedsProcessQueue())
                        {
                            r8004.ProcessingQueue = true;
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, String.Format("{0} - {1} -  A8004 ProcessingQueue Changed : {2}  ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controller.Address, r8004.ProcessingQueue));
                            Task.Factory.StartNew(r8004.ProcessQueues, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                        }
                    }
                    else if (controller.GetType() == typeof(A9188Controller))
                    {
                        A9188Controller r9188 = (A9188Controller)controller;
                        if (r9188.NeedsProcessQueue())
                        {
                            r9188.ProcessingQueue = true;
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, String.Format("{0} - {1} -  A9188 ProcessingQueue Changed : {2}  ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controller.Address, r9188.ProcessingQueue));
                            Task.Factory.StartNew(r9188.ProcessQueues, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// APM completion callback: it expects AsyncState to be the ProcessControllerQueue delegate
        /// that was started with BeginInvoke and calls EndInvoke to finish that call. Any
        /// exception, including a wrong AsyncState type, is swallowed.
        /// </summary>
        protected override void FinishedProcessingQueue(IAsyncResult ar)
        {
            try
            {
                var result = (ProcessControllerQueue)ar.AsyncState;
                result.EndInvoke(ar);
            }
            catch { }
        }

        private void AddMessageToQueue(object sender, ISMessageArgs e)
        {
            // Events from all controllers pass through this lock, so HandleControllerEvent sees
            // them one at a time even though controllers raise them on their own threads.
            lock (_responseLock)
            {
                // LogLevel is a flag set, so each result is written only when the Response bit is
                // on. This avoids building one log string per result key when it is off.
                if ((Logger.Instance.LogLevel & ISLoggingLevel.Response) == ISLoggingLevel.Response)
                {
                    foreach (string key in e.message.results.Keys)
                    {
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Response, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + "AxisManager Received Event - " + e.message.IPAddress + " - " + key + " - " + e.message.results[key]);
                    }
                }
                // Hands over the original event args with this manager as sender, so events appear
                // to come from the manager, not the controller. RemoveController's synthetic
                // offline message follows the same path.
                HandleControllerEvent(this, e);
            }
        }
    }
}
