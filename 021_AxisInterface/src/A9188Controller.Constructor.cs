/*
 * Sets up an A9188 controller with its GPIO and action service clients and an event stream parser,
 * and stops real-time polling when the station is removed.
 */
namespace AxisInterface
{
    using IS2000Common.BaseClass;

    internal partial class A9188Controller : WebController
    {
        internal A9188Controller(uint controllerID, string address, int port, int streamPort)
        {
            ControllerID = controllerID;
            Address = address;
            Port = port;
            StreamPort = streamPort;
            SecurePassword = new System.Security.SecureString();
            if (_iniFile == null) _iniFile = new IS2000Common.ISINIFile(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, AXIS_INI_FILE));
            // Both service clients are built from the same address, port and service path and
            // differ only in the client type each factory makes.
            _gpio = AxisServiceClients.Create(SSL, address, port, AxisServiceClients.VAPIX_SERVICES, (b, e) => new AxisGPIOService.AxisGPIOPortClient(b, e));
            _triggerAndMacroActionService = AxisServiceClients.Create(SSL, address, port, AxisServiceClients.VAPIX_SERVICES, (b, e) => new TriggerAndMacroActionService.ActionClient(b, e));
            _eventParser = new AxisMediaParserLib.AxisMediaParser { MediaURL = AxisServiceClients.EventStreamUrl(SSL, address, port) };
            // The same parser instance is also exposed through the EventParser property.
            EventParser = _eventParser;
            _eventParser.OnMetaDataSample += RealtimeEventCallback;
            _eventParser.OnError += RealtimeEventOnError;
        }

        /// <summary>Stops the event stream of a station that is being removed.</summary>
        internal void Stop()
        {
            // Real-time polling is stopped first, then the station is marked as not connected.
            StopRealtimePolling();
            Connected = false;
        }
    }
}
