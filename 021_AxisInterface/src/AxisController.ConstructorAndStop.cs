/*
 * Sets up one controller's connection to the device and takes it down again. The constructor
 * stores the address, ports and SSL flag, then builds one SOAP client per device service, with
 * both current and legacy clients for most services; the firmware checks in other methods choose
 * which of the two to call. It also creates the realtime event parser and attaches its sample and
 * error handlers. Stop ends that event stream and clears the connection flags.
 */
namespace AxisInterface
{
    using System.Collections.Generic;
    using System.Linq;
    using System.IO;
    using System.Security;
    using IS2000Common;
    using IS2000Common.BaseClass;

    internal partial class AxisController : WebAccessControlController
    {
        internal AxisController(uint controllerID, string address, int port, int streamPort, bool SSLFlag, string serialNumber)
        {
            // Both fields get the same id; other methods here use the private copy in log sources
            // and status messages.
            ControllerID = _controllerID = controllerID;
            Address = address;
            Port = port;
            StreamPort = streamPort;
            SSL = SSLFlag;
            SerialNumber = serialNumber;
            // Starts empty; nothing is put in it here.
            _securePassword = new SecureString();
            // Range(0, A1001_VIRTUAL_IO + 1) gives keys 0 through 32 inclusive, which is 33
            // entries, all false, so key 32 exists as well as key 0.
            VirtualInputs = System.Linq.Enumerable.Range(0, A1001_VIRTUAL_IO + 1).ToDictionary(i => (ushort)i, i => false);
            // Loaded only when not already set, from axis2000.ini in the application's base
            // directory.
            if (_iniFile == null) _iniFile = new ISINIFile(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, AXIS_INI_FILE));

            string v = AxisServiceClients.VAPIX_SERVICES;
            // Every client below gets the same SSL flag, address and port; the lambda turns the
            // binding and endpoint it is handed into the typed client.
            _eventService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new EventLoggerService.EventLoggerPortClient(b, e));
            _scheduleService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new ScheduleService.ScheduleAxisPortClient(b, e));
            _scheduleServiceLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new ScheduleServiceLegacy.SchedulePortClient(b, e));
            _doorControlService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new DoorControlService.DoorControlPortClient(b, e));
            _doorControlServiceLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new DoorControlServiceLegacy.DoorControlPortClient(b, e));
            _pacsService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new PACSService.PACSPortClient(b, e));
            _pacsServiceLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new PACSServiceLegacy.PACSPortClient(b, e));
            // These are separate client instances of the same types as _pacsService and
            // _pacsServiceLegacy above.
            _pacsServiceAccessLevel = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new PACSService.PACSPortClient(b, e));
            _pacsServiceAccessLevelLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new PACSServiceLegacy.PACSPortClient(b, e));
            _userService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new UserService.UserAxisPortClient(b, e));
            _userServiceLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new UserServiceLegacy.UserPortClient(b, e));
            _pacsAxisService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new PACSAxisService.PACSAxisPortClient(b, e));
            _pacsAxisServiceLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new PACSAxisServiceLegacy.PACSAxisPortClient(b, e));
            _axisIDpointService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new AxisIdPointService.AxisIdPointPortClient(b, e));
            _axisIDpointServiceLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new AxisIdPointServiceLegacy.AxisIdPointPortClient(b, e));
            _idpointService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new IDPointService.IdPointPortClient(b, e));
            _idpointServiceLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new IdPointServiceLegacy.IdPointPortClient(b, e));
            _axisDoorService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new AxisDoorControlService.AxisDoorControlPortClient(b, e));
            _axisDoorServiceLegacy = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new AxisDoorControlServiceLegacy.AxisDoorControlPortClient(b, e));
            _axisIOService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new AxisIOService.AxisIoPortClient(b, e));
            _triggerAndMacroActionService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new TriggerAndMacroActionService.ActionClient(b, e));
            _triggerAndMacroEventService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new TriggerAndMacroEventService.EventClient(b, e));
            // This is the only client given a different path, the same value as VAPIX_IO rather
            // than the services path.
            _remoteIOService = AxisServiceClients.Create(SSLFlag, address, port, "/vapix/axrio", (b, e) => new AxisRemoteIO.RemoteIOPortClient(b, e));
            _axisConnectionService = AxisServiceClients.Create(SSLFlag, address, port, v, (b, e) => new ConnectionService.ConnectionPortClient(b, e));

            _realtimeEventConnstring = AxisServiceClients.EventStreamUrl(SSLFlag, address, port);
            // The parser reads from the event stream URL built from the same SSL flag, address and
            // port.
            _eventParser = new AxisMediaParserLib.AxisMediaParser { MediaURL = _realtimeEventConnstring };
            // The handlers are attached once, here, so samples and errors from any later run of
            // the stream reach these two methods.
            _eventParser.OnMetaDataSample += RealtimeEventCallback;
            _eventParser.OnError += RealtimeEventOnError;
        }

        /// <summary>Stops the event stream of a controller that is being removed.</summary>
        internal void Stop()
        {
            // The stream is stopped before the flags are cleared, so the controller then reads as
            // neither connected nor ready for commands.
            StopRealtimePolling();
            _connected = false;
            _readyForCommands = false;
        }
    }
}
