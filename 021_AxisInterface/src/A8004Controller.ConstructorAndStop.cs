/*
 * Sets up an A8004 controller with its connection details, lock objects and event stream parser,
 * and stops that stream when the station is removed.
 */
namespace AxisInterface
{
    using IS2000Common.BaseClass;

    internal partial class A8004Controller : WebController
    {
        internal A8004Controller(uint controllerID, string address, int port, int streamPort, bool SSLFlag)
        {
            ControllerID = controllerID;
            Address = address;
            Port = port;
            StreamPort = streamPort;
            SSL = SSLFlag;
            _systemTimeObject = new object(); _realtimeEventParserObject = new object();
            _securePassword = new System.Security.SecureString();
            // MinValue marks that no event has been seen and no system time has been requested
            // yet.
            _lastEventDate = System.DateTime.MinValue;
            _lastSystemTimeRequest = System.DateTime.MinValue;
            // The INI file is loaded from the application folder only when it has not been loaded
            // already.
            if (_iniFile == null) _iniFile = new IS2000Common.ISINIFile(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, AXIS_INI_FILE));
            // The parser reads the controller's event stream, and its sample and error callbacks
            // are attached right after.
            _eventParser = new AxisMediaParserLib.AxisMediaParser { MediaURL = AxisServiceClients.EventStreamUrl(SSLFlag, address, port) };
            _eventParser.OnMetaDataSample += RealtimeEventCallback;
            _eventParser.OnError += RealtimeEventOnError;
        }

        /// <summary>Stops the event stream of a station that is being removed.</summary>
        internal void Stop()
        {
            // Stop and Disconnect run only while the parser reports a connection. Connected is
            // cleared in every case.
            if (_eventParser.Status == AxisMediaParserLib.EventParserStatus.stConnected)
            {
                _eventParser.Stop();
                _eventParser.Disconnect();
            }
            Connected = false;
        }
    }
}
