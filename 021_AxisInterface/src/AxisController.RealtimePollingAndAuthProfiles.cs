using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using System.Xml;

namespace AxisInterface
{
    // The AxisController class handles the interaction between the interface and the Axis
    // controller(door controller) using the Axis door controller API, with a focus on access control.


    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Sets the VirtualIO by activating or deactivating the custom camera API.
        /// </summary>
        /// <param name="virtualIOAddress">The virtual I/O address.</param>
        /// <param name="activateIO">if set to <c>true</c> activate the VirtualInput, otherwise deactivate it.</param>
        private void SetVirtualInput(ushort virtualIOAddress, bool activateIO)
        {
            try
            {
                string url = string.Empty;
                if (activateIO)
                {
                    // The scheme follows SSL. Host, port and virtual input number go straight into
                    // the query, for example port=3.
                    url = SSL == true ? string.Format("https://{0}:{1}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port={2}", this.Address, this.Port, virtualIOAddress)
                        : string.Format("http://{0}:{1}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port={2}", this.Address, this.Port, virtualIOAddress);
                }
                else
                {
                    url = SSL == true ? string.Format("https://{0}:{1}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port={2}", this.Address, this.Port, virtualIOAddress)
                        : string.Format("http://{0}:{1}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port={2}", this.Address, this.Port, virtualIOAddress);
                }

                string requestParameters = string.Empty;

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, request.RequestUri.ToString());
                request.Credentials = new NetworkCredential(this.Username, this._securePassword);
                request.ServicePoint.BindIPEndPointDelegate = new BindIPEndPoint(BindIPEndpointCallback);

                // The response body is read to the end and every stream is disposed, so the
                // connection can be reused. Errors are logged and never rethrown, so the caller
                // cannot tell whether the input changed.
                using (WebResponse response = request.GetResponse())
                {
                    using (Stream responseStream = response.GetResponseStream())
                    {
                        using (StreamReader sr = new StreamReader(responseStream))
                        {
                            sr.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);
            }
        }




        //------------------ ANTIPASSBACK COMMANDS ------- //

        internal void SetAntiPassback(string credentialNum, ushort area)
        {
            PACSAxisService.AntipassbackData antipassbackData = new PACSAxisService.AntipassbackData();

            antipassbackData.CredentialToken = credentialNum;
            // The area number becomes a token such as "AREA_5". Any service exception goes to the
            // caller.
            antipassbackData.CurrentArea = string.Format("AREA_{0}", area);

            this._pacsAxisService.SetAntipassbackData(new PACSAxisService.AntipassbackData[] { antipassbackData });
        }

        internal void ResetAntipassback(string credentialNum)
        {
            try
            {
                // All exceptions are swallowed, so a failed reset is silent.
                this._pacsAxisService.ResetAntipassbackViolation(credentialNum);
            }
            catch { }
        }

        //------------------ END ANTIPASSBACK COMMANDS --- //

    


        /// <summary>
        /// Determines whether data can be sent or received with this controller's address and port.
        /// </summary>
        private bool IsNetworkAccessible()
        {
            try
            {
                // open a socket to the controller address and port and if that passes
                // Open a TCP connection.
                using (Socket client = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
                {
                    // A plain TCP connect to the controller port is the only test. Any exception,
                    // including refusal or timeout, gives false.
                    client.Connect(Address, Port);
                    IPEndPoint localEndPoint = (IPEndPoint)client.LocalEndPoint;
                    client.Disconnect(false);
                    // if this is the first time a connection was made update the endpoint
                    if (!_connected)
                    {
                        // Records the local address the OS chose for this route, with port 0 so a
                        // free port is picked each time. It is only taken while _connected is
                        // false.
                        _endpoint = new IPEndPoint(localEndPoint.Address, 0);
                    }
                }
                return true;
            }
            catch
            {
            }

            return false;
        }
        
        private void StartRealtimePolling()
        {
            Stopwatch watch = new Stopwatch();
            watch.Start();

            try
            {
                // Shares a lock with StopRealtimePolling, so a start and a stop never interleave
                // on the same parser.
                lock (_realtimeEventParserObject)
                {
                    // make sure that we aren't also attempting to connect
                    if (!this._attemptingRealtimeConnect)
                    {
                        this._attemptingRealtimeConnect = true;

                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + this.Address + " - StartRealtimePolling()");


                        // The stream is opened only when Status is 1 and both media credentials
                        // are non-empty. Otherwise nothing is connected and the method just logs
                        // its timing.
                        if ((_eventParser.Status == 1) && (_eventParser.MediaPassword != string.Empty) && (_eventParser.MediaUsername != string.Empty))
                        {
                            this.buffer = null;

                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                                string.Format("{0} - {1} - Controller {2}  - StartRealtimePolling() - Starting realtime event stream connection. ",
                                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));

                            _eventParser.Connect(out _cookieID, out _numStreams, out buffer);

                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                                string.Format("{0} - {1} - Controller {2}  - StartRealtimePolling() - Finished realtime event stream connection. ",
                                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));


                            // The catch-up start date is loaded only once, while _lastEventDate is
                            // still unset. Later reconnects reuse the value kept in memory.
                            if (this._lastEventDate == DateTime.MinValue)
                            {
                                // let's get the last written system boot time in the ini file
                                string lastInitializedDateTime = _iniFile.IniReadValue("EventDate", this.SerialNumber);

                                // if that didn't work (for backward compatibility), try the ipaddress as the section name
                                if (String.IsNullOrEmpty(lastInitializedDateTime))
                                {
                                    // The serial-number section is tried first. The address
                                    // section is read only when that comes back null or empty.
                                    lastInitializedDateTime = _iniFile.IniReadValue("EventDate", this.Address);
                                }

                                // if still no joy, then just set the date to very early in the morning
                                _lastEventDate = lastInitializedDateTime == string.Empty ? DateTime.Parse("1/1/2000 00:00:00") : DateTime.Parse(lastInitializedDateTime);
                            }

                            // The audit trail is fetched after the stream is connected and before
                            // the parser is started, so the catch-up happens while the live
                            // connection is already open.
                            GetAuditTrail(_lastEventDate);

                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                                string.Format("{0} - {1} - Controller {2}  - StartRealtimePolling() - Starting realtime event stream parser. ",
                                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));

                            _eventParser.Start();

                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                                string.Format("{0} - {1} - Controller {2}  - StartRealtimePolling() - Finished realtime event stream parser. ",
                                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));

                            _attemptingRealtimeConnect = false;
                            _reconnectRealtime = false;
                        }
                        else
                        {
                            _attemptingRealtimeConnect = false;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                    string.Format("{0} - {1} - Controller {2}  - Error in  StartRealtimePolling(). ",
                        DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));

                Logger.Instance.LogException(ISLoggingLevel.ERROR, e);

                // Any failure during connect, catch-up or start leaves the controller marked as
                // not connected and not ready for commands.
                _attemptingRealtimeConnect = false;

                _connected = false;
                _readyForCommands = false;

                Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                    string.Format("{0} - {1} - Controller {2}  - Error in  StartRealtimePolling(). Finished resetting all variables. ",
                        DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));
            }

            watch.Stop();

            Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                string.Format("{0} - {1} - Controller {2}  - Finished StartRealtimePolling(). ",
                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));

            Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + this.Address + 
                " - StartRealtimePolling() Elapsed Time:" + watch.ElapsedMilliseconds.ToString());
        }

        private void StopRealtimePolling()
        {
            lock (_realtimeEventParserObject)
            {
                try
                {
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                        string.Format("{0} - {1} - Controller {2}  - StopRealtimePolling() - stopping previous parser",
                            DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));

                    // Stop and Disconnect run only when Status is 2. In any other state the parser
                    // is left as it is.
                    if (_eventParser.Status == 2)
                    {
                        _eventParser.Stop();
                        _eventParser.Disconnect();
                    }

                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                        string.Format("{0} - {1} - Controller {2}  - StopRealtimePolling() - stopping previous parser completed",
                            DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));
                }
                catch (Exception e)
                {
                    Logger.Instance.LogException(ISLoggingLevel.ERROR, "Controller " + _controllerID.ToString(), "StopRealtimePolling()", e);
                }
            }
        }

        private void RealtimeEventCallback(int cookieID, int sampleType, int sampleFlags, ulong startTime, ulong stopTime, string metadata)
        {
            try
            {

                XmlDocument xmlDocument = new XmlDocument();
                // Malformed metadata throws here. The raw text is then logged in the catch below.
                xmlDocument.LoadXml(metadata);
                XmlNamespaceManager nsmgr = new XmlNamespaceManager(xmlDocument.NameTable);
                nsmgr.AddNamespace("tt", "http://www.onvif.org/ver10/schema");
                nsmgr.AddNamespace("tns1", "http://www.onvif.org/ver10/topics");
                nsmgr.AddNamespace("tnsaxis", "http://www.axis.com/2009/event/topics");
                nsmgr.AddNamespace("wsnt", "http://docs.oasis-open.org/wsn/b-2");
                nsmgr.AddNamespace("wsa5", "http://www.w3.org/2005/08/addressing");
                xmlDocument.LoadXml(metadata);

                // Only wsnt:NotificationMessage elements anywhere in the document are passed on.
                // An empty node list is passed through unchanged.
                var notifications = xmlDocument.SelectNodes("//wsnt:NotificationMessage", nsmgr);

                ParseRealtimeEvents(notifications, nsmgr);
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, "Controller " + this.Address, "RealtimeEventCallback()", e);
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, metadata);
            }
        }

        private void RealtimeEventOnError(int errorCode)
        {
            try
            {
                // The error code is logged as 8 hex digits, so -1 appears as FFFFFFFF.
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.PERFORMANCE,
                    string.Format("{0} - {1} - Controller {2}  - RealtimeEventOnError - {3:X8}",
                        DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID, errorCode));

                Logger.Instance.PerformanceWriteLine(ISLoggingLevel.PERFORMANCE,
                    string.Format("{0} - {1} - Controller {2}  - RealtimeEventOnError - {3:X8}",
                        DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID, errorCode));

                if (RealtimeDisconnectTriggersControllerOffline)
                {
                    ControllerOffline();
                }
                // This only flags the stream for reconnection and does not reconnect here. The
                // offline notification happens only when the setting asks for it.
                _reconnectRealtime = true;
            }
            catch { }
        }

        #region Access Rule, Schedule, AuthProfile handling/conversions

        private void CheckAuthProfiles()
        {
            PACSAxisService.AuthenticationProfile[] authProfiles = null;
            var sendList = new List<PACSAxisService.AuthenticationProfile>();
            var removeList = new List<string>();

            // get all the profiles
            this._pacsAxisService.GetAuthenticationProfileList(null, null, out authProfiles);
            // A null reply is treated as an empty device list, so every profile in ISPROFILES is
            // sent.
            if (authProfiles == null) { authProfiles = new PACSAxisService.AuthenticationProfile[] { }; }

            // Check to see if the authentication profile exists and is current otherwise it needs added or updated
            foreach (var ap in authProfiles)
            {
                // if it's actually one of ours but we don't have any rules for it, it needs to be removed.  Prepare the list
                if (!AxisConstants.ISPROFILES.Any(a => a.token == ap.token))
                {
                    removeList.Add(ap.token);
                    continue;
                }
            }
            // now iterate through our authentication profiles and see if they exist
            foreach (var ap in AxisConstants.ISPROFILES)
            {
                var currentap = authProfiles.FirstOrDefault(a => a.token == ap.token);

                if (currentap == null)
                {   // It doesn't exist and needs to be added
                    sendList.Add(ap);
                    continue;
                }
                
                // Profiles that exist and compare equal are left alone, so an in-step device gets
                // no Set call.
                if (!CheckAuthEqual(ap, currentap))
                {   // they're not the same, and need to be replaced
                    sendList.Add(ap);
                    continue;
                }
            }

            // remove the authprofiles that are no longer being used
            if (removeList.Count > 0)
            {
                // Removal runs before the Set call. Each call is made only when its list is
                // non-empty.
                _pacsAxisService.RemoveAuthenticationProfile(removeList.ToArray());
            }

            // now set the authentication profiles that need changed
            if (sendList.Count > 0)
            {
                _pacsAxisService.SetAuthenticationProfile(sendList.ToArray());
            }
        }

        private void CheckAuthProfilesLegacy()
        {
            PACSServiceLegacy.AuthenticationProfile[] authProfiles = null;
            var sendList = new List<PACSServiceLegacy.AuthenticationProfile>();
            var removeList = new List<string>();

            // get all the profiles
            this._pacsServiceLegacy.GetAuthenticationProfileList(null, null, out authProfiles);
            // A null reply is treated as an empty device list, so every legacy profile is sent.
            if (authProfiles == null) { authProfiles = new PACSServiceLegacy.AuthenticationProfile[] { }; }

            // Check to see if the authentication profile exists and is current otherwise it needs added or updated
            foreach (var ap in authProfiles)
            {
                // if it's actually one of ours but we don't have any rules for it, it needs to be removed.  Prepare the list
                if (!AxisConstants.ISPROFILES.Any(a => a.token == ap.token))
                {
                    removeList.Add(ap.token);
                    continue;
                }
            }
            // now iterate through our authentication profiles and see if they exist
            foreach (var ap in AxisConstants.ISPROFILESLEGACY)
            {
                var currentap = authProfiles.FirstOrDefault(a => a.token == ap.token);

                if (currentap == null)
                {   // It doesn't exist and needs to be added
                    sendList.Add(ap);
                    continue;
                }

                if (!CheckAuthEqual(ap, currentap))
                {   // they're not the same, and need to be replaced
                    sendList.Add(ap);
                    continue;
                }
            }

            // remove the authprofiles that are no longer being used
            if (removeList.Count > 0)
            {
                // Removal runs before the Set call. Each call is made only when its list is
                // non-empty.
                _pacsServiceLegacy.RemoveAuthenticationProfile(removeList.ToArray());
            }

            // now set the authentication profiles that need changed
            if (sendList.Count > 0)
            {
                _pacsServiceLegacy.SetAuthenticationProfile(sendList.ToArray());
            }
           
        }

        /// <summary>
        /// Turns one weekly time interval into a single VEVENT block named "interval_" plus the
        /// interval number, with lines ending in "\n" only. Returns an empty string when the
        /// interval has no days.
        /// </summary>
        private string BuildICalendar(ISTimeInterval interval, ushort intervalNum)
        {
            StringBuilder sb = new StringBuilder();
            DateTime curDate = DateTime.Now;
            bool Sunday = false;
            bool Monday = false;
            bool Tuesday = false;
            bool Wednesday = false;
            bool Thursday = false;
            bool Friday = false;
            bool Saturday = false;

            // Get the days for this time interval
            // because these are all either true or false, it was easier (and quicker) to just set them directly instead of looping
            if (interval.Monday) { Monday = true; }
            if (interval.Tuesday) { Tuesday = true; }
            if (interval.Wedensday) { Wednesday = true; }
            if (interval.Thursday) { Thursday = true; }
            if (interval.Friday) { Friday = true; }
            if (interval.Saturday) { Saturday = true; }
            if (interval.Sunday) { Sunday = true; }

            // if there isn't a day to this interval, then it is time to leave
            bool hasDays = Monday || Tuesday || Wednesday || Thursday || Friday || Saturday || Sunday;

            // this works a bit differently than you would expect, since they don't care about year, month, or day
            // the date 1970.1.1 is the only base value used, so we create an arbitrary datetime to use our proper time to set the result
            DateTime startTime = new DateTime(curDate.Year, curDate.Month, curDate.Day, interval.StartTime / 100, interval.StartTime % 100, 59);
            DateTime endTime = new DateTime(curDate.Year, curDate.Month, curDate.Day, interval.StopTime / 100, interval.StopTime % 100, 59);

            string days = string.Empty;

            // we build up our peculiar and unique ics, which is a weird MIM of both iCalendar and something entirely different from Axis
            sb.Append("BEGIN:VEVENT" + "\n");
            sb.Append("SUMMARY:interval_" + intervalNum.ToString() + "\n");
            // The digits and the T in this format string are copied literally and only HHmmss is
            // substituted, so 1730 gives "DTSTART:19700101T173059". The date is always 1970-01-01.
            sb.Append("DTSTART:" + startTime.ToString("19700101THHmmss") + "\n");
            sb.Append("DTEND:" + endTime.ToString("19700101THHmmss") + "\n");
            // Days are always listed in the order MO,TU,WE,TH,FR,SA,SU, comma-separated, whatever
            // order they were set in. Monday, Tuesday and Sunday give "BYDAY=MO,TU,SU".
            sb.Append("RRULE:FREQ=WEEKLY;BYDAY=");
            if (Monday) { days = "MO"; }
            if (Tuesday) { days += days.Equals(string.Empty) ? "TU" : ",TU"; }
            if (Wednesday) { days += days.Equals(string.Empty) ? "WE" : ",WE"; }
            if (Thursday) { days += days.Equals(string.Empty) ? "TH" : ",TH"; }
            if (Friday) { days += days.Equals(string.Empty) ? "FR" : ",FR"; }
            if (Saturday) { days += days.Equals(string.Empty) ? "SA" : ",SA"; }
            if (Sunday) { days += days.Equals(string.Empty) ? "SU" : ",SU"; }
            sb.Append(days);
            sb.Append("\n");
            sb.Append("END:VEVENT" + "\n");

            // The text is built first but thrown away when no day is set. Callers get an empty
            // string, not an event with an empty BYDAY.
            if (!hasDays)
            {   // the calendar object is blank, since there are no days used
                return string.Empty;
            }

            return sb.ToString();
        }

        #endregion

        /// <summary>
        /// Ascending comparer on UtcTime for a list sort: equal times return 0, a later x returns
        /// 1, an earlier x returns -1.
        /// </summary>
        private static int SortEventByDateTime( EventLoggerService.FetchedEvent x, EventLoggerService.FetchedEvent y )
        {
            if( x.UtcTime == y.UtcTime )
            {
                return 0;
            }

            if( x.UtcTime > y.UtcTime )
            {
                return 1;
            }

            return -1;
        }

        /// <summary>
        /// Returns the first entry whose token and usage both match, or null when none does. A null
        /// users array throws.
        /// </summary>
        private AxisIOService.IoUser FindUser(AxisIOService.IoUserInfo[] users, string ioUserUsage, string token)
        {
            AxisIOService.IoUser foundUser = null;
            foreach (AxisIOService.IoUserInfo inf in users)
            {
                if (inf.IoUser.token == token && inf.IoUser.Usage == ioUserUsage)
                {
                    foundUser = inf.IoUser;
                    break;
                }
            }
            return foundUser;
        }

        /// <summary>
        /// Half- and full-duplex RS-485 each map to one string whatever the protocol. Any other
        /// reader type gives an empty string.
        /// </summary>
        private static string GetReaderTypeString(ReaderType type)
        {
            string retVal = string.Empty;
            switch (type)
            {
                case ReaderType.Wiegand:
                    retVal = "Wiegand";
                    break;
                case ReaderType.RS485_Half_OSDP:
                case ReaderType.RS485_Half_HADP:
                    retVal = "RS-485HD";
                    break;
                case ReaderType.RS485_Full_OSDP:
                case ReaderType.RS485_Full_HADP:
                    retVal = "RS-485FD";
                    break;
            }
            return retVal;
        }
    }
}
