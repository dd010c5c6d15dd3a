using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using IS2000Common;
using IS2000Common.Enums;

namespace IS2000Common.BaseClass
{
    /// <summary>
    /// Base for access-control managers: derived classes own the command and response queues, the
    /// controller maps and the watcher thread, and relay controller events through EventAvailable.
    /// </summary>
    public abstract class Manager
    {
        #region Public Events

        public event ISEventHandler EventAvailable;

        #endregion

        #region Protected Members

        /// <summary>
        /// Cleared by Stop to end the watcher loop; derived watcher code is expected to poll it.
        /// </summary>
        protected bool running;
        protected bool active = true;

        /// <summary>
        /// Delay in milliseconds before the command poll timer first fires, 5000 = 5 seconds.
        /// </summary>
        protected static readonly int TIMER_START_DELAY = 5000; // 5 seconds

        // this is in MS to sleep the Watcher Thread
        protected static readonly int COMMANDWATCHER_HEARTBEAT = 500;
        /// <summary>
        /// Callback and timer for the timer-driven CommandWatcher(Object) overload.
        /// </summary>
        protected TimerCallback commandPollerCallback;
        protected Timer _commandPollTimer;
        protected Thread watcherThread;
        /// <summary>
        /// Guard every access to _commandQueue with _commandLock, since commands are queued and
        /// drained from different threads.
        /// </summary>
        protected Queue<ISCommand> _commandQueue;
        protected object _commandLock = new object();
        /// <summary>
        /// Guard every access to _responseQueue with _responseLock.
        /// </summary>
        protected Queue<ISMessage> _responseQueue;
        protected object _responseLock = new object();
        /// <summary>
        /// Guard both controller dictionaries with _controllerLock while adding, removing or
        /// iterating.
        /// </summary>
        protected object _controllerLock = new object();
        protected Dictionary<uint, Controller> _controllers;
        protected Dictionary<uint, WebController> _webControllers;

        // Threading delegate for processing the controller's queue.
        protected delegate void ProcessControllerQueue();
        #endregion

        /// <summary>
        /// Only creates the empty queues and maps; no thread or timer is started until Start.
        /// </summary>
        protected Manager()
        {
            _commandQueue = new Queue<ISCommand>();
            _responseQueue = new Queue<ISMessage>();
            _webControllers = new Dictionary<uint, WebController>();
            _controllers = new Dictionary<uint, Controller>();
        }

        #region Public Methods

        /// <summary>
        /// Waits at most one minute for the watcher thread to leave, then returns even if it is
        /// still running. If watcherThread was never assigned, the exception is caught and logged.
        /// </summary>
        public virtual void Stop() 
        {
            try
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.CRITICAL, "Stopping thread...");
                running = false;
                watcherThread.Join(new TimeSpan(0, 1, 0));
            }
            catch(Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Derived Manager classes may use this as a standard controller response event handler.
        /// This is what the Controller Drivers will call when issuing an event.
        /// </summary>
        /// <param name="sender">The driver caller.</param>
        /// <param name="e"></param>
        protected void AddResponseToQueue(Object sender, ISMessageArgs e)
        {
            // The null check is required because raising an event with no subscribers would throw.
            if (EventAvailable != null)
            {
                EventAvailable(this, e);
            }
        }

        /// <summary>
        /// This method will dequeue a response from the queue and return it for processing.
        /// </summary>
        /// <returns></returns>
        public ISMessage GetMessageFromQueue()
        {
            ISMessage eventMessage = null;
            // Returns null when the queue is empty. Count is read outside the lock, so the Dequeue
            // inside the lock can still throw if another thread empties the queue between the two.
            if (_responseQueue.Count > 0)
                lock (_responseLock)
                {
                    eventMessage = _responseQueue.Dequeue();
                }
            return eventMessage;
        }
        #endregion

        #region Protected Methods     

        /// <summary>
        /// Same relay as AddResponseToQueue: re-raises the driver event with this manager as
        /// sender.
        /// </summary>
        protected void HandleControllerEvent(Object sender, ISMessageArgs e)
        {
            if (EventAvailable != null)
            {
                EventAvailable(this, e);
            }
        }

        #endregion

        #region Abstract Methods

        /// <summary>
        /// Start the Command Manager communication with the controllers.
        /// </summary>
        public abstract void Start();

        /// <summary>
        /// Pause the Command Manager communication with the controllers.
        /// </summary>
        public abstract void Pause();

        /// <summary>
        /// Resume the Command Manager communication with the controllers.
        /// </summary>
        public abstract void Resume();

        ///<summary>
        /// Add a new controller to the list of controllers to handle
        /// </summary>
        /// <param name="ipAddress"></param>
        /// <param name="port"></param>
        /// <param name="controllerID"></param>
        public abstract bool AddController(string ipAddress, int port, uint controllerID);

        ///<summary>
        ///Remove controller by ID
        ///</summary>
        ///<param name="controllerID"></param>
        public abstract bool RemoveController(uint controllerID);
        #endregion

        #region Protected Abstract Methods

        /// <summary>
        /// This method will watch the commands queue and relay than to their
        /// respective controller. A manager overrides this form or the timer form below.
        /// </summary>
        protected virtual void CommandWatcher()
        {
        }

        /// <summary>
        /// The timer-callback handler for CommandWatcher; unless overridden it runs CommandWatcher().
        /// </summary>
        protected virtual void CommandWatcher(Object placeholderObject)
        {
            CommandWatcher();
        }
      

        /// <summary>
        /// Completion callback for an asynchronous ProcessControllerQueue call.
        /// </summary>
        protected abstract void FinishedProcessingQueue(IAsyncResult ar);

        #endregion

    }
}
