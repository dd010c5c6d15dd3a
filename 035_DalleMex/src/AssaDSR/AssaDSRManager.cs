using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.WebSockets;
using System.Resources;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;

namespace DalleMex.AssaDSR
{
    internal class AssaDSRManager : UBaseManager, IAccessManager
    {
        public static AssaDSRManager Instance { get; set; } = new AssaDSRManager();
        private HttpListener _callbackListener;

        protected TimerCallback _dsrOnlineCallback;
        protected Timer _dsrOnlineWatcherTimer;
        internal int CallbackPort { get; set; } = 9000;
        public string CallbackUrl { get; set; } = string.Empty;
        private CancellationToken CallbackListenerStop { get; }
        private bool StopCalled { get; set; }
        private XmlNamespaceManager NSMgr { get; set; } = new XmlNamespaceManager(new NameTable());

        private AssaDSRManager()
        {
            try
            {
                NSMgr.AddNamespace("soap", "http://www.w3.org/2003/05/soap-envelope");
                NSMgr.AddNamespace("ns2", "http://xml.assaabloy.com/dsr/2.0");
                NSMgr.AddNamespace("a", "http://www.w3.org/2005/08/addressing");
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        private string GenerateEventResponse(string messageID)
        {
            StringBuilder strBldr = new StringBuilder();
            strBldr.Append("<soap:Envelope xmlns:soap=\"http://www.w3.org/2003/05/soap-envelope\">");
            strBldr.Append("<soap:Header>");
            strBldr.Append("<Action xmlns=\"http://www.w3.org/2005/08/addressing\">http://xml.assaabloy.com/dsr/2.0/ManagementInterface/newEventResponse</Action>");
            strBldr.Append("<MessageID xmlns=\"http://www.w3.org/2005/08/addressing\">urn:uuid:" + Guid.NewGuid().ToString() + "</MessageID>");
            strBldr.Append("<To xmlns=\"http://www.w3.org/2005/08/addressing\">http://www.w3.org/2005/08/addressing/anonymous</To>");
            strBldr.Append("<RelatesTo xmlns=\"http://www.w3.org/2005/08/addressing\">" + System.Security.SecurityElement.Escape(messageID) + "</RelatesTo>");
            strBldr.Append("</soap:Header>");
            strBldr.Append("<soap:Body>");
            strBldr.Append("<ns2:newEventResponse xmlns:ns2=\"http://xml.assaabloy.com/dsr/2.0\"/>");
            strBldr.Append("</soap:Body>");
            strBldr.Append("</soap:Envelope>");

            return strBldr.ToString();
        }

        private string GenerateNotifyUpdateResponse(string messageID)
        {
            StringBuilder strBldr = new StringBuilder();
            strBldr.Append("<soap:Envelope xmlns:soap=\"http://www.w3.org/2003/05/soap-envelope\">");
            strBldr.Append("<soap:Header>");
            strBldr.Append("<Action xmlns=\"http://www.w3.org/2005/08/addressing\">http://xml.assaabloy.com/dsr/2.0/ManagementInterface/notifyUpdatedResponse</Action>");
            strBldr.Append("<MessageID xmlns=\"http://www.w3.org/2005/08/addressing\">urn:uuid:" + Guid.NewGuid().ToString() + "</MessageID>");
            strBldr.Append("<To xmlns=\"http://www.w3.org/2005/08/addressing\">http://www.w3.org/2005/08/addressing/anonymous</To>");
            strBldr.Append("<RelatesTo xmlns=\"http://www.w3.org/2005/08/addressing\">" + System.Security.SecurityElement.Escape(messageID) + "</RelatesTo>");
            strBldr.Append("</soap:Header>");
            strBldr.Append("<soap:Body>");
            strBldr.Append("<ns2:notifyUpdatedResponse xmlns:ns2=\"http://xml.assaabloy.com/dsr/2.0\"/>");
            strBldr.Append("</soap:Body>");
            strBldr.Append("</soap:Envelope>");

            return strBldr.ToString();
        }

        public override bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, object> parameters)
        {
            bool added = false;
#if DEBUG
            bool sslCommunication = false;
#else
            bool sslCommunication = true;
#endif

            try
            {
                if (CallbackPort == 0)
                {
                    CallbackPort = 9000;
                }
                if (!_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController controllerToAdd = null;
                    switch (parameters.ContainsKey("ServerType") ? (DsrServerVersion?)parameters["ServerType"] : default(DsrServerVersion?))
                    {
                        case DsrServerVersion.Version8:
                            controllerToAdd = new DSR8Controller(UBaseService.DriverId, controllerID, ipAddress, port,
                                CallbackPort, sslCommunication, CallbackUrl);
                            controllerToAdd.EventAvailable += HandleControllerEvent;
                            break;

                        case null:
                        default:
                            Logger.Error($"ERROR - Unsupported DSR version for controller {controllerID}");
                            break;
                    }

                    if (controllerToAdd != null)
                    {
                        (parameters["LockList"] as List<DSRLockInfo>).ForEach(x =>
                        {
                            controllerToAdd.DSRLocks.TryAdd(x.LockId, x);
                        });
                        controllerToAdd.CompleteStartup();
                        controllerToAdd.UnregisterCallback();
                        controllerToAdd.RegisterCallback();
                        _controllers.Add(controllerID, controllerToAdd);
                        added = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return added;
        }

        public void UpdateLockInfo(uint controllerID, DSRLockInfo lockInfo)
        {
            try
            {
                var controllerToUpdate = _controllers.ContainsKey(controllerID) ? (BaseDSRController)_controllers[controllerID] : null;

                if (controllerToUpdate != null)
                {
                    if (!controllerToUpdate.DSRLocks.ContainsKey(lockInfo.LockId))
                    {
                        controllerToUpdate.DSRLocks.TryAdd(lockInfo.LockId, lockInfo);
                    }
                    else
                    {
                        controllerToUpdate.DSRLocks[lockInfo.LockId].SubcontrollerAddress = lockInfo.SubcontrollerAddress;
                    }
                    controllerToUpdate.QueuedEventRetrieve.Enqueue(new EventRetrieval()
                    {
                        LockID = lockInfo.LockId,
                        EventTime = lockInfo.LastEventTime
                    });
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public override bool RemoveController(uint controllerID)
        {
            bool removed = false;

            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    ((BaseDSRController)_controllers[controllerID]).Disconnect();
                    _controllers.Remove(controllerID);
                    removed = true;
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return removed;
        }

        public override void Start()
        {
            Logger.Info("Starting AssaDSRManager...");
            StopCalled = false;
            Task.Factory.StartNew(() => { RunCallbackListener(); });
            _commandWatcherCallback = new TimerCallback(Instance.CommandWatcher);
            _commandWatcherTimer = new Timer(_commandWatcherCallback, null, TIMER_START_DELAY, -1);
            _dsrOnlineCallback = new TimerCallback(Instance.DsrOnlineWatcher);
            _dsrOnlineWatcherTimer = new Timer(_dsrOnlineCallback, null, TIMER_START_DELAY, -1);
        }

        public override void Stop()
        {
            try
            {
                StopCalled = true;
                Logger.Info("Stopping AssaDSRManager...");
                base.Stop();
                foreach (var _controller in _controllers.Values)
                {
                    ((BaseDSRController)_controller).Disconnect();
                }
                _callbackListener.Stop();
                Logger.Info("AssaDSRManager Stopped.");
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        protected override void CommandWatcher(object placeholder)
        {
            try
            {
                while (_commandQueue.Count > 0)
                {
                    UCommand uCommand = null;
                    if (!_commandQueue.TryDequeue(out uCommand))
                    {
                        break;
                    }
                    if (uCommand != null && _controllers.ContainsKey(uCommand.ControllerID))
                    {
                        if (_controllers[uCommand.ControllerID] is BaseDSRController dc)
                            dc.QueueCommand(uCommand, false);
                    }
                }
                foreach (var controller in _controllers.Values)
                {
                    BaseDSRController tController = controller as BaseDSRController;
                    if (tController != null && controller.NeedsProcessQueue())
                    {
                        Task.Factory.StartNew(() => { tController.ProcessQueues(); });
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                _commandWatcherTimer.Change(COMMANDWATCHER_HEARTBEAT, -1);
            }
        }

        protected void DsrOnlineWatcher(object placeholder)
        {
            try
            {
                // Poll each DSR controller's system time unless a heartbeat request is already pending
                try
                {
                    foreach (var controller in _controllers.Values)
                    {
                        if (controller is BaseDSRController dsrController && !dsrController.HeartbeatRequested.WaitOne(1))
                        {
                            Task.Factory.StartNew(() => { dsrController.GetSystemTime(); });
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                _dsrOnlineWatcherTimer.Change(CONTROLLER_TIME_POLL_INTERVAL, -1);
            }
        }

        public async void RunCallbackListener()
        {
            try
            {
                _callbackListener = new HttpListener();
                _callbackListener.Prefixes.Add($"http://+:{CallbackPort}/");
                _callbackListener.Start();
                while (!StopCalled)
                {
                    try
                    {
                        var context = await _callbackListener.GetContextAsync().ConfigureAwait(false);
                        string requestContent = null;
                        string response = string.Empty;

                        var request = context.Request;
                        var requesterAddress = request.RemoteEndPoint;
                        using (System.IO.StreamReader inputStreamReader = new System.IO.StreamReader(request.InputStream))
                        {
                            requestContent = inputStreamReader.ReadToEnd();
                        }

                        Logger.Trace($"Received callback - Requester : {requesterAddress} - Request URI : {request.Url}  - Payload : {requestContent} ");
                        if (!string.IsNullOrEmpty(requestContent))
                        {
                            var xmlResponse = XDocument.Parse(requestContent);
                            var messageIdElem = xmlResponse.XPathSelectElement("soap:Envelope/soap:Header/a:MessageID", NSMgr);
                            string messageID = messageIdElem != null ? messageIdElem.Value : string.Empty;
                            var methodElem = xmlResponse.XPathSelectElement("soap:Envelope/soap:Header/a:Action", NSMgr);
                            string method = methodElem != null ? methodElem.Value : string.Empty;
                            switch (method)
                            {
                                // Event callback: queue event retrieval for each lock that reported a log entry
                                case "http://xml.assaabloy.com/dsr/2.0/DsrCallbackInterface/newEvent":
                                    {
                                        response = GenerateEventResponse(messageID);
                                        var entries = xmlResponse.Descendants("logEntry");
                                        var controllerToProcess = (BaseDSRController)_controllers.Values
                                            .FirstOrDefault(x => x.Address == requesterAddress.Address.ToString());
                                        foreach (var entry in entries)
                                        {
                                            var lockIdElem = entry.XPathSelectElement("origin/originId");
                                            string lockId = lockIdElem == null || string.IsNullOrEmpty(lockIdElem.Value)
                                                ? string.Empty : lockIdElem.Value.ToLower();
                                            string eventTime = entry.XPathSelectElement("timeStamp").Value;
                                            string family = entry.XPathSelectElement("family").Value.ToLower();
                                            string code = entry.XPathSelectElement("code").Value.ToUpper();
                                            DateTime eventDateTime = DateTime.Parse(eventTime);
                                            if (controllerToProcess != null && !lockId.Equals("unknown"))
                                            {
                                                Logger.Info($"****DSR : Event from Lock - Controller {controllerToProcess.ControllerID}; Lock ID : {lockId}; "
                                                    + $"Time :{eventDateTime.ToString(UConstants.DATE_FORMAT_STRING)}; Family:[{family}]; code : [{code}]; ");
                                                if (!controllerToProcess.QueuedEventRetrieve.Any(x => x.LockID == lockId && x.EventTime != DateTime.MinValue))
                                                {
                                                    Logger.Info($"Queuing retrieval for Lock - Controller {controllerToProcess.ControllerID}; Lock ID : {lockId}");
                                                    controllerToProcess.QueuedEventRetrieve.Enqueue(new EventRetrieval()
                                                    {
                                                        LockID = lockId,
                                                        EventTime = eventDateTime
                                                    });
                                                }
                                            }
                                        }
                                    }
                                    break;

                                // Update notice: queue a refresh for each access point reported as updated
                                case "http://xml.assaabloy.com/dsr/2.0/DsrCallbackInterface/notifyUpdated":
                                    {
                                        var entries = xmlResponse.Descendants("accessPoint");
                                        foreach (var entry in entries)
                                        {
                                            string lockId = entry.Attribute("id").Value;
                                            var controllerToProcess = (BaseDSRController)_controllers.Values
                                                .FirstOrDefault(x => x.Address == requesterAddress.Address.ToString());
                                            if (controllerToProcess != null && !lockId.Equals("unknown")
                                                && !controllerToProcess.QueuedEventRetrieve.Any(x => x.LockID == lockId && x.EventTime == DateTime.MinValue))
                                            {
                                                Logger.Info($"DSR : Update from Lock - Controller {controllerToProcess.ControllerID}; Lock ID : {lockId}");
                                                controllerToProcess.QueuedEventRetrieve.Enqueue(new EventRetrieval()
                                                {
                                                    LockID = lockId,
                                                    EventTime = DateTime.MinValue
                                                });
                                            }
                                        }
                                        response = GenerateNotifyUpdateResponse(messageID);
                                    }
                                    break;

                                default:
                                    break;
                            }
                        }
                        context.Response.StatusCode = 200;
                        context.Response.KeepAlive = false;
                        context.Response.ContentType = "application/soap+xml; charset=UTF-8\r\n";
                        context.Response.ContentLength64 = response.Length;
                        using (System.IO.StreamWriter responseWriter = new System.IO.StreamWriter(context.Response.OutputStream))
                        {
                            responseWriter.Write(response);
                        }
                        context.Response.Close();
                    }
                    catch (HttpListenerException ex)
                    {
                        if ((ex.ErrorCode != 995)
                            || (ex.ErrorCode == 995 && !StopCalled))
                        {
                            Logger.Error(ex);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                return;
            }
        }

        public void RebootController(uint controllerID)
        {
            throw new NotSupportedException();
        }

        public void DownloadAccessLevels(uint controllerID, List<AccessLevel> accessLevels, bool isFullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.DownloadAccessLevels;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("accessLevels", accessLevels);
                    command.Parameters.Add("FullDownload", isFullDownload);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
            AddOrModifyTimeschedule(controllerID, pointID, timeSchedules, false);
        }

        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules, bool fullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = fullDownload ? UCommandType.DownloadTimeSchedules : UCommandType.AddOrModifyTimeSchedules;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("schedules", timeSchedules);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void RemoveTimeSchedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
            throw new NotSupportedException();
        }

        public void AddOrModifyHoliday(uint controllerID, List<Holiday> holidays)
        {
            throw new NotSupportedException();
        }

        public void RemoveHoliday(uint controllerID, ushort pointID, List<Holiday> holidays)
        {
            throw new NotSupportedException();
        }

        public void ChangeReaderMode(uint controllerID, ushort pointID, ReaderMode mode)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    string doorId = tempController.GetLockId(pointID);
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.ChangeReaderMode;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("DoorID", doorId);
                    command.Parameters.Add("ReaderMode", mode);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void SetPanicMode(uint controllerID, ushort pointID, bool panicOn)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    string doorId = tempController.GetLockId(pointID);
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.SetOptionValue;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("SetCommand", "Panic");
                    command.Parameters.Add("DoorID", doorId);
                    command.Parameters.Add("Panic", panicOn);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void SyncDoor(uint controllerID, ushort pointID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    string doorId = tempController.GetLockId(pointID);
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.SyncDoor;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("DoorID", doorId);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void ConfirmDoor(uint controllerID, ushort pointID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    string doorId = tempController.GetLockId(pointID);
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.ConfirmDoor;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("DoorID", doorId);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void RemoveDoor(uint controllerID, ushort pointID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    string doorId = tempController.GetLockId(pointID);
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.RemoveDoor;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("DoorID", doorId);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void ModifyCardFormat(uint controllerID, ushort pointID, List<CardFormat> format)
        {
            throw new NotSupportedException();
        }

        public void AddOrModifyUser(uint controllerID, List<Personnel> user, bool isFullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = isFullDownload ? UCommandType.DownloadCredentials : UCommandType.AddOrModifyCredentials;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("credentials", user);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void AddOrModifySubtractiveSchedule(uint controllerID, List<SubtractiveSchedule> subSchedules)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.AddOrModifySubtractiveSchedules;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("subtractiveSchedules", subSchedules);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void RemoveCredential(uint controllerID, List<Personnel> user)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.RemoveCredentials;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("credentials", user);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void SetUnlockSchedule(uint controllerID, List<DsrDoorSchedule> scheduleMap)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.AssaDsrSetUnlockSchedule;
                    command.IPAddress = tempController.Address;
                    command.Parameters.Add("scheduleMap", scheduleMap);
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void RefreshDoorSchedule(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    BaseDSRController tempController = (BaseDSRController)_controllers[controllerID];
                    var command = new UCommand { ControllerID = controllerID };
                    command.CommandType = UCommandType.AssaDsrRefreshSchedule;
                    command.IPAddress = tempController.Address;
                    QueueCommand(command);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void InputMasking(uint controllerID, Input input, bool mask)
        {
            throw new NotSupportedException();
        }

        public void TimeScheduleCommand(uint controllerID, uint scheduleID, ScheduleCommand sCommand)
        {
            throw new NotSupportedException();
        }
    }

    class DSRLockInfo
    {
        internal string SerialNumber { get; set; }
        internal string LockId { get; set; }
        internal uint? SubcontrollerAddress { get; set; }
        internal DateTime LastEventTime { get; set; } = DateTime.MinValue;
        internal bool IsBolted { get; set; }
        internal bool IsPrivacy { get; set; }
        internal bool IsWifi { get; set; }
        internal bool IsConfirmed { get; set; }
        internal int FirmwareVersion { get; set; }
    }

    class DsrDoorSchedule
    {
        internal int TimeScheduleId { get; set; }
        internal int GroupID { get; set; }
        internal List<string> DoorsInSchedule { get; set; } = new List<string>();
    }

    class DsrLogEntry
    {
        internal AssaLogCode? EventCode { get; set; }
        internal DateTime EventTime { get; set; } = DateTime.MinValue;
        internal string LockId { get; set; } = string.Empty;
        internal string CredentialNumber { get; set; } = string.Empty;
        internal string CredentialId { get; set; } = string.Empty;
        internal string FacilityCode { get; set; } = string.Empty;
    }

    class EventRetrieval
    {
        internal string LockID { get; set; } = string.Empty;
        internal DateTime EventTime { get; set; } = DateTime.MinValue;
    }
}
