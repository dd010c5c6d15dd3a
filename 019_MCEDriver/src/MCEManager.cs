/*
 * Holds the single manager instance that owns the controller connections and feeds them commands.
 * The public credential and map methods wrap their arguments in a UCommand and queue it only for a
 * known controller id. A one-shot timer runs CommandWatcher. Each pass drains the shared queue
 * under _commandLock, hands each command to its controller's own queue, starts ProcessQueues on
 * the thread pool for controllers that need it, and re-arms the timer for 100 ms later.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using UCommon;
using UCommon.Base;

namespace MCEDriver
{
    public class MCEManager : MCEManagerBase
    {
        /// <summary>
        /// Created with the class, so Instance never returns null and every caller shares one
        /// controller table.
        /// </summary>
        static MCEManager _instance = new MCEManager();
        static readonly int TIMER_START_DELAY = 5000;
        /// <summary>
        /// Delay in milliseconds between the end of one CommandWatcher pass and the start of the
        /// next.
        /// </summary>
        static readonly int COMMANDWATCHER_HEARTBEAT = 100;
        private readonly Object _commandWatcherLock = new Object();
        private bool _UCommandWatcherInProgress = false;

        private bool ProcessingCommandWatcher
        {
            get
            {
                lock (_commandWatcherLock)
                {
                    return _UCommandWatcherInProgress;
                }
            }
            set
            {
                lock (_commandWatcherLock)
                {
                    _UCommandWatcherInProgress = value;
                }
            }
        }

        public static MCEManager Instance
        {
            get { return _instance; }
        }

        public override void Resume()
        {
        }

        public override void Pause()
        {
        }

        /// <summary>
        /// The first pass runs 5 s after Start. From then on CommandWatcher schedules itself only
        /// after it finishes, so passes never overlap.
        /// </summary>
        public override void Start()
        {
            // Create watchers
            Logger.Error("Starting MCEManager thread...");
            running = true;

            commandWatcherCallback = Instance.CommandWatcher;
            _commandWatcherTimer = new System.Threading.Timer(commandWatcherCallback, null, TIMER_START_DELAY, -1);
        }

        public override void Stop()
        {
            base.Stop();

            // Each registered controller is disconnected after base.Stop, but it stays in the
            // table.
            foreach (UBaseController c in _controllers.Values)
            {
                c.Disconnect();
            }
        }

        protected override void CommandWatcher(object placeholderObject)
        {
            try
            {
                Logger.Trace(" Commandwatcher timer called");
                var isDone = false;

                // Commands are dequeued one at a time under the lock, so producers can queue
                // between steps. A command whose controller id is not in the table is dequeued and
                // dropped. When the manager is not active the queue is left alone, but controller
                // queues below are still checked.
                while (!isDone)
                {
                    UCommand uCommand = null;

                    lock (_commandLock)
                    {
                        if (active && _commandQueue.Count > 0)
                            uCommand = DequeueCommand();
                        else
                            isDone = true;
                    }

                    /** We are adding a command for a talbe controller */
                    if (uCommand != null && _controllers.ContainsKey(uCommand.ControllerID))
                    {
                        ((MCEController)_controllers[uCommand.ControllerID]).QueueCommand(uCommand);
                    }
                }

                // The loop walks a copy of the ids rather than the live key collection.
                var controllerIDList = _controllers.Keys.ToList();

                foreach (var controllerID in controllerIDList)
                {
                    var controller = (MCEController)_controllers[controllerID];

                    if (controller.NeedsProcessQueue())
                    {
                        Logger.Trace(String.Format("Controller:{0} - Address:{1}-  Processing Queue Changed : {2}  ", controller.ControllerID, controller.Address, controller.ProcessingQueue));

                        // ProcessQueues runs on the default scheduler and is not awaited, so one
                        // slow controller does not delay the heartbeat.
                        Task.Factory.StartNew(controller.ProcessQueues, System.Threading.CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                // Re-arming in finally keeps the heartbeat going even after an exception.
                _commandWatcherTimer.Change(COMMANDWATCHER_HEARTBEAT, -1);
            }
        }

        /// <summary>
        /// Returns false and changes nothing for an id already present. The event handler is
        /// attached before Connect, so events raised while connecting reach HandleControllerEvent.
        /// </summary>
        public override bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, object> parameters)
        {
            bool result = false;

            if (!_controllers.ContainsKey(controllerID))
            {
                var controller = new MCEController(controllerID, ipAddress, port);
                _controllers.Add(controllerID, controller);

                /** Let the driver know when the controller receives data */
                controller.EventAvailable += HandleControllerEvent;

                /** Start a connection */
                controller.Connect();

                result = true;
            }

            return result;
        }

        /// <summary>
        /// ReadType tags where the read came from: 1 is a turnstile, 2 a floor reader and 3 a car.
        /// Calls for an unknown controller id are ignored silently.
        /// </summary>
        public void CredentialPresentedFloor(uint controllerID, bool accessGranted, uint userId, byte floorId, byte readerId, bool frontReader, List<ElevatorFloor> floors)
        {
            if (_controllers.ContainsKey(controllerID))
            {
                var command = new UCommand { ControllerID = controllerID };
                command.CommandType = UCommandType.CredentialPresented;
                command.Parameters.Add("AccessGranted", accessGranted);
                command.Parameters.Add("ReadType", 2);
                command.Parameters.Add("UserId", userId);
                command.Parameters.Add("FloorId", floorId);
                command.Parameters.Add("ReaderId", readerId);
                command.Parameters.Add("FrontReader", frontReader);
                command.Parameters.Add("Floors", floors);
                QueueCommand(command);
            }
        }

        public void CredentialPresentedCar(uint controllerID, bool accessGranted, uint userId, byte carId, bool frontReader, List<ElevatorFloor> floors)
        {
            if (_controllers.ContainsKey(controllerID))
            {
                var command = new UCommand { ControllerID = controllerID };
                command.CommandType = UCommandType.CredentialPresented;
                command.Parameters.Add("AccessGranted", accessGranted);
                command.Parameters.Add("ReadType", 3);
                command.Parameters.Add("UserId", userId);
                // The car number travels under the GroupId key.
                command.Parameters.Add("GroupId", carId);
                command.Parameters.Add("FrontReader", frontReader);
                command.Parameters.Add("Floors", floors);
                QueueCommand(command);
            }
        }

        public void CredentialPresentedTurnstile(uint controllerID, bool accessGranted, uint userId, byte floorId, byte readerId, bool frontReader, byte destinationFloor, bool destFront, byte flags)
        {
            if (_controllers.ContainsKey(controllerID))
            {
                var command = new UCommand { ControllerID = controllerID };
                command.CommandType = UCommandType.CredentialPresented;
                command.Parameters.Add("AccessGranted", accessGranted);
                command.Parameters.Add("ReadType", 1);
                command.Parameters.Add("UserId", userId);
                command.Parameters.Add("FloorId", floorId);
                command.Parameters.Add("ReaderId", readerId);
                command.Parameters.Add("FrontReader", frontReader);
                command.Parameters.Add("DestinationFloor", destinationFloor);
                command.Parameters.Add("DestinationFront", destFront);
                command.Parameters.Add("UserFlags", flags);
                QueueCommand(command);
            }
        }

        public void SetMap(uint controllerID, MCEMapType map, List<ElevatorFloor> floors)
        {
            if (_controllers.ContainsKey(controllerID))
            {
                var command = new UCommand { ControllerID = controllerID };
                command.CommandType = UCommandType.SetMap;
                command.Parameters.Add("MapType", map);
                command.Parameters.Add("FloorMap", floors);
                QueueCommand(command);
            }
        }

        /// <summary>
        /// Must follow AddController for the same id, because an unknown id is ignored.
        /// </summary>
        public void SetFloorNumber(uint controllerID, int numFloors)
        {
            if (_controllers.ContainsKey(controllerID))
            {
                var controller = (MCEController)_controllers[controllerID];
                controller.NumberFloors = numFloors;
            }
        }


        protected override void FinishedProcessingQueue(IAsyncResult ar)
        {
        }

        public override bool RemoveController(uint controllerID)
        {
            return false;
        }


        protected override void ProcessHttpRequest(System.Net.HttpListenerContext context)
        {
        }


    }
}
