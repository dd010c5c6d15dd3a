/*
 * Drives administrative work on an Axis access control device: a factory reset and a restart over
 * plain HTTP requests, a periodic date/time heartbeat, and full or incremental panel provisioning
 * through the device's service proxies. The heartbeat reads the controller clock and counts
 * consecutive and total missed and successful beats. On the first good beat after a disconnect, it
 * reloads the door, door configuration, access point and IO caches, restarts realtime polling and
 * resends IO states. The provisioning methods either wipe and rebuild or only add configuration
 * through generator helpers, then reload the same caches. Each provisioning method has a legacy
 * twin that uses the older proxies, and every outcome is reported to IS2000 by raising
 * EventAvailable with pipe-delimited result strings.
 */
using AxisInterface.AxisDoorControlService;
using AxisInterface.AxisDoorControlServiceLegacy;
using AxisInterface.AxisIdPointService;
using AxisInterface.AxisIdPointServiceLegacy;
using AxisInterface.AxisIOService;
using AxisInterface.ConnectionService;
using AxisInterface.DoorControlServiceLegacy;
using AxisInterface.PACSAxisService;
using AxisInterface.PACSServiceLegacy;
#pragma warning disable CS1591
using IS2000Common;
using IS2000Common.BaseClass;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Security;
using System.Web;
namespace AxisInterface
{
    /// <summary>
    /// Class containing the Axis specific methods to control the Axis PE and Door IO modules
    /// </summary>
    internal partial class AxisController : WebAccessControlController
    {
        #region Controller Methods
        /// <summary>
        /// Method that will call the controller to reset the module
        /// </summary>
        protected void ResetController()
        {
            string response = string.Empty;

            try
            {
                // The scheme follows the SSL flag, and the request goes to the device's admin
                // factorydefault CGI on the configured address and port, with nothing after the
                // question mark.
                HttpWebRequest webRequest = (true == SSL) ? (HttpWebRequest)WebRequest.Create(string.Format("https://{0}:{1}/axis-cgi/admin/factorydefault.cgi?", Address, Port)) : (HttpWebRequest)WebRequest.Create(string.Format("http://{0}:{1}/axis-cgi/admin/factorydefault.cgi?", Address, Port));
                // Authenticates with Username and the stored secure password. No Timeout is set,
                // so the HttpWebRequest default applies and a device that does not answer can hold
                // this call for that long.
                webRequest.Credentials = new NetworkCredential(Username, _securePassword);
                // BindIPEndpointCallback picks the local endpoint the outgoing connection binds
                // to. The delegate is set on the ServicePoint, which the framework shares among
                // requests to the same scheme, host and port.
                webRequest.ServicePoint.BindIPEndPointDelegate = new BindIPEndPoint(BindIPEndpointCallback);

                // The body is read to the end, and the response, stream and reader are disposed by
                // the nested using blocks. GetResponse raises a WebException for a non-success
                // HTTP status, so such replies fall into the catch below.
                using (WebResponse webResponse = webRequest.GetResponse())
                {
                    using (Stream responseStream = webResponse.GetResponseStream())
                    {
                        using (StreamReader responseReader = new StreamReader(responseStream))
                        {
                            response = responseReader.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure is only logged. The caller gets no return value or event either
                // way, so success or failure of the reset is not reported to IS2000 from here.
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, string.Format("Controller {0}", Address), "GetControllerInfo()", ex);
            }
        }
        /// <summary>
        /// Retrieves the controller's date and time as a heartbeat. When the controller (re)connects, the configuration is loaded
        /// and the IO states are resynchronized.
        /// </summary>
        protected void GetSystemDateTime()
        {
            // timer covers the whole heartbeat for the transaction and performance log lines.
            // stopwatchGetTime covers only the date.cgi round trip, and that figure is also sent
            // to IS2000 as a result entry.
            Stopwatch timer = new Stopwatch();
            Stopwatch stopwatchGetTime = new Stopwatch();

            timer.Start();
            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Transaction, string.Concat(DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), " - ", Address, " - ", "GetSystemDateTime()"));
            try
            {
                // An empty SerialNumber means device information has not been read yet, so it is
                // fetched before the reachability check. This happens on every beat until the
                // serial number is filled.
                if (string.IsNullOrEmpty(SerialNumber))
                {
                    GetControllerInfo();
                }

                // When the controller cannot be reached, no HTTP call is made. The beat counts as
                // missed on both the consecutive counter (_missedHeartbeat) and the running total.
                if (false == IsNetworkAccessible())
                {
                    _missedHeartbeat++;
                    _totalMissedHeartbeats++;
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - Destination could not be reached. Missed Heartbeat Count : {4} ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()", _missedHeartbeat));
                }
                else
                {
                    string htmlResponseGetTime = string.Empty;
                    string posix = string.Empty;

                    // The informational progress lines in this method are written only while
                    // _connected is false. Reconnect attempts are therefore traced step by step,
                    // while healthy beats on a connected controller add no log lines here.
                    if (!this._connected)
                    {
                        IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - Retrieving posix string. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()"));
                    }

                    // The POSIX time zone string is fetched once and cached in _posixString. It is
                    // requested again on each beat only while it stays empty, for example after an
                    // empty response.
                    if (string.IsNullOrEmpty(_posixString))
                    {
                        string address = string.Empty;

                        if (!this._connected)
                        {
                            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - posix QuickGetStr() started. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()"));
                        }

                        // Asks param.cgi to list only the root.Time.POSIXTimeZone parameter, using
                        // the same scheme choice as every other URL here.
                        address = (true == SSL) ? string.Format("https://{0}:{1}/axis-cgi/view/param.cgi?action=list&group=root.Time.POSIXTimeZone", Address, Port) : string.Format("http://{0}:{1}/axis-cgi/view/param.cgi?action=list&group=root.Time.POSIXTimeZone", Address, Port);
                        // The first argument is the caller label passed to ChilKatHttp; the two
                        // fives are the same numeric arguments used for the date request below.
                        htmlResponseGetTime = ChilKatHttp("GetSystemDateTime()", address, 5, 5);

                        if (!this._connected)
                        {
                            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - posix QuickGetStr() finished. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()"));
                        }

                        // The reply is a key=value line. Splitting on '=' and taking the second
                        // segment, then stripping newlines, turns a reply such as
                        // root.Time.POSIXTimeZone=ABC0\n into the cached value ABC0. An empty
                        // reply leaves the cache empty, so the fetch is retried next beat.
                        if (false == string.IsNullOrEmpty(htmlResponseGetTime))
                        {
                            string[] splitList = htmlResponseGetTime.Split(new char[] { '=' });
                            _posixString = splitList[1].Replace("\n", "");
                        }
                    }
                    stopwatchGetTime.Start();
                    if (!this._connected)
                    {
                        IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - date/time QuickGetStr() started. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()"));
                    }

                    // date.cgi with action=get returns the controller's current date and time as
                    // text, which decides whether this beat succeeds.
                    string address2 = (true == SSL) ? string.Format("https://{0}:{1}/axis-cgi/date.cgi?action=get", Address, Port) : string.Format("http://{0}:{1}/axis-cgi/date.cgi?action=get", Address, Port);
                    string dateParam = ChilKatHttp("GetSystemDateTime()",
                                                      address2, 5, 5);

                    if (!this._connected)
                    {
                        IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - date/time QuickGetStr() finished. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()"));
                    }
                    stopwatchGetTime.Stop();

                    DateTime dt = default(DateTime);

                    // A beat succeeds only when the body is not the empty string and
                    // DateTime.TryParse accepts it under the current culture. Any other reply
                    // falls to the else branch below and counts as a missed beat.
                    if (string.Empty != dateParam && DateTime.TryParse(dateParam, out dt))
                    {
                        ISMessage message = new ISMessage();
                        message.ControllerID = _controllerID;
                        message.CommandType = IS2000Common.Enums.ISCommandType.SystemTime;
                        message.IPAddress = Address;
                        message.PointType = IS2000Common.Enums.ISPoint.Controller;
                        // SE009 carries the controller time in the layout code|time|controller
                        // id|CONTROLLER followed by three empty fields. Each result is keyed by a
                        // new GUID string.
                        message.results.Add(Guid.NewGuid().ToString(), "SE009" + "|" + dt.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER|||");

                        // Adds the measured date.cgi round-trip time, in milliseconds, as a
                        // free-text result on the same message.
                        message.results.Add(Guid.NewGuid().ToString(), "Date Get took " + stopwatchGetTime.ElapsedMilliseconds.ToString() + "ms");

                        // The first successful beat while _connected is false is the reconnect
                        // point. Device info is reread, PO001 is added, the caches are refilled,
                        // credential statistics are attached and both connection flags are set.
                        // Later beats skip all of this.
                        if (!this._connected)
                        {
                            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - Retrieving controller configuration. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()"));
                            // GetControllerInfo runs again at every reconnect, before the firmware
                            // version check below picks between the current and legacy services.
                            GetControllerInfo();

                            //determine the posix to be used
                            posix = (true == UseServerTime) ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

                            //send out the posix and time information once the connection is established
                            message.results.Add(Guid.NewGuid().ToString(), "PO001" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER|||");

                            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "ControllerOnline()"));

                            // Left empty when the statistics call returns nothing, and then no
                            // extra result is added.
                            string cardStats = string.Empty;
                            // Firmware 1.50 and later, including any later major version, uses the
                            // current services. Every older version uses the legacy services.
                            if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                            {
                                // These fill the instance caches _doors, _doorConfigList,
                                // _accessPoints and _ioAssign that other methods read. The legacy
                                // branch fills the legacy arrays instead, and both branches fill
                                // _ioAssign from the same IO service.
                                _axisDoorService.GetDoorList(null, null, out _doors);
                                _axisDoorService.GetDoorConfigurationList(null, null, out _doorConfigList);
                                _pacsAxisService.GetAccessPointList(null, null, out _accessPoints);
                                _ioAssign = _axisIOService.GetIoAssignmentList();

                                // The credential summary from the current services is appended to
                                // the same outgoing message as another result.
                                cardStats = GetCredentialStats();
                            }
                            else
                            {
                                // The legacy branch uses three different proxies: the legacy door
                                // control service for doors, the legacy Axis door service for door
                                // configurations, and the legacy PACS service for access points.
                                _doorControlServiceLegacy.GetDoorList(null, null, out _doorsLegacy);
                                _axisDoorServiceLegacy.GetDoorConfigurationList(null, null, out _doorConfigListLegacy);
                                _pacsServiceLegacy.GetAccessPointList(null, null, out _accessPointsLegacy);
                                _ioAssign = _axisIOService.GetIoAssignmentList();

                                cardStats = GetCredentialStatsLegacy();
                            }

                            if (false == string.IsNullOrEmpty(cardStats))
                            {
                                message.results.Add(Guid.NewGuid().ToString(), cardStats);
                            }

                            // _connected keeps this block from running again on later beats.
                            // _reconnectRealtime triggers the polling restart and IO resync just
                            // below.
                            _connected = true;
                            _reconnectRealtime = true;
                        }

                        //Send the time, posix and controller messages to IS2000
                        EventAvailable(this, new ISMessageArgs { message = message });

                        // Runs whenever _reconnectRealtime is true. This method sets the flag only
                        // at reconnect and never clears it. The time and configuration message has
                        // already been raised at this point, so IO states always arrive after it.
                        if (true == _reconnectRealtime)
                        {
                            //stating realtime alarm monitoring
                            this.StopRealtimePolling();
                            // Polling is stopped and then started, so it restarts from its current
                            // state instead of being started a second time. Only after that is
                            // _readyForCommands set.
                            this.StartRealtimePolling();

                            _readyForCommands = true;

                            // A fresh message is built so the IO state results go out as their own
                            // event, separate from the time and configuration results.
                            message = new ISMessage();
                            message.ControllerID = _controllerID;
                            message.CommandType = IS2000Common.Enums.ISCommandType.SystemTime;
                            message.IPAddress = Address;
                            message.PointType = IS2000Common.Enums.ISPoint.Controller;

                            //this block is used WHENEVER realtime monitoring is going through a disconnect / reconnect state in order to resync the IO states
                            string inputMonitor = string.Empty;

                            // Queries port.cgi for the active state of ports 1 and 2, using the
                            // same scheme choice as the other requests.
                            string address3 = (true == SSL) ? string.Format("https://{0}:{1}/axis-cgi/io/port.cgi?checkactive=1,2", Address, Port) : string.Format("http://{0}:{1}/axis-cgi/io/port.cgi?checkactive=1,2", Address, Port);

                            // This request uses the numeric arguments 10 and 10, larger than the 5
                            // and 5 used for the date calls.
                            string wholeResponse = ChilKatHttp("SetSystemDateTime()", address3, 10, 10);

                            // Each non-empty line of the reply describes one port. An empty reply
                            // yields no lines, and then an IO message with no results is raised.
                            string[] ioStates = wholeResponse.Split(new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);

                            //determine the posix to be used
                            posix = (true == UseServerTime) ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

                            // Each line is split on '='. A value equal to "active" maps to state 1
                            // and anything else to 0. The first four characters of the key are
                            // dropped and the rest is parsed as the IO number, so port1=active
                            // gives PSTATE|time|id|IO|1|1.
                            foreach (string io in ioStates)
                            {
                                string[] ioSplit = io.Split(new char[] { '=' }, StringSplitOptions.RemoveEmptyEntries);
                                string state = (true == ioSplit[1].Equals("active")) ? "1" : "0";
                                // A key shorter than four characters or a non-numeric remainder
                                // throws here. The exception goes to the outer catch, which counts
                                // the beat as missed even though the date was read.
                                int number = int.Parse(ioSplit[0].Remove(0, 4));
                                message.results.Add(Guid.NewGuid().ToString(), "PSTATE" + "|" + posix + "|" + _controllerID.ToString() + "|IO|" + number.ToString() + "|" + state);
                            }
                            EventAvailable(this, new ISMessageArgs { message = message });
                        }

                        // Consecutive misses reset only after a parsed date and a completed
                        // reconnect or resync step. The success total grows by one per good beat.
                        _missedHeartbeat = 0;
                        _totalSuccessHeartbeats++;
                    }
                    else
                    {
                        // A non-empty but unparsable reply is handled the same way as an empty
                        // one. Both counters rise, and the raw text is logged for diagnosis.
                        _totalMissedHeartbeats++;
                        _missedHeartbeat++;
                        IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - retrieving of date/time contained no data. Missed Heartbeat: {4} - DateParm : {5}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()", _missedHeartbeat, string.IsNullOrEmpty(dateParam) ? string.Empty : dateParam));
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception anywhere in the beat, including from the reconnect or IO resync
                // work, counts as one missed beat.
                _totalMissedHeartbeats++;
                _missedHeartbeat++;
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, "Controller " + ControllerID.ToString() + " - Address " + Address, "GetSystemDateTime()", e);
            }
            finally
            {
                // _lastSystemTimeRequest and _dateRequested are read by other code that locks
                // _systemTimeObject. Clearing _dateRequested in finally lets the next heartbeat be
                // requested whether this one succeeded, missed or threw.
                lock (_systemTimeObject)
                {
                    _lastSystemTimeRequest = DateTime.Now;
                    _dateRequested = false;
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.VERBOSE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - " + "LastSystemTimeRequest Set() - DateRequested : " + _dateRequested.ToString() + " _lastSystemTimeRequest : " + _lastSystemTimeRequest.ToString("MMM dd, yyyy HH:mm:ss:fff"));
                }
            }
            // The elapsed time and the cumulative beat counters are logged once per call, after
            // the finally block, on every path.
            timer.Stop();
            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Transaction, string.Concat(DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), " - ", Address, " - ", "GetSystemDateTime()", " Elapsed Time:", timer.ElapsedMilliseconds.ToString()));
            IS2000Common.Logger.Instance.PerformanceWriteLine(IS2000Common.Enums.ISLoggingLevel.Informational, string.Format("{0} - {1} - Controller {2}  - {3} - Total Successful Heartbeat : {4} - Total Missed Heartbeat : {5} - Current Missed Heartbeats : {6}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, "GetSystemDateTime()", _totalSuccessHeartbeats, _totalMissedHeartbeats, _missedHeartbeat));
        }
        /// <summary>
        /// Callback routine used to terminate datetime call
        /// </summary>
        protected void FinishedProcessingSystemDateTime(IAsyncResult ar)
        {
            // AsyncState must be the ProcessSystemDate delegate that started the asynchronous
            // call. EndInvoke completes that call, and any exception it rethrows is discarded,
            // because GetSystemDateTime already logs and counts its own failures.
            ProcessSystemDate caller = (ProcessSystemDate)ar.AsyncState;
            try
            {
                caller.EndInvoke(ar);
            }
            catch { }
        }

        /// <summary>
        /// Method that removes all of the current access point, door, and id point settings first then generates the needed
        /// settings to constitute a given door. Options include regular, exit request, and elevator control functionality.
        /// </summary>
        protected void InitializePanel(AxisPanelSettings settings)
        {
            // One list is reused for every removal batch and cleared before each batch, so tokens
            // from one kind of object never reach another Remove call.
            List<string> tokenList = new List<string>();
            PACSAxisService.AccessController[] accessCon;
            AxisDoorControlService.Door[] doorList;
            AxisDoorControlService.DoorConfiguration[] doorConfigList;
            AxisIdPointService.IdPointConfiguration[] idPointConfigs;
            AxisIdPointService.IdDataConfiguration[] idDataConfigs;
            PACSAxisService.AccessPoint[] accessPoints;
            string[] tokens;
            bool success = false;

            ISMessage response = new ISMessage();
            response.ControllerID = _controllerID;
            response.CommandType = IS2000Common.Enums.ISCommandType.InitializePanel;
            response.IPAddress = Address;
            response.PointType = IS2000Common.Enums.ISPoint.Controller;

            try
            {
                //Cleanout old data
                _pacsAxisService.GetAccessControllerList(null, null, out accessCon);
                // All six lists are read before anything is removed. The id data tokens and every
                // removal set therefore reflect the device state at the start of initialization.
                _axisDoorService.GetDoorList(null, null, out doorList);
                _axisIDpointService.GetIdPointConfigurationList(null, null, out idPointConfigs);
                _axisDoorService.GetDoorConfigurationList(null, null, out doorConfigList);
                _axisIDpointService.GetIdDataConfigurationList(null, null, out idDataConfigs);
                _pacsAxisService.GetAccessPointList(null, null, out accessPoints);

                //Convert the id data list into tokens for future use
                tokens = new string[idDataConfigs.Length];
                // Id data configurations are never removed here. Their tokens are kept and passed
                // to GenerateIDPoints, so the new id points can refer to the existing id data
                // entries.
                for (int i = 0; i < idDataConfigs.Length; i++)
                {
                    tokens[i] = idDataConfigs[i].token;
                }

                //Remove the old settings based on the above queries
                if (accessCon.Length != 0)
                {
                    // Removal runs in this order: access controllers, access points, doors, door
                    // configurations, then id point configurations. Each Remove call is skipped
                    // when its list is empty, so a blank device triggers no removal requests.
                    tokenList.Clear();
                    foreach (PACSAxisService.AccessController access in accessCon)
                    {
                        tokenList.Add(access.token);
                    }
                    // If a service returns a null array instead of an empty one, reading Length
                    // throws. The whole initialization then ends in the catch and reports SE061.
                    _pacsAxisService.RemoveAccessController(tokenList.ToArray());
                }

                if (accessPoints.Length != 0)
                {
                    tokenList.Clear();
                    foreach (PACSAxisService.AccessPoint point in accessPoints)
                    {
                        tokenList.Add(point.token);
                    }
                    _pacsAxisService.RemoveAccessPoint(tokenList.ToArray());
                }

                if (doorList.Length != 0)
                {
                    tokenList.Clear();
                    foreach (AxisDoorControlService.Door door in doorList)
                    {
                        tokenList.Add(door.token);
                    }
                    _axisDoorService.RemoveDoor(tokenList.ToArray());
                }

                if (doorConfigList.Length != 0)
                {
                    tokenList.Clear();
                    foreach (AxisDoorControlService.DoorConfiguration config in doorConfigList)
                    {
                        tokenList.Add(config.token);
                    }
                    _axisDoorService.RemoveDoorConfiguration(tokenList.ToArray());
                }

                if (idPointConfigs.Length != 0)
                {
                    tokenList.Clear();
                    foreach (AxisIdPointService.IdPointConfiguration config in idPointConfigs)
                    {
                        tokenList.Add(config.token);
                    }
                    _axisIDpointService.RemoveIdPointConfiguration(tokenList.ToArray());
                }

                // Standalone mode is set only when the device reports it off, which avoids a
                // redundant write on devices already in that mode.
                if (false == _axisConnectionService.GetStandAloneMode())
                {
                    _axisConnectionService.SetStandAloneMode(true);
                }

                //Check all master Authenications for standard and extended use
                CheckAuthProfiles();

                //add new configs
                GenerateAccess(settings);

                //If the panel needs to be setup for elevator control give standard IO device Names and Descriptions for future Device Identifications by user.
                if (settings.DoorSetupType == DoorSetup.ElevatorControl)
                {
                    // Elevator control first adds the remote IO boards and then generates the
                    // elevator doors. Other setups take the regular door generator.
                    AddRemoteIOBoards(settings);
                    GenerateElevatorDoors(settings);
                }
                else
                {
                    GenerateDoors(settings);
                }

                // Receives the id data tokens captured before cleanup, in the order the device
                // listed them.
                GenerateIDPoints(settings, tokens);

                // IO generation runs after doors and id points are in place.
                GenerateIO(settings);

                // After generation, the caches are refilled from the device so they hold the newly
                // created tokens. An exception before this point leaves them with their earlier
                // contents.
                _axisDoorService.GetDoorList(null, null, out _doors);
                _axisDoorService.GetDoorConfigurationList(null, null, out _doorConfigList);
                _pacsAxisService.GetAccessPointList(null, null, out _accessPoints);
                _ioAssign = _axisIOService.GetIoAssignmentList();

                // success becomes true only if every step above returned normally. Any throw skips
                // it, and the SE061 result is reported.
                success = true;
            }
            catch (Exception e)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, "Controller " + Address, "InitializePanel()", e);
            }

            // The timestamp is computed outside the try, so it is sent on success and failure
            // alike. With UseServerTime it is the server clock. Otherwise it is UTC now, converted
            // through the cached _posixString with DSTEnabled.
            string posix = (true == UseServerTime) ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);
            if (true == success)
            {
                // SE060 marks success and SE061 marks failure. Both use code|time|controller
                // id|CONTROLLER, an empty field and 0.
                response.results.Add(Guid.NewGuid().ToString(), "SE060" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            else
            {
                response.results.Add(Guid.NewGuid().ToString(), "SE061" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }

            // Exactly one InitializePanel event is raised per call, after all work and any logged
            // exception.
            EventAvailable(this, new ISMessageArgs { message = response });
        }
        /// <summary>
        /// Legacy counterpart of InitializePanel. It keeps the same removal order, standalone
        /// check, generation sequence and SE060/SE061 reporting, but goes through the legacy
        /// proxies and legacy generators and refills the legacy caches plus _ioAssign.
        /// AddRemoteIOBoards and _axisConnectionService are shared with the current path.
        /// </summary>
        protected void InitializePanelLegacy(AxisPanelSettings settings)
        {
            List<string> tokenList = new List<string>();
            PACSServiceLegacy.AccessController[] accessCon;
            DoorControlServiceLegacy.Door[] doorList;
            AxisDoorControlServiceLegacy.DoorConfiguration[] doorConfigList;
            AxisIdPointServiceLegacy.IdPointConfiguration[] idPointConfigs;
            AxisIdPointServiceLegacy.IdDataConfiguration[] idDataConfigs;
            PACSServiceLegacy.AccessPoint[] accessPoints;
            string[] tokens;
            bool success = false;

            ISMessage response = new ISMessage();
            response.ControllerID = _controllerID;
            response.CommandType = IS2000Common.Enums.ISCommandType.InitializePanel;
            response.IPAddress = Address;
            response.PointType = IS2000Common.Enums.ISPoint.Controller;

            try
            {
                //Cleanout old data
                _pacsServiceLegacy.GetAccessControllerList(null, null, out accessCon);
                // Doors come from the legacy door control proxy, while door configurations come
                // from the legacy Axis door proxy. The removals below use the same split.
                _doorControlServiceLegacy.GetDoorList(null, null, out doorList);
                _axisIDpointServiceLegacy.GetIdPointConfigurationList(null, null, out idPointConfigs);
                _axisDoorServiceLegacy.GetDoorConfigurationList(null, null, out doorConfigList);
                _axisIDpointServiceLegacy.GetIdDataConfigurationList(null, null, out idDataConfigs);
                _pacsServiceLegacy.GetAccessPointList(null, null, out accessPoints);

                //Convert the id data list into tokens for future use
                tokens = new string[idDataConfigs.Length];
                for (int i = 0; i < idDataConfigs.Length; i++)
                {
                    tokens[i] = idDataConfigs[i].token;
                }

                //Remove the old settings based on the above queries
                if (accessCon.Length != 0)
                {
                    tokenList.Clear();
                    foreach (PACSServiceLegacy.AccessController access in accessCon)
                    {
                        tokenList.Add(access.token);
                    }
                    _pacsServiceLegacy.RemoveAccessController(tokenList.ToArray());
                }

                if (accessPoints.Length != 0)
                {
                    tokenList.Clear();
                    foreach (PACSServiceLegacy.AccessPoint point in accessPoints)
                    {
                        tokenList.Add(point.token);
                    }
                    _pacsServiceLegacy.RemoveAccessPoint(tokenList.ToArray());
                }

                if (doorList.Length != 0)
                {
                    tokenList.Clear();
                    foreach (DoorControlServiceLegacy.Door door in doorList)
                    {
                        tokenList.Add(door.token);
                    }
                    _doorControlServiceLegacy.RemoveDoor(tokenList.ToArray());
                }

                if (doorConfigList.Length != 0)
                {
                    tokenList.Clear();
                    foreach (AxisDoorControlServiceLegacy.DoorConfiguration config in doorConfigList)
                    {
                        tokenList.Add(config.token);
                    }
                    _axisDoorServiceLegacy.RemoveDoorConfiguration(tokenList.ToArray());
                }

                if (idPointConfigs.Length != 0)
                {
                    tokenList.Clear();
                    foreach (AxisIdPointServiceLegacy.IdPointConfiguration config in idPointConfigs)
                    {
                        tokenList.Add(config.token);
                    }
                    _axisIDpointServiceLegacy.RemoveIdPointConfiguration(tokenList.ToArray());
                }
                
                if (false == _axisConnectionService.GetStandAloneMode())
                {
                    _axisConnectionService.SetStandAloneMode(true);
                }

                //Check all master Authenications for standard and extended use
                CheckAuthProfilesLegacy();

                //add new configs
                GenerateAccessLegacy(settings);

                //If the panel needs to be setup for elevator control give standard IO device Names and Descriptions for future Device Identifications by user.
                if (settings.DoorSetupType == DoorSetup.ElevatorControl)
                {
                    AddRemoteIOBoards(settings);
                    GenerateElevatorDoorsLegacy(settings);
                }
                else
                {
                    GenerateDoorsLegacy(settings);
                }

                // The id data tokens from the legacy id point service are passed to the legacy id
                // point generator.
                GenerateIDPointsLegacy(settings, tokens);

                GenerateIOLegacy(settings);
                
                // Refills the legacy caches. _ioAssign is shared with the current path and is
                // overwritten here too.
                _doorControlServiceLegacy.GetDoorList(null, null, out _doorsLegacy);
                _axisDoorServiceLegacy.GetDoorConfigurationList(null, null, out _doorConfigListLegacy);
                _pacsServiceLegacy.GetAccessPointList(null, null, out _accessPointsLegacy);
                _ioAssign = _axisIOService.GetIoAssignmentList();

                success = true;
            }
            catch (Exception e)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, "Controller " + Address, "InitializePanel()", e);
            }

            string posix = (true == UseServerTime) ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);
            if (true == success)
            {
                response.results.Add(Guid.NewGuid().ToString(), "SE060" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            else
            {
                response.results.Add(Guid.NewGuid().ToString(), "SE061" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }

            EventAvailable(this, new ISMessageArgs { message = response });
        }
        /// <summary>
        /// Method that updates the axis access point, door, and ID point settings based off of the settings implemetned by the user. The biggest difference between this
        /// method and the InitilizeAccessPoint the method doesn't delete all of the settings and then regenerate them but instead will either update existing axis access points
        /// or add new ones for additional doors configured by the user. This method also respects the user supplied information in the basic system setup tabs in regards
        /// to the panel IP Address, controller ID, and virtual IO point count. Doing so assures that readers, ids, doors, devices, and readers will retain their previous identification numbers as
        /// chosen by the user for backwards compatibility with IS2000.
        /// </summary>
        protected void UpdateControllerSettings(AxisPanelSettings settings)
        {
            bool success = false;

            ISMessage response = new ISMessage();
            response.ControllerID = _controllerID;
            response.CommandType = IS2000Common.Enums.ISCommandType.UpdateSettings;
            response.IPAddress = Address;
            response.PointType = IS2000Common.Enums.ISPoint.Controller;
            
            try
            {
                // Unlike InitializePanel, nothing is removed. Only the id data tokens are read,
                // and the generators below run against whatever configuration the device already
                // holds.
                AxisIdPointService.IdDataConfiguration[] idDataConfigs;
                _axisIDpointService.GetIdDataConfigurationList(null, null, out idDataConfigs);

                //Convert the id data list into tokens for future use
                string[] tokens = new string[idDataConfigs.Length];
                for (int i = 0; i < idDataConfigs.Length; i++)
                {
                    tokens[i] = idDataConfigs[i].token;
                }

                //add new configs
                GenerateAccess(settings);

                if (settings.DoorSetupType == DoorSetup.ElevatorControl)
                {
                    // Remote IO boards are added again on each update in elevator mode, before the
                    // elevator doors are generated.
                    AddRemoteIOBoards(settings);
                    GenerateElevatorDoors(settings);
                }
                else
                {
                    GenerateDoors(settings);
                }

                GenerateIDPoints(settings, tokens);

                GenerateIO(settings);
                
                // The door, door configuration, access point and IO assignment caches are
                // reloaded so they hold the tokens the controller has just created.
                _axisDoorService.GetDoorList(null, null, out _doors);
                _axisDoorService.GetDoorConfigurationList(null, null, out _doorConfigList);
                _pacsAxisService.GetAccessPointList(null, null, out _accessPoints);
                _ioAssign = _axisIOService.GetIoAssignmentList();

                // Reached only when every generator and cache reload returned without throwing.
                success = true;
            }
            catch (Exception e)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, "Controller " + Address, "UpdateControllerSettings()", e);
            }

            // The result uses the same SE060/SE061 codes as initialization, but the message's
            // CommandType is UpdateSettings, so IS2000 can tell the two apart.
            string posix = (true == UseServerTime) ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);
            if ( true == success )
            {
                response.results.Add(Guid.NewGuid().ToString(), "SE060" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            else
            {
                response.results.Add(Guid.NewGuid().ToString(), "SE061" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }

            // One UpdateSettings event is raised per call, whether the update worked or not.
            EventAvailable(this, new ISMessageArgs { message = response });
        }
        /// <summary>
        /// This is the legacy version of UpdateControllerSettings, with the same steps and the
        /// same cache reload.
        /// </summary>
        protected void UpdateControllerSettingsLegacy(AxisPanelSettings settings)
        {
            bool success = false;

            ISMessage response = new ISMessage();
            response.ControllerID = _controllerID;
            response.CommandType = IS2000Common.Enums.ISCommandType.UpdateSettings;
            response.IPAddress = Address;
            response.PointType = IS2000Common.Enums.ISPoint.Controller;

            try
            {
                AxisIdPointServiceLegacy.IdDataConfiguration[] idDataConfigs;
                // Reads id data through the legacy id point proxy. As in the current version,
                // nothing on the device is removed first.
                _axisIDpointServiceLegacy.GetIdDataConfigurationList(null, null, out idDataConfigs);

                //Convert the id data list into tokens for future use
                string[] tokens = new string[idDataConfigs.Length];
                for (int i = 0; i < idDataConfigs.Length; i++)
                {
                    tokens[i] = idDataConfigs[i].token;
                }

                //add new configs
                GenerateAccessLegacy(settings);

                if (settings.DoorSetupType == DoorSetup.ElevatorControl)
                {
                    AddRemoteIOBoards(settings);
                    GenerateElevatorDoorsLegacy(settings);
                }
                else
                {
                    GenerateDoorsLegacy(settings);
                }

                GenerateIDPointsLegacy(settings, tokens);

                GenerateIOLegacy(settings);
                
                // Refills the legacy door, door configuration and access point caches, and the
                // shared _ioAssign, so later commands use the new tokens.
                _doorControlServiceLegacy.GetDoorList(null, null, out _doorsLegacy);
                _axisDoorServiceLegacy.GetDoorConfigurationList(null, null, out _doorConfigListLegacy);
                _pacsServiceLegacy.GetAccessPointList(null, null, out _accessPointsLegacy);
                _ioAssign = _axisIOService.GetIoAssignmentList();

                success = true;
            }
            catch (Exception e)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, "Controller " + Address, "UpdateControllerSettings()", e);
            }

            // The timestamp uses the same server-time or POSIX conversion rule as the other
            // provisioning methods.
            string posix = (true == UseServerTime) ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);
            if (true == success)
            {
                response.results.Add(Guid.NewGuid().ToString(), "SE060" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            else
            {
                response.results.Add(Guid.NewGuid().ToString(), "SE061" + "|" + posix + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }

            EventAvailable(this, new ISMessageArgs { message = response });
        }
        #endregion 

        /// <summary>
        /// Reboots the selected device
        /// </summary>
        protected override void RebootController()
        {
            try
            {
                string response = string.Empty;
                // Targets the admin restart CGI with the same scheme choice, credentials and
                // endpoint binding as the factory reset request.
                HttpWebRequest webRequest = (true == SSL) ? (HttpWebRequest)WebRequest.Create(string.Format("https://{0}:{1}/axis-cgi/admin/restart.cgi?", Address, Port)) : (HttpWebRequest)WebRequest.Create(string.Format("http://{0}:{1}/axis-cgi/admin/restart.cgi?", Address, Port));
                // Timeout is 2000 ms, so a device that does not answer within two seconds makes
                // GetResponse throw, and the failure is only logged.
                webRequest.Timeout = 2000;
                webRequest.Credentials = new NetworkCredential(Username, _securePassword);
                webRequest.ServicePoint.BindIPEndPointDelegate = new BindIPEndPoint(BindIPEndpointCallback);

                using (WebResponse webResponse = webRequest.GetResponse())
                {
                    using (Stream responseStream = webResponse.GetResponseStream())
                    {
                        using (StreamReader responseReader = new StreamReader(responseStream))
                        {
                            response = responseReader.ReadToEnd();
                        }
                    }
                }
                // A non-empty body is taken as an accepted restart. An empty body adds one to the
                // consecutive missed-heartbeat counter but not to the total.
                if (string.Empty != response)
                {
                    ISMessage message = new ISMessage();
                    message.ControllerID = _controllerID;
                    message.CommandType = IS2000Common.Enums.ISCommandType.ControllerReboot;
                    message.IPAddress = Address;
                    message.PointType = IS2000Common.Enums.ISPoint.Controller;
                }
                else
                {
                    _missedHeartbeat++;
                }

            }
            catch (Exception ex)
            {
                // Failures, including the timeout above, are logged under RebootController and not
                // rethrown.
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, string.Format("Controller {0}", Address), "RebootController()", ex);
            }
        }
    }

}
