/*
 * Abstract base for the manager that owns many controllers. It keeps the controllers in
 * dictionaries keyed by controller ID. Outgoing ISCommand objects go into a normal queue and a
 * priority queue, and incoming ISMessage objects into a response queue, each behind its own lock.
 * Derived classes run CommandWatcher on watcherThread to drain the command queues and implement
 * every per-controller operation. They hook HandleControllerEvent to their controllers so events
 * reach the manager's own subscribers. AcceptSelfSignedCertificate is the static certificate check
 * that EnableSelfSignedCertificate installs process-wide.
 */
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading;

namespace IS2000Common.BaseClass
{
    public abstract class ControllerManager
    {
        protected bool active = true;                
        protected object _commandLock = new object();
        protected object _responseLock = new object();
        protected object _controllerLock = new object();
        protected object _priorityCommandLock = new object();

        protected bool running;
        protected Thread watcherThread;

        protected Queue<ISCommand> _commandQueue;
        protected Queue<ISCommand> _priorityQueue;
        protected Queue<ISMessage> _responseQueue;

        protected Dictionary<uint, Controller> _controllers;
        protected Dictionary<uint, WebController> _webControllers;

        public event ISEventHandler EventAvailable;

        protected delegate void ProcessControllerQueue();
        protected delegate void ProcessEvent();

        protected ControllerManager()
        {
            _commandQueue = new Queue<ISCommand>();
            _priorityQueue = new Queue<ISCommand>();
            _responseQueue = new Queue<ISMessage>();
            _webControllers = new Dictionary<uint, WebController>();
            _controllers = new Dictionary<uint, Controller>();
        }


        public abstract void Start();

        public abstract void Pause();

        public abstract void Resume();  

        /// <summary>
        /// Clears running and then waits for watcherThread. watcherThread is dereferenced without a
        /// check, so the derived Start must have created it first.
        /// </summary>
        public virtual void Stop()
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.CRITICAL, "Stopping Controller thread ...");

            running = false;
            // Waits at most one minute; if the thread is still alive after that, Stop returns
            // anyway.
            watcherThread.Join(new TimeSpan(0, 1, 0));
        }

        public abstract bool AddController(string ipAddress, int port, uint controllerID);

        public abstract bool RemoveController(uint controllerID);            
        
        /// <summary>
        /// Returns null when nothing is queued, so a caller can poll it in a loop instead of
        /// catching an exception from an empty Queue.
        /// </summary>
        public ISMessage GetMessageFromQueue()
        {
            ISMessage message = null;
            if (_responseQueue.Count > 0)
            {
                lock (_responseLock)
                {
                    message = _responseQueue.Dequeue();
                }
            }

            return message;
        }

        protected abstract void CommandWatcher();
        
        protected abstract void FinishedProcessingQueue(IAsyncResult ar);               

        protected void HandleControllerEvent(object sender, ISMessageArgs e)
        {
            try
            {
                // LogLevel is a flag set: this tests only the INFO2 bit, so other levels may be
                // enabled at the same time.
                if ((Logger.Instance.LogLevel & ISLoggingLevel.INFO2) == ISLoggingLevel.INFO2)
                {
                    // Logs every result value, one line each; the loop variable holds values, not
                    // keys.
                    foreach (string key in e.message.results.Values)
                    {
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO2, $"Event being raised to driver : {key}");
                    }
                }
            }
            catch
            {
                // swallow.  this is just a test to see if we are logging at info2
            }

            // Re-raises the controller's event with the manager, not the controller, as sender.
            // Subscribers must identify the controller from the message contents.
            if (EventAvailable != null)
            {
                EventAvailable(this, e);
            }
        }

        private void AsyncEventGeneration(ISMessageArgs e)
        {
            if (EventAvailable != null)
            {
                EventAvailable(this, e);
            }
        }

        private void EndAsyncEventHandler(IAsyncResult iar)
        {
            try
            {
                var invokedMethod = (Action<ISMessageArgs>)iar.AsyncState;

                invokedMethod.EndInvoke(iar);
            }
            catch
            {

            }
        }

        public abstract void RebootController(uint controllerID);

        public abstract void AddOrModifyTimeschedule(uint controllerID, ushort pointID, System.Collections.Generic.List<ISTimeSchedule> timeSchedules);

        public abstract void RemoveTimeSchedule(uint controllerID, ushort pointID, System.Collections.Generic.List<ISTimeSchedule> timeSchedules);

        public abstract void AddOrModifyHoliday(uint controllerID, ushort holidayGroup, System.Collections.Generic.List<ISHoliday> holidays);

        public abstract void RemoveHoliday(uint controllerID, ushort pointID, System.Collections.Generic.List<ISHoliday> holidays);

        public abstract void ChangeReaderMode(uint controllerID, ushort pointID, ISReaderMode mode);

        public abstract void GetAuditTrail(uint controllerID, uint lastEventID);

        public abstract void ModifyCardFormat(uint controllerID, ushort pointID, System.Collections.Generic.List<ISCardFormat> format);

        public abstract void AddOrModifyUser(uint controllerID, System.Collections.Generic.List<ISUser> user);

        public abstract void RemoveUser(uint controllerID, ISUser user);

        /// <summary>
        /// The normal and priority queues each have their own lock, so enqueuing to one never waits
        /// on a thread busy with the other.
        /// </summary>
        protected void QueueCommand(ISCommand cmd)
        {
            lock (_commandLock)
            {
                _commandQueue.Enqueue(cmd);
            }
        }

        /// <summary>
        /// Queue.Dequeue throws InvalidOperationException when the queue is empty, so callers must
        /// check the count first. The same holds for DequeuePriorityCommand.
        /// </summary>
        protected ISCommand DequeueCommand()
        {
            ISCommand nextCommand = null;
            lock (_commandLock)
            {
                nextCommand = _commandQueue.Dequeue();
            }

            return nextCommand;
        }

        protected void QueuePrioirtyCommand(ISCommand cmd)
        {
            lock (_priorityCommandLock)
            {
                _priorityQueue.Enqueue(cmd);
            }
        }

        protected ISCommand DequeuePriorityCommand()
        {
            ISCommand nextCommand = null;
            lock (_priorityCommandLock)
            {
                nextCommand = _priorityQueue.Dequeue();
            }

            return nextCommand;
        }

        protected void EnableSelfSignedCertificate()
        {
            // Sets the static ServicePointManager callback. It therefore applies to every HTTPS
            // request made through ServicePointManager in the process, not just this manager's.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AcceptSelfSignedCertificate;
        }

        // The certificate check of EnableSelfSignedCertificate, also used by 034's UBaseManager.
        public static bool AcceptSelfSignedCertificate(object o, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors)
        {
            // Any other error combination fails at the next test. For example,
            // RemoteCertificateNotAvailable alone, or chain errors together with it, are rejected.
            // Only chain errors, with or without a name mismatch, go on to the chain check.
            if (errors == SslPolicyErrors.None)
            {
                return true;
            }

            // A self-signed certificate is taken whatever host name it was made for.
            if ((errors & ~SslPolicyErrors.RemoteCertificateNameMismatch) != SslPolicyErrors.RemoteCertificateChainErrors || chain == null)
            {
                return false;
            }

            // Each chain status must be UntrustedRoot or NoError. An expired or revoked
            // certificate reports other flags and is rejected.
            foreach (X509ChainStatus status in chain.ChainStatus)
            {
                if (status.Status != X509ChainStatusFlags.UntrustedRoot && status.Status != X509ChainStatusFlags.NoError)
                {
                    return false;
                }
            }

            // A single chain element means the certificate is its own root. A certificate issued
            // by a private CA has at least two elements and is rejected even when its only problem
            // is the untrusted root.
            return chain.ChainElements.Count == 1;
        }
    }
}
