/*
 * Abstract base for alarm-panel controllers, built on Controller. It adds port, online and
 * reconnect state for derived classes. It declares the panel operations that each panel type
 * implements: arming and disarming areas, reading input and output status, activating outputs,
 * reading panel info and silencing the alarm.
 */
using IS2000Common.Enums;
using System.Collections.Generic;
using System.Timers;

namespace IS2000Common.BaseClass
{
    public abstract class AlarmController : Controller
    {
        private readonly object _processQueueCalledLock = new object();
        private bool _attemptProcessCommand;
        protected int Port { get; set; }
        protected bool Online { get; set; }
        protected bool AttemptReconnect { get; set; }
        /// <summary>
        /// Has its own lock object, so one thread can set the flag while another polls it without
        /// contending for the base class's _syncLock.
        /// </summary>
        public bool ProcessQueueCalled
        {
            get
            {
                lock (this._processQueueCalledLock)
                {
                    return this._attemptProcessCommand;
                }
            }
            set
            {
                lock (this._processQueueCalledLock)
                {
                    this._attemptProcessCommand = value;
                }
            }
        }

        protected abstract void ArmArea(int area, Dictionary<string, string> parameters);
        protected abstract void DisarmArea();
        protected abstract void GetInputStatus();
        protected abstract void GetOutputStatus();
        protected abstract void ActivateOutput();
        protected abstract void GetPanelInfo();
        protected abstract void SilenceAlarm();
    }
}
