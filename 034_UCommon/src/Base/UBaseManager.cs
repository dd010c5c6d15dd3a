/*
 * Provides the shared base for a manager that holds controllers keyed by ID, buffers commands in a
 * normal and a priority queue, and serves HTTP and WebSocket requests through an HttpListener.
 * Derived classes supply Start, AddController and CommandWatcher. Controller events come in
 * through the Handle methods and go out again with the manager as sender, so subscribers attach to
 * one manager rather than to each controller.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using NLog;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Net.WebSockets;

namespace UCommon.Base
{
    public abstract class UBaseManager
    {
        protected HttpListener WebRequestListener { get; set; }
        protected int WebRequestPort { get; set; } = -1;
        protected int HttpRequestPort { get; set; } = -1;
        protected int MaxConcurrentRequest { get; set; } = 4;
        protected AuthenticationSchemes AuthScheme { get; set; }
        
        public event EventHandler ManagerEventAvailable;
        public event EventHandler ControllerEventAvailable;
        public event EventHandler DebugEventAvailable;
        public event EventHandler CommandCompleted;

        /// <summary>
        /// Fetched on every access and named after the runtime type, so each derived manager logs
        /// under its own class name behind the shared prefix.
        /// </summary>
        protected NLog.ILogger Logger => LogManager.GetLogger($"DraroNex.{this.GetType().FullName}");
        protected bool IsWebSocketEnabled { get; set; } = false;
        protected CancellationTokenSource CancelFromSource { get; set; } = new CancellationTokenSource();

        protected ILogger ConsoleLogger => LogManager.GetLogger("Console");

        protected bool running;
        protected Thread watcherThread;
        protected bool active = true;
        protected object _commandLock = new object();
        protected object _priorityCommandLock = new object();

        protected ConcurrentQueue<UCommand> _commandQueue;
        protected ConcurrentQueue<UCommand> _priorityQueue;
        
        protected TimerCallback _commandWatcherCallback;
        protected Timer _commandWatcherTimer;
        protected Dictionary<uint, UBaseController> _controllers;

        protected static readonly int TIMER_START_DELAY = 5000; //in milliseconds
        protected static readonly int COMMANDWATCHER_HEARTBEAT = 500; //in milliseconds
        public static readonly int CONTROLLER_TIME_POLL_INTERVAL = 5000; //in milliseconds
        protected UBaseManager()
        {
            _commandQueue = new ConcurrentQueue<UCommand>();
            _priorityQueue = new ConcurrentQueue<UCommand>();
            _controllers = new Dictionary<uint, UBaseController>();
        }
        
        public abstract void Start();
        /// <summary>
        /// Cancelling first lets work watching the token wind down while this thread waits. The
        /// join is capped at one minute, so Stop returns even if the watcher thread never exits,
        /// and any exception is logged, not thrown.
        /// </summary>
        public virtual void Stop()
        {
           try
           {
                CancelFromSource.Cancel();
               Logger.Error("Stopping Manager thread ...");
               this.running = false;
               if (this.watcherThread != null)
               {
                    watcherThread.Join(new TimeSpan(0, 1, 0));
               }
           }
           catch (Exception ex)
           {
               Logger.Error(ex);
           }
        }

        public abstract bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, object> parameters);
        /// <summary>
        /// Disconnect runs before removal; if it throws, Remove is skipped, so the controller stays
        /// registered and false is returned, as it is for an unknown ID.
        /// </summary>
        public virtual bool RemoveController(uint controllerID)
        {
            bool retVal = false;
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    _controllers[controllerID].Disconnect();
                    _controllers.Remove(controllerID);
                    retVal = true;
                }
            }
            catch(Exception ex)
            {
                Logger.Error(ex);
            }
            return (retVal);
        }
        protected abstract void CommandWatcher(Object placeholder);
        
        protected delegate void ProcessControllerQueue();
        protected delegate void ProcessEvent();

        /// <summary>
        /// Re-raises with the manager as sender, dropping the controller's own sender, and does
        /// nothing without subscribers; the three handlers below work the same way.
        /// </summary>
        protected void HandleControllerEvent(object sender, EventArgs e)
        {
            if (ControllerEventAvailable != null)
            {
                ControllerEventAvailable(this,e);
            }
        }
        protected void HandleManagerEvent(object sender, EventArgs e)
        {
            if (ManagerEventAvailable != null)
            {
                ManagerEventAvailable(this, e);
            }
        }

        protected void HandleDebugEvent(object sender, EventArgs e)
        {
            if (DebugEventAvailable != null)
            {
                DebugEventAvailable(this, e);
            }
        }

        protected void HandleControllerCommandCompleted(object sender, EventArgs e)
        {
            if (CommandCompleted != null)
            {
                CommandCompleted(this, e);
            }
        }

        protected void QueueCommand(UCommand cmd)
        {
            lock (_commandLock)
            {
                Logger.Info("Queuing Command in Manager : Controller - {0}; CommandType - {1};", cmd.ControllerID, cmd.CommandType);
                _commandQueue.Enqueue(cmd);
            }
        }
        /// <summary>
        /// TryDequeue leaves cmd null on an empty queue, so callers get null rather than an
        /// exception; DequeuePriorityCommand behaves the same for the priority queue.
        /// </summary>
        protected UCommand DequeueCommand()
        {
            UCommand cmd = null;
            _commandQueue.TryDequeue(out cmd);
            return (cmd);
        }
        protected void QueuePrioirtyCommand(UCommand cmd)
        {
            lock (_priorityCommandLock)
            {
                _priorityQueue.Enqueue(cmd);
            }
        }
        protected UCommand DequeuePriorityCommand()
        {
            UCommand cmd = null;
            _priorityQueue.TryDequeue(out cmd);
            return (cmd);
        }
        /// <summary>
        /// Returns null for an ID not in the controller table, so callers must check before using
        /// the queue.
        /// </summary>
        public ConcurrentQueue<UEventArgs> GetEventQueue(uint controllerId)
        {
            if (!_controllers.ContainsKey(controllerId))
            {
                return(null);
            }
            return (_controllers[controllerId].ControllerEvents);
        }
        /// <summary>
        /// Sets the process-wide ServicePointManager callback, so it governs certificate checks for
        /// every connection made through ServicePointManager, not only this manager's.
        /// </summary>
        protected void EnableSelfSignedCertificate()
        {
            ServicePointManager.ServerCertificateValidationCallback = IS2000Common.BaseClass.ControllerManager.AcceptSelfSignedCertificate;

        }
        /// <summary>
        /// Creates the listener on first call, adds the prefixes and keeps maxConcurrentReq accepts
        /// pending at once. HTTP requests are handled inline on this loop, so a slow
        /// ProcessHttpRequest delays handling of the next request.
        /// </summary>
        protected async Task StartHttpListener(string[] prefixes, int maxConcurrentReq, CancellationToken cancelToken)
        {
            try
            {
                if(WebRequestListener == null)
                {
                    WebRequestListener = new HttpListener();
                }
                
                foreach (string s in prefixes)
                {
                    this.WebRequestListener.Prefixes.Add(s);
                }
                this.WebRequestListener.Start();
                HashSet<Task> requests = new HashSet<Task>();
                for (int i = 0; i < maxConcurrentReq; i++)
                    requests.Add(this.WebRequestListener.GetContextAsync()); //GetContextAsync() returns when a new request come in

                
                while (! cancelToken.IsCancellationRequested)
                {
                    // Cancellation is only seen after some task completes, so the loop can keep
                    // waiting here after cancel. With maxConcurrentReq 0 the set is empty, WhenAny
                    // throws, and the outer catch logs and ends the method.
                    Task t = await Task.WhenAny(requests);
                    requests.Remove(t);

                    // Only accept tasks match, so a finished WebSocket task leaves the set without
                    // replacement. A fresh accept goes in before handling: with maxConcurrentReq
                    // 4, an HTTP request leaves 4 accepts pending, and a WebSocket request leaves
                    // 4 accepts plus its handshake task.
                    if (t is Task<HttpListenerContext>)
                    {
                        requests.Add(this.WebRequestListener.GetContextAsync());
                        try
                        {
                            // Result rethrows a failed accept wrapped in an AggregateException;
                            // the inner catch logs it, so one bad request does not end the loop.
                            var context = (t as Task<HttpListenerContext>).Result;

                            if(context.Request.IsWebSocketRequest)
                            {
                                requests.Add(this.ProcessWebSocketRequest(context));
                            }
                            else
                            {
                                ProcessHttpRequest(context);
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.Error(ex);
                        }
                        
                    }

                }

            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// With WebSockets disabled the request gets a 400 and null is returned; otherwise the
        /// handshake is accepted with no subprotocol and the open socket is returned.
        /// </summary>
        protected virtual async Task<WebSocket> ProcessWebSocketRequest(HttpListenerContext context)
        {
            WebSocket webSocket = null;
            if (!IsWebSocketEnabled)
            {
                context.Response.StatusCode = 400;
                context.Response.Close();
                return (webSocket);
            }
            HttpListenerWebSocketContext websocketcontext = await context.AcceptWebSocketAsync(subProtocol: null);
            string clientIPAddress = context.Request.RemoteEndPoint.Address.ToString();
            webSocket = websocketcontext.WebSocket;
            return(webSocket);
        }
        /// <summary>
        /// Answers every HTTP request with an empty 200 response and closes it unless a derived
        /// manager overrides this.
        /// </summary>
        protected virtual void ProcessHttpRequest(HttpListenerContext context)
        {
            context.Response.StatusCode = 200;
            context.Response.Close();
            return;
        }
        protected virtual void RaiseControllerEvent(EventArgs e)
        {
            ControllerEventAvailable?.Invoke(this, e);
        }
        protected virtual void RaiseManagerEvent(EventArgs e)
        {
            ManagerEventAvailable?.Invoke(this, e);
        }

        


    }

    /// <summary>
    /// Pairs a controller ID, fixed at construction, with a ManualResetEvent that starts
    /// unsignaled, so anything waiting on it blocks until it is Set.
    /// </summary>
    public class ControllerEventBuffer
    {
        public uint ControllerId { get;}
        public ManualResetEvent Processing { get; } = new ManualResetEvent(false);

        public ControllerEventBuffer(uint controllerId)
        {
            this.ControllerId = controllerId;
        }
    }


}
