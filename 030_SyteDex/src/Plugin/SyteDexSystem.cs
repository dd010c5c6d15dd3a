/*
 * Access control system instance that owns the six SyteDex managers. It exposes them both through
 * the platform's ACSystem overrides and, with their concrete types, through ISystem. Init creates
 * the managers, each given this system, and then restores the last event ID from the INI file.
 * SetProperties applies the address, port and debug settings and rebuilds the external browser
 * command. LastEventID is lock-guarded and written to the INI file on every set, so the value is
 * read back on the next Init.
 */
extern alias VideoOS_Platform;
using SyteDex.Managers;
using SyteDex.Objects;
using System;
using System.Collections.Generic;
using System.Threading;
using VideoOS.Platform.AccessControl;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Plugin
{
    public class SyteDexSystem : ACSystem, ISystem
    {
        SyteDexConnectionManager _connectionManager;
        SyteDexConfigurationManager _configurationManager;
        SyteDexCredentialHolderManager _credentialHolderManager;
        SyteDexCommandManager _commandManager;
        SyteDexStateManager _stateManager;
        SyteDexEventManager _eventManager;
        long _lastEventID;

        /// <summary>
        /// These getters return null until Init has run.
        /// </summary>
        public override ACConnectionManager ConnectionManager => _connectionManager;

        public override ACConfigurationManager ConfigurationManager => _configurationManager;

        public override ACCredentialHolderManager CredentialHolderManager => _credentialHolderManager;

        public override ACCommandManager CommandManager => _commandManager;

        public override ACStateManager StateManager => _stateManager;

        public override ACEventManager EventManager => _eventManager;


        /// <summary>
        /// Empty until SetProperties rebuilds it.
        /// </summary>
        private List<ACExternalCommand> _externalCommands = new List<ACExternalCommand>();
        public override IEnumerable<ACExternalCommand> ExternalCommands => _externalCommands;

        #region Properties

        /// <summary>
        /// The explicit ISystem members hand the same manager instances to SyteDex code with their
        /// concrete types.
        /// </summary>
        SyteDexConnectionManager ISystem.ConnectionManager => _connectionManager;

        SyteDexConfigurationManager ISystem.ConfigurationManager => _configurationManager;

        SyteDexCredentialHolderManager ISystem.CredentialHolderManager => _credentialHolderManager;

        SyteDexCommandManager ISystem.CommandManager => _commandManager;

        SyteDexStateManager ISystem.StateManager => _stateManager;

        SyteDexEventManager ISystem.EventManager => _eventManager;

        private ISINIFile IniFile { get; set; }

        private object _eventIdLock = new object();
        /// <summary>
        /// Reads and writes both take the lock. A write also saves the value to section EventID,
        /// key LastEventID, under the same lock, so IniFile must exist before the first set.
        /// </summary>
        internal long LastEventID
        {
            get
            {
                lock (_eventIdLock)
                {
                    return _lastEventID;
                }
            }
            set
            {
                lock (_eventIdLock)
                {
                    _lastEventID = value;
                    IniFile.IniWriteValue("EventID", "LastEventID", _lastEventID.ToString());
                }
            }
        }
        #endregion

        public override void Init(ACConfiguration configuration)
        {
            // Blocks the calling thread for ten seconds before any manager exists.
            Thread.Sleep(10000);
            // Each manager receives this system; the configuration manager also receives the
            // platform configuration.
            _connectionManager = new SyteDexConnectionManager(this);
            _configurationManager = new SyteDexConfigurationManager(this, configuration);
            _credentialHolderManager = new SyteDexCredentialHolderManager(this);
            _commandManager = new SyteDexCommandManager(this);
            _stateManager = new SyteDexStateManager(this);
            _eventManager = new SyteDexEventManager(this);

            IniFile = new ISINIFile("is2000.ini");
            var x = IniFile.IniReadValue("EventID", "LastEventID");
            long y = 0;
            // A missing or non-numeric value makes TryParse set y to 0. Assigning LastEventID then
            // writes it straight back, so an empty entry is saved as "0".
            long.TryParse(x, out y);
            LastEventID = y;
        }

        public override void Close()
        {
            // Only the configuration manager is told to unload. Init must have run first, or the
            // field is still null.
            _configurationManager.UnloadConfiguration();
        }

        public override void SetProperties(IEnumerable<ACProperty> properties)
        {
            foreach (var acp in properties)
            {
                // Keys are matched case-sensitively, and keys not listed here are ignored.
                switch (acp.Key)
                {
                    case "address":
                        {
                            _configurationManager.Address = acp.Value;
                            break;
                        }
                    case "port":
                        {
                            var port = _configurationManager.Port;
                            // If the text fails to parse, TryParse sets port to 0, so Port becomes
                            // 0; "8080" sets 8080.
                            int.TryParse(acp.Value, out port);
                            _configurationManager.Port = port;
                            break;
                        }
                    case "debug":
                        {
                            var debug = false;
                            // Only text that bool.TryParse reads as true, such as "true" or
                            // "True", selects Information. Anything else, including unparsable
                            // text, selects Error.
                            bool.TryParse(acp.Value, out debug);
                            Logger.Instance.LogLevel = debug ? LoggingLevel.Information : LoggingLevel.Error;
                            break;
                        }
                }
            }

            _externalCommands.Clear();
            // Built after the loop from the configuration manager's current address and port, so
            // it reflects values set by earlier calls too. The Uri constructor throws if the
            // address makes the text an invalid URI, leaving the list empty.
            var uriIS = new Uri(string.Format("http://{0}:{1}/index.html", _configurationManager.Address, _configurationManager.Port));
            // After a successful call the list holds exactly this one command.
            _externalCommands.Add(new ACExternalCommand(string.Empty, uriIS.ToString(), ACExternalCommandTypes.OpenUrlInExternalBrowser, 1));
        }
    }
}
