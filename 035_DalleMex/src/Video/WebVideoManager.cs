/*
 * Keeps the driver's live video-server controllers, keyed by controller ID, and feeds them
 * commands from one shared queue on a self-rescheduling timer. AddController builds the controller
 * class matching the controllerModel parameter, wires its events to the manager, registers it and
 * queues a GetCameraList command for it. Start arms a one-shot timer. Each CommandWatcher tick
 * drains the queue into the addressed controllers and re-arms the timer in its finally block, so
 * ticks never overlap. The database factory and connection string are set by the driver and passed
 * on to the controller types that use them.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.Common;
using System.Threading;
using System.Threading.Tasks;
using UCommon;
using UCommon.Base;

namespace DalleMex.Video
{
    internal class WebVideoManager : UBaseManager
    {
        #region propreties
        internal string DBConnectionString { get; set; } = string.Empty;
        internal DbProviderFactory DbFactory { get; set; }
        #endregion
        public WebVideoManager()
        {

        }

        /// <summary>
        /// Single shared instance; the driver reaches the manager through it, and Start binds the
        /// timer callback to its CommandWatcher.
        /// </summary>
        internal static WebVideoManager Instance { get; set; } = new WebVideoManager();
        /// <summary>
        /// ipAddress, port and the credentials from parameters go to the controller constructor.
        /// Only Arcules and HanwhaWisenet also receive the AccessToken parameter (empty when
        /// absent) and the database settings. An unrecognised type builds and registers nothing,
        /// and a missing key or a value of the wrong type throws and is logged.
        /// </summary>
        public override bool AddController(string ipAddress,
                                           int port,
                                           uint controllerID,
                                           Dictionary<string, object> parameters)
        {
            bool retVal = false;
            try
            {
                VmsType cameraType = (VmsType)parameters["controllerModel"];
                string username = (string)parameters["username"];
                string password = (string)parameters["password"];
                UBaseVMSController controller = null;
                switch (cameraType)
                {
                    case VmsType.Arcules:
                        var htmlArcules = new Arcules(controllerID, ipAddress, port, username, password);
                        controller = htmlArcules;
                        string accessToken = parameters.ContainsKey("AccessToken") ? Convert.ToString(parameters["AccessToken"]) : string.Empty;
                        htmlArcules.AccessToken = accessToken;
                        htmlArcules.DbFactory = DbFactory;
                        htmlArcules.DBConnectionString = DBConnectionString;
                        break;
                    case VmsType.VivotekVast:
                        controller = new VivotekVast(controllerID, ipAddress, port, username, password);
                        break;
                    case VmsType.VivotekVortex:
                        controller = new VivotekVortex(controllerID, ipAddress, port, username, password);
                        break;
                    case VmsType.HanwhaWisenet:
                        var htmlHanwhaWisenet = new HanwhaWisenet(controllerID, ipAddress, port, username, password);
                        string accessTokenWisenet = parameters.ContainsKey("AccessToken") ? Convert.ToString(parameters["AccessToken"]) : string.Empty;
                        htmlHanwhaWisenet.AccessToken = accessTokenWisenet;
                        htmlHanwhaWisenet.DbFactory = DbFactory;
                        htmlHanwhaWisenet.DBConnectionString = DBConnectionString;
                        controller = htmlHanwhaWisenet;
                        break;
                }
                if (controller != null)
                {
                    controller.EventAvailable += HandleControllerEvent;
                    controller.DebugMessageAvailable += HandleDebugEvent;

                    // Registered before GetCameraList runs, because that method ignores IDs not
                    // yet in _controllers.
                    _controllers.Add(controllerID, controller);
                    GetCameraList(controllerID);
                }
            }
            catch(Exception x)
            {
                Logger.Error(x);
            }
            return retVal;
        }

        public override bool RemoveController(uint controllerID)
        {
            bool retVal = false;

            return retVal;
        }

        /// <summary>
        /// Does not call the controller directly. It queues a GetCameraList command that
        /// CommandWatcher later forwards, and does nothing for an unknown controller ID.
        /// </summary>
        internal void GetCameraList(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    var zcamera = (UBaseVMSController)_controllers[controllerID];
                    var newCommand = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = UCommandType.GetCameraList,
                    };
                    QueueCommand(newCommand);
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }
        public override void Start()
        {
            try
            {
                Logger.Info("{0} - Starting WebVideoManager...");
                running = true;
                _commandWatcherCallback = Instance.CommandWatcher;
                _commandWatcherTimer = new Timer(_commandWatcherCallback, null, TIMER_START_DELAY, Timeout.Infinite);
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }

        /// <summary>
        /// base.Stop runs first, then every registered controller is disconnected; one Disconnect
        /// that throws ends the loop, and the exception is logged.
        /// </summary>
        public override void Stop()
        {
            try
            {
                Logger.Info("Stopping WebVideoManager...");
                base.Stop();
                foreach (var controller in _controllers.Values)
                {
                    ((UBaseVMSController)controller).Disconnect();
                }
                Logger.Info("WebVideoManager Stopped.");
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }
        /// <summary>
        /// Each dequeued command goes to its controller's own queue, and commands for unknown IDs
        /// are discarded. After each command, every controller's ProcessQueues is started on a
        /// thread-pool task, so three queued commands start three rounds of tasks. When the shared
        /// queue is empty, no processing starts on that tick.
        /// </summary>
        protected override void CommandWatcher(object placeholder)
        {
            try
            {
                while (_commandQueue.Count > 0)
                {
                    UCommand tmpCommand = null;
                    if (!_commandQueue.TryDequeue(out tmpCommand))
                    {
                        break;
                    }
                    if (tmpCommand != null && _controllers.ContainsKey(tmpCommand.ControllerID))
                    {
                        ((UBaseVMSController)_controllers[tmpCommand.ControllerID]).QueueCommand(tmpCommand, false);
                    }
                    foreach (UBaseController controller in _controllers.Values)
                    {
                        var tController = (UBaseVMSController)controller;
                        Task.Factory.StartNew(() =>
                        {
                            tController.ProcessQueues();
                        });
                    }

                } //end while
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
            finally
            {
                // Re-armed in finally so the loop continues after errors; the Timeout.Infinite
                // period keeps every firing one-shot.
                _commandWatcherTimer.Change(UBaseManager.COMMANDWATCHER_HEARTBEAT, Timeout.Infinite);
            }
        }

    }
}
