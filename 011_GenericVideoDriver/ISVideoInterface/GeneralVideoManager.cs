/*
 * Keeps one HttpVideoController per video server ID and drives them from a timer. Controllers are
 * added to _controllers under _controllerLock with HandleVideoEvent attached, and are not
 * contacted until their first queue pass, which connects them. Every 500 ms, after a one second
 * start delay, CommandWatcher starts a background task for each controller that is not already in
 * a pass, so a slow server holds up only itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;

namespace ISVideoInterface
{
    /// <summary>
    /// The video driver's manager: holds one controller per video server, runs their queues on a
    /// timer and relays their events (HandleVideoEvent) to the driver.
    /// </summary>
    public class GeneralVideoManager : VideoManager
    {
        private static readonly int TIMER_START_DELAY = 1000;       // ms
        private static readonly int COMMAND_WATCHER_HEARTBEAT = 500; // ms
        private static readonly GeneralVideoManager _instance = new GeneralVideoManager();
        private Timer _pollTimer;

        private GeneralVideoManager() { }

        public static GeneralVideoManager Instance
        {
            get { return _instance; }
        }

        public override void Start()
        {
            running = true;
            // A second Start keeps the existing timer; Stop clears it so a later Start creates a
            // new one.
            if (_pollTimer == null)
                _pollTimer = new Timer(CommandWatcher, null, TIMER_START_DELAY, COMMAND_WATCHER_HEARTBEAT);
        }

        public override void Stop()
        {
            running = false;
            if (_pollTimer != null) _pollTimer.Dispose();
            _pollTimer = null;
        }

        public override void Resume() { active = true; }

        public override void Pause() { active = false; }

        /// <summary>Adds a video server of any type; parameters: UserName, Password, Address, Port.</summary>
        public bool AddController(uint controllerID, VideoServerType serverType, Dictionary<string, string> parameters)
        {
            lock (_controllerLock)
            {
                // A duplicate ID returns false and leaves the existing controller; every server
                // type gets the same HTTP controller, and the type is only stored and logged.
                if (_controllers.ContainsKey(controllerID)) return false;
                var controller = new HttpVideoController(controllerID, serverType, parameters);
                controller.EventAvailable += HandleVideoEvent;
                _controllers.Add(controllerID, controller);
            }
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Video controller added - " + controllerID + " " + serverType);
            return true;
        }

        public override bool AddVideoController(uint controllerID, string ipAddress, uint port, string username, string password)
        {
            // The port goes in as text and HttpVideoController parses it back.
            return AddController(controllerID, VideoServerType.Unknown, new Dictionary<string, string> {
                { "UserName", username }, { "Password", password }, { "Address", ipAddress }, { "Port", port.ToString() } });
        }

        public override bool RemoveController(uint controllerID)
        {
            VideoController controller;
            lock (_controllerLock)
            {
                // Unlike the add, removing an unknown ID returns false.
                if (!_controllers.TryGetValue(controllerID, out controller)) return false;
                _controllers.Remove(controllerID);
            }
            controller.EventAvailable -= HandleVideoEvent;
            controller.Disconnect();
            return true;
        }

        /// <summary>Queues a camera list request; the list comes back as one message of SE099 results.</summary>
        public void GetCameraList(uint controllerID)
        {
            VideoController controller;
            lock (_controllerLock)
            {
                // An unknown ID is ignored; the list arrives later through HandleVideoEvent, after
                // the controller's next pass runs the request.
                if (!_controllers.TryGetValue(controllerID, out controller)) return;
            }
            controller.QueueCommand(new ISCommand(controllerID) { CommandType = ISCommandType.CameraList });
        }

        /// <summary>Runs each controller's queue on its own task, one pass at a time per controller.</summary>
        private void CommandWatcher(object state)
        {
            // A stopped or paused manager skips the whole tick and queued commands wait.
            if (!running || !active) return;
            VideoController[] controllers;
            lock (_controllerLock)
            {
                controllers = _controllers.Values.ToArray();
            }
            foreach (var controller in controllers)
            {
                // ProcessingQueue is set here on the timer thread before the task starts and
                // cleared in finally, so overlapping ticks never run two passes for one controller
                // and an exception cannot leave it set.
                if (controller.ProcessingQueue || !controller.NeedsProcessQueue()) continue;
                controller.ProcessingQueue = true;
                Task.Run(() =>
                {
                    try { controller.ProcessQueues(); }
                    catch (Exception ex) { Logger.Instance.LogException(ISLoggingLevel.ERROR, ex); }
                    finally { controller.ProcessingQueue = false; }
                });
            }
        }
    }
}
