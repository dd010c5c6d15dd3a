/*
 * Queues DMP panel commands as text lines and delivers them on a shared timer. Each public command
 * method builds one protocol line, stores it in an ISCommand under the "Line" parameter and puts
 * it on the manager queue. Every 500 ms CommandWatcher moves queued commands to their panels in
 * order, then lets each online panel that holds commands send them on the timer thread. Panels
 * live in _controllers under _controllerLock and the command queue under _commandLock; nothing is
 * delivered until Start has run.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using DMPInterface.Enums;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;

namespace DMPInterface
{
    /// <summary>
    /// Singleton manager for the DMP panels. The public methods only queue a command line for a
    /// panel; a 500 ms timer hands the queued commands to their panels, in the order queued.
    /// Panel events reach the service through EventAvailable.
    /// </summary>
    public class DMPManager : Manager
    {
        private static readonly int COMMANDWATCHER_HEARTBEAT = 500;
        private static readonly DMPManager _instance = new DMPManager();
        public static DMPManager Instance { get { return _instance; } }

        private DMPManager()
        {
        }

        public override void Start()
        {
            running = true;
            commandPollerCallback = CommandWatcher;
            // The first tick and the period are both 500 ms, so a queued command waits up to about
            // half a second before it reaches its panel.
            _commandPollTimer = new Timer(commandPollerCallback, null, COMMANDWATCHER_HEARTBEAT, COMMANDWATCHER_HEARTBEAT);
        }

        public override void Stop()
        {
            running = false;
            if (_commandPollTimer != null) _commandPollTimer.Dispose();
            // The keys are copied first because RemoveController removes entries from the
            // dictionary being walked.
            foreach (uint id in _controllers.Keys.ToList()) RemoveController(id);
        }

        /// <summary>
        /// Pausing only stops CommandWatcher handing commands to the panels; commands a panel
        /// already holds are still sent.
        /// </summary>
        public override void Pause() { active = false; }

        public override void Resume() { active = true; }

        public override bool AddController(string ipAddress, int port, uint controllerID)
        {
            return AddController(controllerID, ipAddress, port, "", "");
        }

        /// <summary>
        /// Registers and connects a panel; the account and passcode go into the log-on line. A
        /// panel already registered under the ID is left as it is.
        /// </summary>
        public bool AddController(uint controllerID, string ipAddress, int port, string account, string password)
        {
            DMPPanel panel;
            lock (_controllerLock)
            {
                // The check and the add share one lock, so of two calls with the same ID only one
                // creates and connects a panel. Connect only starts the panel's reader thread, so
                // true means the panel is registered, not that it is online.
                if (_controllers.ContainsKey(controllerID)) return false;
                panel = new DMPPanel(controllerID, ipAddress, port, account, password);
                _controllers.Add(controllerID, panel);
            }
            panel.EventAvailable += HandleControllerEvent;
            panel.Connect();
            return true;
        }

        public override bool RemoveController(uint controllerID)
        {
            Controller panel;
            lock (_controllerLock)
            {
                // An ID that is not registered still returns true.
                if (!_controllers.TryGetValue(controllerID, out panel)) return true;
                _controllers.Remove(controllerID);
            }
            panel.EventAvailable -= HandleControllerEvent;
            panel.Disconnect();
            return true;
        }

        /// <summary>
        /// Sets the panel clock: to dateTime when it parses, else to the local time (UTC when utc).
        /// </summary>
        public void SetDateTime(uint controllerID, string dateTime, bool utc)
        {
            DateTime when;
            // Parsing uses the invariant culture; an empty or unparseable text falls back to the
            // current clock.
            if (!DateTime.TryParse(dateTime, CultureInfo.InvariantCulture, DateTimeStyles.None, out when))
                when = utc ? DateTime.UtcNow : DateTime.Now;
            // The line is !T plus month, day, two-digit year, hour, minute and second, two digits
            // each, so a clock reading of 13:05:09 ends the line in 130509.
            Queue(controllerID, ISCommandType.SetDateTime, "!T" + when.ToString("MMddyyHHmmss", CultureInfo.InvariantCulture));
        }

        public void SetOutput(uint controllerID, string output, DMPOutputMode mode)
        {
            // ON_PULSE is the remaining case and maps to P; output "5" with Steady gives the line
            // !Q5,S.
            string m = mode == DMPOutputMode.OFF ? "O" : mode == DMPOutputMode.Steady ? "S" : "P";
            Queue(controllerID, ISCommandType.SetOutput, "!Q" + output + "," + m);
        }

        /// <summary>
        /// Disarm sends !O; the arm modes send !C with their flags: NN (Arm, Away), YY (ForceArm),
        /// NH (Home).
        /// </summary>
        public void ArmArea(uint controllerID, int area, DmpAreaMode mode)
        {
            // Areas are padded to two digits: area 3 with Home gives !C03,NH and with Disarm gives
            // !O03, .
            string aa = area.ToString("D2");
            if (mode == DmpAreaMode.Disarm)
            {
                Queue(controllerID, ISCommandType.ArmArea, "!O" + aa + ",");
                return;
            }
            string flags = mode == DmpAreaMode.ForceArm ? "YY" : mode == DmpAreaMode.Home ? "NH" : "NN";
            Queue(controllerID, ISCommandType.ArmArea, "!C" + aa + "," + flags);
        }

        public void BypassPoint(uint controllerID, int zone)
        {
            // Zones are padded to three digits: zone 7 gives !X007, here and !Y007, in
            // UnbypassPoint.
            Queue(controllerID, ISCommandType.BypassPoint, "!X" + zone.ToString("D3") + ",");
        }

        public void UnbypassPoint(uint controllerID, int zone)
        {
            Queue(controllerID, ISCommandType.UnbypassPoint, "!Y" + zone.ToString("D3") + ",");
        }

        private void Queue(uint controllerID, ISCommandType type, string line)
        {
            // Only the line travels with the command; DMPPanel.SendCommand reads
            // Parameters["Line"] and writes it followed by CR.
            var cmd = new ISCommand(controllerID) { CommandType = type };
            cmd.Parameters["Line"] = line;
            lock (_commandLock)
            {
                _commandQueue.Enqueue(cmd);
            }
        }

        protected override void CommandWatcher(object placeholderObject)
        {
            while (active)
            {
                ISCommand cmd;
                lock (_commandLock)
                {
                    // The drain loop ends when the queue is empty or as soon as active turns
                    // false.
                    if (_commandQueue.Count == 0) break;
                    cmd = _commandQueue.Dequeue();
                }
                Controller panel;
                lock (_controllerLock)
                {
                    _controllers.TryGetValue(cmd.ControllerID, out panel);
                }
                // A command for an ID with no registered panel is logged and dropped, not
                // requeued.
                if (panel == null)
                {
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, "DMP: no panel " + cmd.ControllerID + " for " + cmd.Parameters["Line"]);
                    continue;
                }
                ((DMPPanel)panel).QueueCommand(cmd);
            }
            List<Controller> panels;
            lock (_controllerLock)
            {
                panels = _controllers.Values.ToList();
            }
            // This step runs even while paused; NeedsProcessQueue picks panels that are online and
            // hold commands, and ProcessQueues sends them synchronously on this timer thread.
            foreach (var panel in panels.Where(p => p.NeedsProcessQueue()))
                panel.ProcessQueues();
        }

        protected override void FinishedProcessingQueue(IAsyncResult ar)
        {
        }
    }
}
