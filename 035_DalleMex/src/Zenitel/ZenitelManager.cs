/*
 * Singleton manager that keeps ZenitelController instances in _controllers, keyed by controller
 * ID. Start only logs and sets running: unlike managers that arm a command timer, it arms none,
 * and its CommandWatcher has an empty body.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using UCommon.AccessControl;
using UCommon.Base;

namespace DalleMex.Zenitel
{
    class ZenitelManager: UBaseManager
    {
        /// <summary>
        /// Public setter, so the shared instance can be replaced.
        /// </summary>
        public static ZenitelManager Instance { get; set; } = new ZenitelManager();


        /// <summary>
        /// Returns true for a new ID and adds the created controller to _controllers.
        /// Repeated calls with the same ID therefore return false.
        /// </summary>
        public override bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, Object> parameters)
        {
            bool result = false;

            try
            {
                if (!_controllers.ContainsKey(controllerID))
                {
                    var ctrl = new Zenitel.ZenitelController(controllerID, ipAddress, port);
                    
                    string password = parameters.ContainsKey("password") ? (string)parameters["password"] : string.Empty;

                    // Indexer assignment is used; the ContainsKey check above already ensures the
                    // ID is new.
                    _controllers[controllerID] = ctrl;

                    result = true;
                }
            }
            catch (Exception err)
            {
                Logger.Error(err);
                // Any exception, including one from the controller constructor, reports failure
                // and leaves _controllers unchanged.
                result = false;
            }

            return result;
        }

        public override void Start()
        {
            Logger.Info("Starting ZenitelManager...");
            running = true;
        }

        public override void Stop()
        {
            base.Stop();
        }
        protected override void CommandWatcher(object placeholder)
        {
        }
    }
}
