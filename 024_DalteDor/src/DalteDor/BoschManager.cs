/*
 * Acts as a single, shared manager for Bosch panels. It turns high-level requests into ISCommand
 * objects and hands them to the right panel. Each public request method checks that the controller
 * ID is a registered BoschPanel, builds one or more commands tagged with a DataRequestType or
 * CommandType, and appends them to the inherited _commandQueue under _commandLock. After Start, a
 * timer fires CommandWatcher. Each tick drains that shared queue into the per-panel queues through
 * QueueCommand, then starts a ProcessQueues task for any panel that reports it needs one. Events
 * raised by panels come back through AddMessageToQueue, which logs them and forwards them to the
 * inherited HandleControllerEvent.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using IS2000Common;
using System.Collections.Concurrent;
using DalteDor.Enums;

namespace DalteDor
{
    /// <summary>
    /// Relies on state inherited from Manager: the _controllers dictionary keyed by controller ID,
    /// the _commandQueue guarded by _commandLock, _controllerLock, _responseLock and the running
    /// and active flags.
    /// </summary>
    public class BoschManager : Manager
    {
        /// <summary>
        /// Milliseconds Start waits before the first CommandWatcher tick; after that the timer
        /// repeats at COMMANDWATCHER_HEARTBEAT.
        /// </summary>
        private static readonly int TIMER_START_DELAY = 5000;
        private static readonly int COMMANDWATCHER_HEARTBEAT = 500; //milliseconds between each check of the command watcher

        /// <summary>
        /// Created once during type initialization; the private constructor below keeps any other
        /// instance from being made, so every caller shares the same controller dictionary and
        /// command queue.
        /// </summary>
        private static readonly BoschManager _instance = new BoschManager();
        public static BoschManager Instance
        {
            get
            {
                return _instance;
            }
        }

        /// <summary>
        /// Holds the delegate bound to CommandWatcher(object), which matches the TimerCallback
        /// signature.
        /// </summary>
        private TimerCallback commandPollerCallback;
        /// <summary>
        /// Kept in a field so the timer stays referenced; a System.Threading.Timer with no live
        /// reference can be garbage collected and stop firing.
        /// </summary>
        private Timer _commandPollTimer;

        private BoschManager()
        {
           
        }

        /// <summary>
        /// Marks the manager running, starts the command timer and raises the thread-pool minimums.
        /// Panels can be added before or after this call, but no queued command reaches a panel
        /// until the timer created here starts ticking.
        /// </summary>
        public override void Start()
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Starting BoschManager thread...");
            this.running = true;
            // Instance is this same singleton, so the timer calls back into this object's
            // CommandWatcher overload that takes an object.
            this.commandPollerCallback = Instance.CommandWatcher;
            // First tick comes 5000 ms after Start, then one every 500 ms on thread-pool threads.
            // A tick that runs longer than 500 ms can overlap the next one, which is one reason
            // queue access in CommandWatcher is locked.
            this._commandPollTimer = new Timer(commandPollerCallback, null, BoschManager.TIMER_START_DELAY, BoschManager.COMMANDWATCHER_HEARTBEAT);

            //ThreadPool Contention
            int workerThreads;
            // The pool minimums are read, multiplied by four and read back. For example, 8 worker
            // and 8 completion-port threads become 32 each, so the pool can create that many
            // threads on demand before it starts throttling new ones. This matters because each
            // panel's ProcessQueues runs as a separate pool task.
            int portThreads;

            //get the current min value
            ThreadPool.GetMinThreads(out workerThreads, out portThreads);
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Starting GetMinThreads() WorkerThreads:" + workerThreads.ToString() + " CompletitionPortThreads" + portThreads.ToString());

            //set the min value to a higher number
            ThreadPool.SetMinThreads(workerThreads * 4, portThreads * 4);

            //get the current min value
            ThreadPool.GetMinThreads(out workerThreads, out portThreads);

            // Logs the minimums after SetMinThreads. If the runtime rejects the new values, for
            // example when they exceed the pool maximums, SetMinThreads returns false without
            // changing anything, and this line repeats the first log's numbers.
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Starting GetMinThreads() WorkerThreads:" + workerThreads.ToString() + " CompletitionPortThreads" + portThreads.ToString());
        }

        /// <summary>
        /// Does nothing; the timer keeps ticking.
        /// </summary>
        public override void Pause()
        {
        }

        /// <summary>
        /// Does nothing; pairs with the empty Pause.
        /// </summary>
        public override void Resume()
        {
        }

        /// <summary>
        /// needed to be overriden
        /// </summary>
        public override bool AddController(string ipAddress, int port, uint controllerID)
        {
            // Always returns false and registers nothing. The base signature has no pass code, so
            // panels must be added through the four-argument overload below.
            return false;
        }

        /// <summary>
        /// Registers and connects a BoschPanel under controllerID. It returns true when a new panel
        /// was created, and false when the ID is already present or construction fails.
        /// </summary>
        public bool AddController(uint controllerID, string ipAddress, int port, string passCode)
        {
            bool added = false;

            try
            {
                lock (_controllerLock)
                {
                    // Checking and adding inside _controllerLock keeps two concurrent calls with
                    // the same ID from both creating a panel. A duplicate ID leaves the existing
                    // panel untouched.
                    if (!_controllers.ContainsKey(controllerID))
                    {
                        BoschPanel bp = new BoschPanel(controllerID, ipAddress, port, passCode);
                        _controllers.Add(controllerID, bp);
                        // The handler is attached before Connect, so events the panel raises while
                        // connecting already reach AddMessageToQueue.
                        bp.EventAvailable += new ISEventHandler(this.AddMessageToQueue);
                        // The result is set before Connect. If Connect throws, the exception is
                        // logged, the panel stays in _controllers with its handler attached, and
                        // the method still returns true.
                        added = true;
                        bp.Connect();
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }

            return added;
        }

        /// <summary>
        /// Unregisters a panel, disconnects it and detaches the event handler. It returns true when
        /// controllerID was not registered at all, and false only when one of the steps throws.
        /// </summary>
        public override bool RemoveController(uint controllerID)
        {
            bool removed = true;

            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    // The cast throws if the entry is some other Controller type. The catch then
                    // returns false, and the entry stays in the dictionary because Remove has not
                    // run yet.
                    BoschPanel ap = (BoschPanel)_controllers[controllerID];
                    _controllers.Remove(controllerID);
                    ap.Disconnect();
                    // A fresh delegate still detaches the original one, because delegates compare
                    // equal when target and method match.
                    ap.EventAvailable -= new ISEventHandler(this.AddMessageToQueue);
                }
            }
            catch
            {
                removed = false;
            }

            return removed;
        }

        /// <summary>
        /// Parameterless overload required by the base class; it does nothing, since the timer
        /// calls the overload below.
        /// </summary>
        protected override void CommandWatcher()
        {
        }

        //assigned to the timer to hand queued commands to their panels
        protected override void CommandWatcher(object placeholderObject)
        {
            // Each tick has two phases. First, drain the shared queue into per-panel queues.
            // Second, start queue processing on each panel that asks for it. Any exception ends
            // the current tick, is logged, and the next tick starts over.
            try
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.COMMANDWATCHER, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " Commandwatcher timer called");

                // Commands are taken one per lock acquisition, so producers calling the request
                // methods are blocked only briefly and can keep enqueuing while the drain runs.
                bool empty = false;
                while (!empty)
                {
                    ISCommand cmd = null;

                    //lock the command queue to get an item
                    lock (_commandLock)
                    {
                        //get a command when we have a command to process and the manager is active
                        if (active && _commandQueue.Any())
                        {
                            // While active is false, nothing is dequeued and commands wait in the
                            // shared queue until a later tick finds the manager active.
                            cmd = _commandQueue.Dequeue();
                        }
                        //if we are no longer active or our queue is empty exit the loop
                        else
                        {
                            empty = true;
                        }
                    }


                    // A command for an unknown controller ID is logged at MAJOR and dropped. A
                    // command whose controller is registered but is not exactly a BoschPanel is
                    // dropped without a log, because GetType is compared for equality and so
                    // subclasses do not match.
                    if (cmd != null && _controllers.ContainsKey(cmd.ControllerID))
                    {
                        //we got a command
                        if (_controllers[cmd.ControllerID].GetType() == typeof(BoschPanel))
                        {
                            BoschPanel ac = (BoschPanel)_controllers[cmd.ControllerID];
                            // Commands reach each panel in the order they were dequeued, so a
                            // request method's sequence (ResetCount, item requests, final Echo)
                            // arrives in order unless another caller's commands were enqueued
                            // between them.
                            ac.QueueCommand(cmd);
                        }
                    }
                    else if (cmd != null)
                    {
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.MAJOR, "Controller " + cmd.ControllerID.ToString() + " does not exist. Command " + cmd.CommandType.ToString() + " ignored.");
                    }
                }

                //find any controllers that aren't waiting for response and process the queue immediately
                foreach (uint controllerID in _controllers.Keys.ToList())
                {
                    // The loop walks a copy of the keys taken with ToList, so AddController or
                    // RemoveController on another thread cannot invalidate the enumeration itself.
                    Controller controller = _controllers[controllerID];
                    if (controller.GetType() == typeof(BoschPanel))
                    {
                        BoschPanel ac = (BoschPanel)controller;

                        // What counts as needing processing is decided by the panel; this loop
                        // only acts on the answer.
                        if (ac.NeedsProcessQueue())
                        {
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.COMMANDWATCHER, string.Format("{0} - {1} -  BoschPanel ProcessQueues Called  ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controller.Address));

                            // The flag is set on the timer thread before the task is queued, so it
                            // is already true by the time ProcessQueues begins running.
                            ac.ProcessQueueCalled = true;
                            // ProcessQueues runs on the default scheduler without cancellation, so
                            // each panel's queue is worked off in parallel and this tick returns
                            // without waiting for it.
                            Task.Factory.StartNew(ac.ProcessQueues, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                        }
                    }
                }



            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Does nothing; required by the base class.
        /// </summary>
        protected override void FinishedProcessingQueue(IAsyncResult ar)
        {
        }

        //logs events raised by the panels and passes them on to the base manager
        private void AddMessageToQueue(object sender, ISMessageArgs e)
        {

            // Holding _responseLock means events from different panels, which may arrive on
            // different threads, are logged and passed to HandleControllerEvent one at a time.
            lock (_responseLock)
            {
                // The log level is treated as a bit mask. The results are logged only when every
                // bit of RECEIVE is also set in the current level, and in that case one line is
                // written for each key and value pair in the event's results.
                if (((int)Logger.Instance.LogLevel & (int)ISLoggingLevel.RECEIVE) == (int)ISLoggingLevel.RECEIVE)
                {
                    foreach (String cmpEvent in e.message.results.Keys)
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.RECEIVE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - BoschManager Received Event - " + e.message.IPAddress + " - " + cmpEvent + " - " + e.message.results[cmpEvent]);
                }

                // Forwards the event with this manager as sender, so consumers of the base class
                // see it as coming from the manager.
                HandleControllerEvent(this, e);
            }
        }

        #region Default Controller Methods

        /// <summary>
        /// Queues one SetDateTime command with DateType LOCAL for the panel. Unknown IDs and
        /// controllers of other types are ignored silently, as in the other request methods.
        /// </summary>
        public void SetDateTime(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SetDateTime;
                    // Parameters is keyed by name, and each command is freshly constructed, so
                    // adding the same key twice cannot happen here.
                    command.Parameters.Add("DateType", "LOCAL");
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues a SetOutput command. The caller's output number and relay state pass through
        /// unchanged; range checks, if any, happen in the panel.
        /// </summary>
        public void SetOutput(uint controllerID, ushort outputNumber, Boolean relayActive)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SetOutput;
                    command.Parameters.Add("OutputNumber", outputNumber);
                    command.Parameters.Add("Active", relayActive);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Asks the panel for the text of every output. It queues a ResetCount carrying the output
        /// count, then one OutputText request per output, then an Echo carrying success and failure
        /// event strings. For example, with NumberOfOutputs = 3 it queues five commands:
        /// ResetCount(3), OutputText for IDs 1, 2 and 3, then Echo.
        /// </summary>
        public void GetOutputText(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "ResetCount");
                    // The count equals the number of item requests queued below, so the Echo
                    // trails exactly that many requests.
                    command.Parameters.Add("count", (int)boschPanel.NumberOfOutputs);
                    PutInQueue(command);

                    // Output IDs are 1-based and run up to and including NumberOfOutputs; with
                    // zero outputs only ResetCount and Echo are queued.
                    for (int i = 1; i <= boschPanel.NumberOfOutputs; i++)
                    {
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("OutputID", (ushort)i);
                        command.Parameters.Add("DataRequestType", "OutputText");
                        command.IPAddress = boschPanel.Address;

                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(command);
                        }
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "Echo");
                    // Both event strings embed the current local time to the second and the
                    // controller ID, separated by pipes; here the success and failure strings are
                    // identical.
                    command.Parameters.Add("SuccessEvent", string.Format("SE090|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    command.Parameters.Add("FailedEvent", string.Format("SE090|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    PutInQueue(command);

                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues one write of the given text to a single output; outputID and outputText are
        /// passed as given.
        /// </summary>
        public void SetOutputText(uint controllerID, ushort outputID, String outputText)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "OutputText");
                    command.Parameters.Add("OutputID", outputID);
                    command.Parameters.Add("OutputText", outputText);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Same three-stage pattern as GetOutputText, applied to points. It queues ResetCount with
        /// NumberOfPoints, one PointText request per point ID from 1 to NumberOfPoints, then an
        /// Echo whose event strings carry the time and controller ID.
        /// </summary>
        public void GetPointText(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "ResetCount");
                    command.Parameters.Add("count", (int)boschPanel.NumberOfPoints);
                    PutInQueue(command);

                    for (int i = 1; i <= boschPanel.NumberOfPoints; i++)
                    {
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("PointID", (ushort)i);
                        command.Parameters.Add("DataRequestType", "PointText");
                        command.IPAddress = boschPanel.Address;
                        PutInQueue(command);
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "Echo");
                    command.Parameters.Add("SuccessEvent", string.Format("SE081|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    command.Parameters.Add("FailedEvent", string.Format("SE081|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    PutInQueue(command);

                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues one write of pointText to the point numbered pointID.
        /// </summary>
        public void SetPointText(uint controllerID, ushort pointID, String pointText)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "PointText");
                    command.Parameters.Add("PointID", pointID);
                    command.Parameters.Add("PointText", pointText);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues a BypassPoint command for the given point number.
        /// </summary>
        public void BypassPoint(uint controllerID, ushort pointToBypass)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.BypassPoint;
                    command.Parameters.Add("PointNumber", pointToBypass);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues an UnbypassPoint command; the parameter keeps the name pointToBypass but holds
        /// the point to restore.
        /// </summary>
        public void UnbypassPoint(uint controllerID, ushort pointToBypass)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.UnbypassPoint;
                    command.Parameters.Add("PointNumber", pointToBypass);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues a SilenceArea command for one area number.
        /// </summary>
        public void SilenceArea(uint controllerID, ushort areaToSilence)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SilenceArea;
                    command.Parameters.Add("AreaNumber", areaToSilence);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues an ArmArea command; the BoschAreaMode value is stored in the parameters as the
        /// enum itself, and the panel reads it from there.
        /// </summary>
        public void ArmArea(uint controllerID, ushort area, BoschAreaMode mode)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.ArmArea;
                    command.Parameters.Add("AreaToArm", area);
                    command.Parameters.Add("Mode", mode);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Same pattern as GetOutputText, applied to areas, with area IDs from 1 to NumberOfAreas.
        /// This method has no try/catch, so an exception while building or queuing commands reaches
        /// the caller, and any commands already queued stay queued.
        /// </summary>
        public void GetAreaText(uint controllerID)
        {
            if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
            {
                BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                command.Parameters.Add("DataRequestType", "ResetCount");
                command.Parameters.Add("count", (int) boschPanel.NumberOfAreas);
                PutInQueue(command);

                for (int i = 1; i <= boschPanel.NumberOfAreas; i++)
                {
                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("AreaID", (ushort)i);
                    command.Parameters.Add("DataRequestType", "AreaText");
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }

                command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                command.Parameters.Add("DataRequestType", "Echo");
                command.Parameters.Add("SuccessEvent", string.Format("SE088|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                command.Parameters.Add("FailedEvent", string.Format("SE088|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                PutInQueue(command);

            }
        }

        /// <summary>
        /// Queues one write of areaName to the area numbered areaID under the AreaText key.
        /// </summary>
        public void SetAreaText(uint controllerID, ushort areaID, String areaName)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "AreaText");
                    command.Parameters.Add("AreaID", areaID);
                    command.Parameters.Add("AreaText", areaName);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues a SETDOORSTATE command; the BoschDoorState value is stored in the parameters as
        /// the enum.
        /// </summary>
        public void SetDoorState(uint controllerID, ushort doorID, BoschDoorState mode)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SETDOORSTATE;
                    command.Parameters.Add("DoorID", doorID);
                    command.Parameters.Add("DoorState", mode);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Same pattern as GetOutputText, applied to doors, with door IDs from 1 to NumberOfDoors,
        /// followed by an Echo with its own event strings.
        /// </summary>
        public void GetDoorText(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "ResetCount");
                    command.Parameters.Add("count", (int)boschPanel.NumberOfDoors);
                    PutInQueue(command);

                    for (int i = 1; i <= boschPanel.NumberOfDoors; i++)
                    {
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("DoorID", (ushort)i);
                        command.Parameters.Add("DataRequestType", "DoorText");
                        command.IPAddress = boschPanel.Address;

                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(command);
                        }
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "Echo");
                    command.Parameters.Add("SuccessEvent", string.Format("SE089|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    command.Parameters.Add("FailedEvent", string.Format("SE089|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    PutInQueue(command);

                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Same pattern, applied to schedules. The loop counter is a ushort, so each SkedID
        /// parameter is a ushort without a cast, matching the other ID parameters.
        /// </summary>
        public void GetSkedInfo(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];
                    
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "ResetCount");
                    command.Parameters.Add("count", (int)boschPanel.NumberOfSkeds);
                    PutInQueue(command);

                    for (ushort i = 1; i <= boschPanel.NumberOfSkeds; i++)
                    {
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("DataRequestType", "SkedInfo");
                        command.Parameters.Add("SkedID", i);
                        command.IPAddress = boschPanel.Address;
                        PutInQueue(command);
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "Echo");
                    command.Parameters.Add("SuccessEvent", string.Format("SE085|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    command.Parameters.Add("FailedEvent", string.Format("SE085|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    PutInQueue(command);
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues one SetSked request carrying the whole BoschSked object, so the panel reads the
        /// schedule's fields at the time it processes the command.
        /// </summary>
        public void SetSketInfo(uint controllerID, BoschSked sked)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "SetSked");
                    command.Parameters.Add("Sked", sked);
                    command.IPAddress = boschPanel.Address;

                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Requests all user records in blocks of 50 zero-based indices, followed by a final
        /// EchoEcho command with event strings. ResetCount carries the total user count, not the
        /// number of blocks.
        /// </summary>
        public void GetUserInfo(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];
                    // The number of complete 50-user blocks, using integer division. For example,
                    // 120 users gives 2, covering indices 0–49 and 50–99.
                    int n = boschPanel.NumberOfUsers / 50;

                    int i = 0;
                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "ResetCount");
                    command.Parameters.Add("count", (int)boschPanel.NumberOfUsers);
                    PutInQueue(command); 

                    // The counter is declared outside the loop because its final value is reused
                    // below as the start of the partial block.
                    for (; i < n; i++)
                    {
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("DataRequestType", "GetAllUsers");
                        command.Parameters.Add("StartIndex", i * 50);
                        command.Parameters.Add("StopIndex", (i * 50) + 49);
                        command.IPAddress = boschPanel.Address;

                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(command);
                        }
                    }

                    // Handles a partial last block. With 120 users the remainder is 20 and i is 2,
                    // giving indices 100–119. With exactly 100 users the remainder is 0, so no
                    // extra command is queued. With zero users, no block requests are queued at
                    // all.
                    if (boschPanel.NumberOfUsers % 50 > 0)
                    {
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("DataRequestType", "GetAllUsers");
                        command.Parameters.Add("StartIndex", i * 50);
                        // The last index is NumberOfUsers - 1 because indices are zero-based here,
                        // unlike the 1-based loops in the other Get methods.
                        command.Parameters.Add("StopIndex", boschPanel.NumberOfUsers - 1);
                        command.IPAddress = boschPanel.Address;

                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(command);
                        }
                    }

                    //add a command that reports completion or failure of the user data request
                    //through a success event or a failure event
                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    // This request type is EchoEcho, not the Echo used by the other bulk requests;
                    // the panel decides how each is handled.
                    command.Parameters.Add("DataRequestType", "EchoEcho");
                    command.Parameters.Add("SuccessEvent", string.Format("SE082|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    command.Parameters.Add("FailedEvent", string.Format("SE082|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    PutInQueue(command);
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Same pattern as GetSkedInfo, applied to authority levels, with IDs from 1 to
        /// NumberOfAuthorityLevels, ending in an Echo with its own event strings.
        /// </summary>
        public void GetAuthorityLevels(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    ISCommand command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "ResetCount");
                    command.Parameters.Add("count", (int)boschPanel.NumberOfAuthorityLevels);
                    PutInQueue(command);

                    for (ushort i = 1; i <= boschPanel.NumberOfAuthorityLevels; i++)
                    {
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("DataRequestType", "GetAuthorityLevel");
                        command.Parameters.Add("AuthorityLevelID", i);
                        command.IPAddress = boschPanel.Address;
                        PutInQueue(command);
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "Echo");
                    command.Parameters.Add("SuccessEvent", string.Format("SE080|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    command.Parameters.Add("FailedEvent", string.Format("SE080|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    PutInQueue(command);
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Appends one command under _commandLock. It is equivalent to the inline lock-and-enqueue
        /// blocks used elsewhere in this class, and the two forms are used side by side.
        /// </summary>
        private void PutInQueue(ISCommand cmd)
        {
            lock (_commandLock)
            {
                _commandQueue.Enqueue(cmd);
            }
        }

        /// <summary>
        /// Replaces the panel's whole user table with the given list. It first deletes every slot
        /// index not in the list, then rewrites each listed user with a delete, a UserData write
        /// and a UserInfo write. For example, with 4 slots and users 1 and 3: ResetCount(2), delete
        /// 0, delete 2, then three commands for user 1 and three for user 3, then Echo — ten
        /// commands in all.
        /// </summary>
        public void FullDownloadUsers(uint controllerID, List<BoschUser> usersToDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    ISCommand command = null;
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "ResetCount");
                    // The count is the number of users being written, not the number of commands
                    // queued.
                    command.Parameters.Add("count", (int)usersToDownload.Count);
                    PutInQueue(command);

                    //delete all the users without userdata
                    for (ushort i = 0; i < boschPanel.NumberOfUsers; i++)
                    {
                        // The list is scanned again for each slot, so the work grows with slots
                        // times users. Slots 0 to NumberOfUsers - 1 that no listed user claims are
                        // deleted.
                        if (!usersToDownload.Any(u => u.UserID == i))
                        {
                            command = new ISCommand(controllerID, 0);
                            command.CommandType = ISCommandType.DELETEUSER;
                            command.Parameters.Add("UserID", i);
                            command.IPAddress = boschPanel.Address;
                            lock (_commandLock)
                            {
                                _commandQueue.Enqueue(command);
                            }
                        }
                    }

                    //add the users/pins
                    foreach (BoschUser bu in usersToDownload)
                    {
                        // Each listed user is deleted before being written, so the writes start
                        // from an empty slot even if the user already existed. Users whose IDs
                        // fall outside the slot range are still written, and a user listed twice
                        // is written twice.
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.DELETEUSER;
                        command.Parameters.Add("UserID", bu.UserID);
                        command.IPAddress = boschPanel.Address;
                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(command);
                        }

                        // UserData and UserInfo are written as separate commands carrying the same
                        // BoschUser; the panel picks which fields each one sends.
                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.SETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("DataRequestType", "UserData");
                        command.Parameters.Add("BoschUser", bu);
                        command.IPAddress = boschPanel.Address;
                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(command);
                        }

                        command = new ISCommand(controllerID, 0);
                        command.CommandType = ISCommandType.SETCONTROLLERDATAREQUEST;
                        command.Parameters.Add("DataRequestType", "UserInfo");
                        command.Parameters.Add("BoschUser", bu);
                        command.IPAddress = boschPanel.Address;
                        lock (_commandLock)
                        {
                            _commandQueue.Enqueue(command);
                        }
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "Echo");
                    command.Parameters.Add("SuccessEvent", string.Format("SE062|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    // Unlike the request methods above, the success and failure strings carry
                    // different codes, so a consumer can tell the outcomes apart.
                    command.Parameters.Add("FailedEvent", string.Format("SE063|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    PutInQueue(command);

                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Writes one user the same way FullDownloadUsers writes each listed user — delete,
        /// UserData, UserInfo — without touching any other slot, then queues the Echo with separate
        /// success and failure codes.
        /// </summary>
        public void DownloadUser(uint controllerID, BoschUser userToDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];


                    ISCommand command = null;
                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "ResetCount");
                    // The count is fixed at 1 because exactly one user is written.
                    command.Parameters.Add("count", (int)1);
                    PutInQueue(command);

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.DELETEUSER;
                    command.Parameters.Add("UserID", userToDownload.UserID);
                    command.IPAddress = boschPanel.Address;
                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "UserData");
                    command.Parameters.Add("BoschUser", userToDownload);
                    command.IPAddress = boschPanel.Address;
                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.SETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "UserInfo");
                    command.Parameters.Add("BoschUser", userToDownload);
                    command.IPAddress = boschPanel.Address;
                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.GETCONTROLLERDATAREQUEST;
                    command.Parameters.Add("DataRequestType", "Echo");
                    command.Parameters.Add("SuccessEvent", string.Format("SE062|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    command.Parameters.Add("FailedEvent", string.Format("SE063|{0}|{1}|CONTROLLER||0", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), controllerID));
                    PutInQueue(command);
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        /// <summary>
        /// Queues a single DELETEUSER command for the given user ID, with no ResetCount or Echo, so
        /// no completion event is requested.
        /// </summary>
        public void RemoveUser(uint controllerID, int userID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID) && _controllers[controllerID].GetType() == typeof(BoschPanel))
                {
                    BoschPanel boschPanel = (BoschPanel)_controllers[controllerID];


                    ISCommand command = null;

                    command = new ISCommand(controllerID, 0);
                    command.CommandType = ISCommandType.DELETEUSER;
                    // Unless compiled as checked, the cast keeps only the low 16 bits, so -1
                    // becomes 65535 and 65536 becomes 0; callers must pass a value from 0 to
                    // 65535.
                    command.Parameters.Add("UserID", (ushort)userID);
                    command.IPAddress = boschPanel.Address;
                    lock (_commandLock)
                    {
                        _commandQueue.Enqueue(command);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }

        #endregion Default Controller Methods
    }
}
