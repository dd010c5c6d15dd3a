/*
 * Base for video managers. It holds controllers by id under a lock and forwards controller events
 * to its own listeners on a thread-pool thread, so the driver raising an event does not wait for
 * the listeners.
 */
using System;
using System.Collections.Generic;
using IS2000Common.Enums;
using IS2000Common;

namespace IS2000Common.BaseClass
{
    public abstract class VideoManager
    {
        #region Public Events

        public event ISEventHandler EventAvailable;

        #endregion

        #region Protected Members
        protected bool running;
        protected bool active = true;
        /// <summary>
        /// Keyed by controller id and guarded by _controllerLock.
        /// </summary>
        protected Dictionary<uint, VideoController> _controllers;
        protected object _controllerLock = new object();
        protected object _responseLock = new object();
        #endregion


        protected VideoManager()
        {
            _controllers = new Dictionary<uint, VideoController>();
        }
        #region Public Methods

        
        /// <summary>
        /// The subscriber check here skips queuing work when nobody listens; the check is repeated
        /// on the worker because listeners can unsubscribe in between.
        /// </summary>
        public void HandleVideoEvent(Object sender, ISMessageArgs e)
        {
            if (EventAvailable != null)
            {
                Action<ISMessageArgs> async_operation = AsyncEventGeneration;
                async_operation.BeginInvoke(e, new AsyncCallback(EndAsyncEventHandler), async_operation);
            }
        }

        void AsyncEventGeneration(ISMessageArgs e)
        {
            if (EventAvailable != null)
                EventAvailable(this, e);
        }

        /// <summary>
        /// EndInvoke completes the BeginInvoke pair and rethrows any listener exception, which the
        /// empty catch drops so it does not escape on the pool thread.
        /// </summary>
        private void EndAsyncEventHandler(IAsyncResult iar)
        {
            try
            {
                var async_delegate = iar.AsyncState as Action<ISMessageArgs>;
                async_delegate.EndInvoke(iar);
            }
            catch
            {
                return;
            }
        }
        #endregion

        #region Public Abstract Methods

        public abstract void Start();

        public abstract void Stop();

        public abstract void Resume();

        public abstract void Pause();

        public abstract bool AddVideoController(uint controllerID, string ipAddress, uint port, string username, string password);

        public abstract bool RemoveController(uint controllerID);

        #endregion
    }
    
}
