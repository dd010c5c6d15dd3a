/*
 * Handles the controller's state callbacks and drains this controller's command queue. When the
 * link comes up, the online handler requests the panel time and a hardware download, reads the
 * controller's identification, creates the admin account, marks the controller online and only
 * then starts the event and device-state streams. Going offline reverses the online state and
 * clears cached versions and device-state data. File-chunk responses are stored by request id and
 * their wait handle is signalled so a waiting transfer can pick them up. ProcessQueues removes
 * commands one at a time and passes each to ProcessSingleCommand. That method reads the command's
 * named parameters and calls the builders; the access-level and holiday builders replace a whole
 * table on the controller through one DbChange each.
 */
using NLog;
using System;
using System.Collections.Generic;
using UCommon;
using UCommon.AccessControl;
using UCommon.Enum;
using UCommon.Base;
using Z9.Protobuf;
using Z9.Spcore.Proto;
using System.Diagnostics;
using System.Collections.Concurrent;
using System.Timers;
using Newtonsoft.Json;
using System.Linq;

namespace DalleMex.Z9SDK
{
    public abstract partial class Z9Controller : UBaseAccessController, ISpCoreControllerStateObserver
    {
        #region ISpCoreControllerStateObserver Members

        /// <summary>
        /// Raises offline messages for the controller and for subcontroller 0, then blanks both
        /// firmware strings. Setting Online to false also stops any ProcessQueues loop that is
        /// running, once it finishes its current command, because that loop checks Online before
        /// each dequeue.
        /// </summary>
        public void OnOffline(ISpCoreControllerState state)
        {
            ControllerOfflineMessage();
            SubcontrollerOfflineMessage(0);
            Z9FirmwareVersion = string.Empty;
            BaseFirmwareVersion = string.Empty;

            this.Online = false;
            LastDevStateControllerOnline.Clear();
        }

        /// <summary>
        /// The order of these steps matters. Online becomes true only after the identification read
        /// and admin account creation succeed, and the event and device-state streams start after
        /// that. If any step throws, the exception is logged and the remaining steps, including
        /// setting Online, are skipped.
        /// </summary>
        public void OnOnline(ISpCoreControllerState state)
        {
            try
            {
                Controller.GetTimeReq();
                DBQueryHelper(UCommandType.DOWNLOAD_HARDWARE);
                ControllerOnlineMessage();
                SubcontrollerOnlineMessage(0, ControllerType);

                SystemInfo();

                Identification ident = Controller.GetIdentification();

                Z9FirmwareVersion = ident.SoftwareVersion;
                // Keeps the first space-separated token of the OEM version and then removes
                // letters only. For example, "v2.1.3 build" gives "v2.1.3" and then "2.1.3". A
                // hyphen or underscore survives, so "1.2-rc" becomes "1.2-". OnReportResp parses
                // the same field differently.
                string oemSoftwareVersion = ident.OemSoftwareVersion.Split(' ').FirstOrDefault();
                BaseFirmwareVersion = new string(oemSoftwareVersion.Where(c => !char.IsLetter(c)).ToArray());
                // The push chunk size is derived from the controller's maximum message body
                // length, so later file transfers are sized to what this controller accepts.
                MaxFileChunkSize = SpCoreProtoUtil.OptimalPushFileChunkSize(ident.MaxBodyLength);
                // Branding is only flagged when the rebranding oneof is set and its value is
                // exactly 1001. Any other code, or an unset oneof, leaves HasBranding false.
                HasBranding = ident.RebrandingCodeCase != Identification.RebrandingCodeOneofCase.None && ident.RebrandingCode == 1001;

                this.SerialNumber = ident.SerialNumber;
                this.MacAddress = ident.Id;

                CreateAdminAccount();
                Online = true;
                Controller.StartEvts();
                Controller.StartDevStateRecords();
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        /// <summary>
        /// A failed chunk is logged but its response is still stored, so the waiting transfer sees
        /// the exception itself rather than timing out.
        /// </summary>
        public void OnPullFileChunkResp(ISpCoreControllerState state, PullFileChunkReq pullFileChunkReq, PullFileChunkResp pullFileChunkResp)
        {
            if(pullFileChunkResp.ExceptionCase == PullFileChunkResp.ExceptionOneofCase.Exception)
            {
                Logger.Warn($"Error has occurred pulling file. File Type : {pullFileChunkReq.Category}; FileName : {pullFileChunkReq.Filename}; Chunk # : {pullFileChunkReq.RequestId}; Error : {pullFileChunkResp.Exception}");
            }
            
            // The response is stored under the request's RequestId before the event is set, so
            // whoever wakes on the event can find the entry for the chunk it asked for.
            PullFileChunkTracker.TryAdd(pullFileChunkReq.RequestId, pullFileChunkResp);
            PullFileChunkRespEvent.Set();
        }

        /// <summary>
        /// Works the same way as the pull callback, but with the push tracker and event. No
        /// exception check or warning is done here.
        /// </summary>
        public void OnPushFileChunkResp(ISpCoreControllerState state, PushFileChunkReq pushFileChunkReq, PushFileChunkResp pushFileChunkResp)
        {
            ConsoleLogger.Debug("Response for file push");
            FileChunkTracker.TryAdd(pushFileChunkReq.RequestId, pushFileChunkResp);
            PushFileChunkRespEvent.Set();
        }

        /// <summary>
        /// Runs on each report response. It refreshes identification data, publishes it through an
        /// SE099 event, publishes the parsed base firmware as SE098, and for two panel types
        /// publishes the firmware path. Any exception is logged and ends the method, so later
        /// events in it are not raised.
        /// </summary>
        public virtual void OnReportResp(ISpCoreControllerState state, ReportReq reportReq, ReportResp reportResp)
        {
            try
            {
                // Both lookups pick the Account entry: one for the quantity consumed and one for
                // the licensed quantity. Either may be absent, and each is only added to the event
                // when found.
                var credLicenseCount = reportResp.SystemStatusReportContent.LicensedQuantitiesConsumed.FirstOrDefault(x => x.Key == Quantifiable.Account);
                var credLicense = reportResp.SystemStatusReportContent.LicensedQuantities.FirstOrDefault(x => x.Key == Quantifiable.Account);

                Identification ident = Controller.GetIdentification();

                MaxFileChunkSize = SpCoreProtoUtil.OptimalPushFileChunkSize(ident.MaxBodyLength);
                this.SerialNumber = ident.SerialNumber;
                Z9FirmwareVersion = ident.SoftwareVersion;
                // Uses a stricter parse than OnOnline. It splits on space, underscore or hyphen
                // and keeps only digits and dots. For example, "AB1.2.3_x" gives "AB1.2.3" and
                // then "1.2.3"; "1.2-rc" gives "1.2".
                string oemSoftwareVersion = ident.OemSoftwareVersion.Split(' ', '_', '-').FirstOrDefault();
                BaseFirmwareVersion = new string(oemSoftwareVersion.Where(c => char.IsDigit(c) || c.Equals('.')).ToArray());

                this.MacAddress = ident.Id;
                var formattedMac = MacAddress.Replace(":", "");

                var evtargs = new UEventArgs();
                evtargs.ControllerID = this.ControllerID;
                evtargs.Source = EventSource.EC;
                evtargs.EventCode = "SE099";
                //we need to update net dev object with controller info
                evtargs.ExtraData.Add("FirmwareVersion", ident.SoftwareVersion);
                evtargs.ExtraData.Add("MacAddress", ident.Id);
                // The serial number falls back to the last six characters of the MAC with colons
                // removed. This happens when the serial is empty or equal to the MAC. For example,
                // "00:11:22:33:44:55" becomes "001122334455", and the fallback is "334455".
                evtargs.ExtraData.Add("SerialNumber", SerialNumber.Equals(MacAddress) || string.IsNullOrEmpty(SerialNumber) ? formattedMac.Substring(formattedMac.Length - 6) : SerialNumber);
                if (credLicenseCount != null)
                {
                    // The reported count is the consumed quantity minus one, but never below zero.
                    // For example, a value of 5 reports "4", and 0 stays "0".
                    int creds = credLicenseCount.Value == 0 ? 0 : credLicenseCount.Value - 1;
                    evtargs.ExtraData.Add("CredCount", creds.ToString());
                }
                if (credLicense != null)
                {
                    evtargs.ExtraData.Add("CredLicense", credLicense.Value.ToString());
                }
                RaiseEvent(evtargs);

                RaiseSingleEvent(ControllerID, 0, 0, EventSource.Database, "SE098", BaseFirmwareVersion);

                // The FIRMWARE event is only raised for the AxessNXAPro and AxessNXAXess64 panel
                // types, and only when a firmware path is set.
                if (ControllerType == UnityPanelType.AxessNXAPro || ControllerType == UnityPanelType.AxessNXAXess64)
                {
                    if (!string.IsNullOrEmpty(FirmwarePath))
                    {
                        UEventArgs firmwarePathArgs = new UEventArgs();
                        firmwarePathArgs.ControllerID = this.ControllerID;
                        firmwarePathArgs.SubControllerID = 0;
                        firmwarePathArgs.IPAddress = Address;
                        firmwarePathArgs.Source = EventSource.Database;
                        firmwarePathArgs.EventCode = "FIRMWARE";
                        firmwarePathArgs.EventTime = DateTime.Now;
                        firmwarePathArgs.ExtraData.Add("filePath", FirmwarePath);
                        RaiseEvent(firmwarePathArgs);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void OnSaveEvtResp(ISpCoreControllerState state, SaveEvtReq saveEvtReq, SaveEvtResp saveEvtResp)
        {
            ConsoleLogger.Debug("OnSaveEvtResp Not Implemented");
        }

        /// <summary>
        /// Converts the controller's IANA time zone and millisecond timestamp into panel-local
        /// time. It clears GetTimeSent and raises SE100 with that time as the event time.
        /// </summary>
        public void OnGetTimeResp(ISpCoreControllerState state, DateTimeConfig resp)
        {
            string timezone = resp.TimeZone; //IANA zonestring
            long time = resp.DateTime.Millis;

            TimeZoneInfo _panelTimezone = UConverter.IANAToWindowsTimeZone(timezone);

            // The stored zone is replaced only when none is stored yet, or when the conversion
            // succeeded and gives a different display name. A zone that fails to convert keeps the
            // previous value. If no value was stored yet, the null result is stored.
            if (PanelTimezone == null || (_panelTimezone != null && PanelTimezone.DisplayName != _panelTimezone.DisplayName))
                PanelTimezone = _panelTimezone;

            var panelTime = UConverter.LinuxTimeToSpecificTimezone(time, false, PanelTimezone);
            GetTimeSent = false;
            var evtargs = new UEventArgs();
            evtargs.ControllerID = this.ControllerID;
            evtargs.EventCode = "SE100";
            evtargs.Source = EventSource.EC;
            evtargs.EventTime = panelTime;
            RaiseEvent(evtargs);
        }

        /// <summary>
        /// The certificate is not inspected; every call returns true. Any exception thrown while
        /// logging is ignored.
        /// </summary>
        public bool OnNewIdentificationCertificate(ISpCoreControllerState state, string identificationId, System.Security.Cryptography.X509Certificates.X509Certificate2 x509Certificate2)
        {
            try
            {
                ConsoleLogger.Info($"New public Certificate for Controller {ControllerID} : {identificationId}");
            }
            catch (Exception)
            {
            }

            return true; //true for valid client certificate
        }

        /// <summary>
        /// Only logs the outcome. A response counts as failed when its exception oneof is set with
        /// non-empty text. A null response is ignored.
        /// </summary>
        public void OnUpgradeResp(ISpCoreControllerState state, UpgradeReq upgradeReq, UpgradeResp upgradeResp)
        {
            if (upgradeResp != null)
            {
                if (upgradeResp.ExceptionCase == UpgradeResp.ExceptionOneofCase.Exception && !string.IsNullOrEmpty(upgradeResp.Exception))
                {
                    //upgrade failed
                    ConsoleLogger.Info($"Upgrade failed.");
                }
                else
                {
                    ConsoleLogger.Info($"Upgrade completed.");
                }
            }
        }
        #endregion

        #region Z9 Sdk Members

        /// <summary>
        /// Builds a single credential state record that places credId inside the controlled area
        /// numbered apbLocation on subcontroller 0, stamped with modTime in milliseconds. Nothing
        /// is sent unless APBEnabled is set, and any error is only logged.
        /// </summary>
        public void UpdateCredApb(int credId, int apbLocation, long modTime)
        {
            try
            {
                List<CredStateRecord> _tracker = new List<CredStateRecord>();
                CredStateRecord credStateRecord = new CredStateRecord();
                credStateRecord.CredUnid = credId;
                credStateRecord.CredState = new CredState();
                credStateRecord.CredState.LastModified = new DateTimeData() { Millis = modTime };
                credStateRecord.CredState.InControlledArea = true;
                credStateRecord.CredState.ControlledAreaUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = DevType.ControlledArea, SubControllerID = 0, DeviceID = apbLocation });
                _tracker.Add(credStateRecord);

                if (APBEnabled)
                    Controller.SendCredStateRecords(_tracker);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// The GUID links all log lines written in one pass. cmdType keeps the type of the last
        /// command taken, and stays empty if nothing was dequeued, which suppresses the timing log.
        /// </summary>
        public override void ProcessQueues()
        {
            Stopwatch mainSW = new Stopwatch();
            Guid GUID = Guid.NewGuid();
            mainSW.Start();
            string cmdType = string.Empty;

            // ProcessingCommands is used as a busy flag. When WaitOne(1) reports it signalled,
            // another pass is treated as running and this call does nothing. Otherwise it is set
            // for the whole drain and reset in finally, so a thrown exception cannot leave it set.
            if (this._commandQueue.Count > 0 && Online && !ProcessingCommands.WaitOne(1))
            {
                try
                {
                    ProcessingCommands.Set();

                    // Draining stops as soon as Online turns false. Commands still in the queue
                    // stay there for a later pass.
                    while (_commandQueue.Count > 0 && Online)
                    {
                        UCommand cmd = null;
                        // If the dequeue fails even though Count was positive, for example because
                        // the queue was emptied in between, the loop ends rather than spinning.
                        if (!_commandQueue.TryDequeue(out cmd))
                            break;

                        Logger.Info($"{DateTime.Now.ToString(UConstants.DATE_FORMAT_STRING)} - {Address} - Command Dequeued - CommandQueue Count : {this._commandQueue.Count} - GUID : {GUID}");
                        cmdType = cmd.CommandType.ToString();

                        Logger.Info($"{DateTime.Now.ToString(UConstants.DATE_FORMAT_STRING)} - {Address} - {cmdType} - GUID : {GUID}");
                        ProcessSingleCommand(cmd);
                    }
                }
                catch (Exception ex)
                {
                    Logger.Error(ex, $"Controller : {ControllerID} - ProcessQueues()" + "\n");
                }
                finally
                {
                    ProcessingCommands.Reset();
                    mainSW.Stop();

                    if (cmdType != string.Empty)
                        Logger.Debug($"{DateTime.Now.ToString(UConstants.DATE_FORMAT_STRING)} - {Address} - {cmdType} - Elapsed Time:{mainSW.ElapsedMilliseconds} - GUID : {GUID}");
                }
            }
        }

        /// <summary>
        /// Each case casts its entries from cmd.Parameters by fixed key. A missing key or a wrong
        /// type throws, which is logged with the command type, and the command is dropped. Command
        /// types not listed reach default and are ignored without a log.
        /// </summary>
        protected override void ProcessSingleCommand(UCommand cmd)
        {
            try
            {
                switch (cmd.CommandType)
                {
                    case UCommandType.INIT_PANEL:
                        {
                            // The admin account is created before InitPanel runs. Areas are
                            // created only when anti-passback is enabled.
                            var subControllers = (List<SubController>)cmd.Parameters["subControllers"];
                            CreateAdminAccount();
                            InitPanel(subControllers);

                            if (APBEnabled)
                                InitAreas();
                        }
                        break;
                    case UCommandType.DOWNLOAD_HARDWARE:
                        {
                            var doorConfig = (List<AccessPoint>)cmd.Parameters["doorConfig"];
                            var inputs = (List<Input>)cmd.Parameters["inputs"];
                            var outputs = (List<Output>)cmd.Parameters["outputs"];
                            var readers = (List<Reader>)cmd.Parameters["readers"];
                            var subControllers = (List<SubController>)cmd.Parameters["subControllers"];

                            DownloadHardware(inputs, outputs, readers, doorConfig, subControllers);
                        }
                        break;
                    case UCommandType.DOWNLOAD_CARD_FORMATS:
                        {
                            var cardFormats = (List<CardFormat>)cmd.Parameters["cardFormats"];
                            AddOrModifyCardFormats(cardFormats);
                        }
                        break;
                    case UCommandType.ADD_SCHEDULE:
                    case UCommandType.UPDATE_SCHEDULE:
                        {
                            var schedules = (List<TimeSchedule>)cmd.Parameters["schedules"];
                            AddOrModifyTimeschedule(schedules);
                        }
                        break;
                    case UCommandType.DOWNLOAD_HOLIDAYS:
                        {
                            var holidays = (List<Holiday>)cmd.Parameters["holidays"];
                            AddOrModifyHoliday(holidays);
                        }
                        break;
                    case UCommandType.DOWNLOAD_USERS:
                        {
                            //#1 Delete All Users
                            //#2 Create admin account
                            //#3 Add all users
                            var reqDel = new DbChange();
                            // The same request that deletes every credential also re-registers
                            // 1000 credential types, with unids 0 through 999, each named "Trigger
                            // Code n". It is queued before the admin account is created and before
                            // the full user list is sent with the true flag.
                            reqDel.CredDeleteAll = true;

                            for (int i = 0; i <= 999; i++)
                            {
                                CredType ct = new CredType();
                                ct.Unid = i;
                                ct.Name = "Trigger Code " + i.ToString();
                                reqDel.CredType.Add(ct);
                            }

                            QueueDbChange(reqDel, UCommandType.DOWNLOAD_CRED_TYPES);
                            CreateAdminAccount();

                            AddOrModifyUsers((List<Personnel>)cmd.Parameters["users"], true);
                        }
                        break;
                    case UCommandType.UPDATE_USERS:
                        {
                            AddOrModifyUsers((List<Personnel>)cmd.Parameters["users"], false);
                        }
                        break;
                    case UCommandType.DELETE_USERS:
                        {
                            RemoveUser((List<AccessCredential>)cmd.Parameters["credentials"]);
                        }
                        break;
                    case UCommandType.DOWNLOAD_ACCESS_LEVELS:
                        {
                            // When FullDownload is true, a separate request that deletes all
                            // privileges is queued first. AccessLevels then queues its own full
                            // replacement.
                            if ((bool)cmd.Parameters["FullDownload"])
                            {
                                var req = new DbChange();
                                req.PrivDeleteAll = true;
                                QueueDbChange(req, UCommandType.DELETE_ACCESS_LEVELS);
                            }

                            AccessLevels(cmd.Parameters["accessLevels"] as List<AccessLevel>);
                        }
                        break;
                    case UCommandType.DOOR_MODE:
                        {
                            var doorID = (uint)cmd.Parameters["Door"];
                            var mode = (ReaderMode)cmd.Parameters["ReaderMode"];
                            ChangeDoorMode(doorID, mode);
                        }
                        break;
                    case UCommandType.RESTART:
                        {
                            RestartController();
                        }
                        break;
                    case UCommandType.ResetController:
                        {
                            ResetController();
                        }
                        break;
                    case UCommandType.MANIP_CONTROL_POINT:
                        {
                            var output = cmd.Parameters["controlPoint"] as Output;
                            var mode = (RelayMode)cmd.Parameters["mode"];
                            SetControlPoint(output, mode);
                        }
                        break;
                    case UCommandType.TIME_SYNC:
                        {
                            var useNtp = (bool)cmd.Parameters["useNTP"];
                            List<string> ntpServer = null;
                            ntpServer = (List<string>)cmd.Parameters["ntpServer"];
                            var timezone = (string)cmd.Parameters["timezone"];

                            // The third argument is passed as true. The cached device-state data
                            // is cleared after the time change, as OnOffline also does.
                            SetPanelTime(ntpServer, timezone, true);
                            LastDevStateControllerOnline.Clear();
                        }
                        break;
                    case UCommandType.DOWNLOAD_TRIGGER_CODES:
                    case UCommandType.DOWNLOAD_MACROS:
                        {
                            var triggers = (List<Trigger>)cmd.Parameters["triggers"];
                            var macros = (List<Procedure>)cmd.Parameters["macros"];
                            // All three parameters are read for both command types. Triggers and
                            // macros are each downloaded only when their list is non-empty, so an
                            // empty macro list also means macrosToClear is not applied.
                            var macrosToClear = (List<int>)cmd.Parameters["macrosToClear"];

                            if (triggers.Count > 0)
                                DownloadTriggers(triggers);

                            if (macros.Count > 0)
                                DownloadMacros(macros, macrosToClear);
                        }
                        break;
                    case UCommandType.EXE_MACRO:
                        {
                            var macroId = (int)cmd.Parameters["macroId"];
                            ExecuteMacro(macroId);
                        }
                        break;
                    case UCommandType.INPUT_MASKING:
                        {
                            var input = (Input)cmd.Parameters["input"];
                            var masking = (bool)cmd.Parameters["masking"];
                            InputMasking(input, masking);
                        }
                        break;
                    case UCommandType.DOOR_MASKING:
                        {
                            var deviceId = (ushort)cmd.Parameters["deviceId"];
                            var type = (DoorMaskType)cmd.Parameters["masking"];
                            MaskDoorContact(deviceId, type);
                        }
                        break;
                    case UCommandType.FIRMWARE_UPGRADE:
                        {
                            var filePath = (string)cmd.Parameters["filePath"];
                            var subcontrollerID = (uint)cmd.Parameters["subcontrollerID"];
                            UpgradeFirmware(subcontrollerID, filePath);
                        }
                        break;
                    case UCommandType.LICENSE_UPGRADE:
                        {
                            var filePath = (string)cmd.Parameters["filePath"];
                            UpdateLicense(filePath);
                        }
                        break;
                    case UCommandType.SCHEDULE_COMMAND:
                        {
                            var command = (ScheduleCommand)cmd.Parameters["scheduleCommand"];
                            var schedId = (uint)cmd.Parameters["scheduleId"];
                            TimeScheduleCommand(command, schedId);
                        }
                        break;
                    case UCommandType.UPLOAD_EVENTS:
                        {
                            GetLogs();
                        }
                        break;
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Controller {0} : Address {1} : ProcessSingleCommand() - Command:{2}: - {3} - {4}", ControllerID, Address, cmd.CommandType, ex.Message, ex.StackTrace);
            }
        }

        /// <summary>
        /// Combines deleting all devices, holiday calendars, holiday types and credential reader
        /// display configs into one request, queued under CLEAR_DATABASE.
        /// </summary>
        protected void ClearPanel()
        {
            var req = new DbChange();
            req.DevDeleteAll = true;
            req.HolCalDeleteAll = true;
            req.HolTypeDeleteAll = true;
            req.CredReaderDisplayConfigDeleteAll = true;
            QueueDbChange(req, UCommandType.CLEAR_DATABASE);
        }

        /// <summary>
        /// Creates MAX_APB_AREAS controlled areas, numbered from 1, with ids from GetZ9Id on
        /// subcontroller 0. For example, with a maximum of 4 this gives "Area 1" to "Area 4". The
        /// request goes straight to Controller.DbChange rather than through QueueDbChange.
        /// </summary>
        protected virtual void InitAreas()
        {
            try
            {
                var req = new DbChange();

                for (int i = 1; i <= MAX_APB_AREAS; i++)
                {
                    var area = new Dev();
                    area.DevType = DevType.ControlledArea;
                    area.Name = $"Area {i}";
                    area.Address = "";
                    area.DevUse = DevUse.AccessAreaDefs;
                    area.Enabled = true;
                    area.ExtControlledArea = new ControlledArea();

                    // InitRequired runs before Unid is assigned, so the computed Unid is the value
                    // sent.
                    area.InitRequired(withInit: false);
                    area.Unid = GetZ9Id(new Z9AddressUnid() { DeviceType = DevType.ControlledArea, SubControllerID = 0, DeviceID = i });
                    req.Dev.Add(area);
                }

                Controller.DbChange(req);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        #region ACCESS

        /// <summary>
        /// Turns each access level into a DoorAccess privilege whose unid is the AccessLevelID. The
        /// request deletes all privileges, then adds the built ones plus an admin privilege with
        /// unid 1000. On any exception, such as a malformed door string, nothing is queued and
        /// SE069 is raised.
        /// </summary>
        protected override void AccessLevels(List<AccessLevel> acl)
        {
            try
            {
                var modAdminPriv = CommonAppPrivs.ADMIN();
                modAdminPriv.Unid = 1000;

                List<Priv> privs = new List<Priv>();

                foreach (var accessLevel in acl)
                {
                    var priv = new Priv();
                    priv.InitRequired(withInit: false);
                    priv.Name = $"Access Level {accessLevel.AccessLevelID}";
                    priv.Enabled = true;
                    priv.PrivType = PrivType.DoorAccess;
                    priv.Unid = accessLevel.AccessLevelID;
                    priv.ExtDoorAccessPriv = new DoorAccessPriv();

                    foreach (var doorPair in accessLevel.TimeAndDoors)
                    {
                        // Each entry's key is the schedule id and its value is a dot-separated
                        // string. Field 2 is the board and field 3, after its first character, is
                        // the reader. The door index is board*16 + reader - 1. For example,
                        // "x.x.2.R3" gives 2*16 + 3 - 1 = 34.
                        string[] arrTimeAndDoor = doorPair.Value.Split('.');

                        int brd = int.Parse(arrTimeAndDoor[2]);
                        int rdr = int.Parse(arrTimeAndDoor[3].Substring(1));

                        int doorIndex = (((brd * 16) + rdr) - 1);
                        int doorId = GetZ9Id(new Z9AddressUnid() { DeviceType = DevType.AccessPoint, DeviceID = doorIndex });

                        var timeId = doorPair.Key;

                        // For AxessNXAPro and AxessNXAXess64, only the first schedule seen for a
                        // door is kept, so later pairs for the same door are skipped. Other panel
                        // types add one element per pair, even when doors repeat.
                        if (ControllerType == UnityPanelType.AxessNXAPro || ControllerType == UnityPanelType.AxessNXAXess64)
                        {
                            if (!priv.ExtDoorAccessPriv.Elements.ToList().Exists(x => x.DoorUnid == doorId))
                            {
                                var element = new DoorAccessPrivElement() { DoorUnid = doorId, SchedRestriction = new SchedRestriction() { Invert = false, SchedUnid = timeId } };
                                priv.ExtDoorAccessPriv.Elements.Add(element);
                            }
                        }
                        else
                        {
                            var element = new DoorAccessPrivElement() { DoorUnid = doorId, SchedRestriction = new SchedRestriction() { Invert = false, SchedUnid = timeId } };
                            priv.ExtDoorAccessPriv.Elements.Add(element);
                        }
                    }

                    privs.Add(priv);
                }

                DbChange req = new DbChange();
                req.PrivDeleteAll = true;
                req.Priv.AddRange(privs);
                req.Priv.Add(modAdminPriv);

                QueueDbChange(req, UCommandType.UPDATE_ACCESS_LEVELS);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                RaiseSingleEvent(ControllerID, 0, 0, EventSource.EC, "SE069", string.Empty);
            }
        }

        #endregion

        #region HOLIDAYS

        /// <summary>
        /// Replaces the controller's whole holiday table. Each holiday is expanded into one
        /// single-day entry per calendar day, all on calendar 1. On any exception, SE067 is raised
        /// and nothing is queued.
        /// </summary>
        protected override void AddOrModifyHoliday(List<Holiday> holidays)
        {
            try
            {
                //Unid cannot be 0
                int id = 1;
                List<Hol> holList = new List<Hol>();

                foreach (var holiday in holidays)
                {
                    //holiday might cross multiple month so we add one for each day on Z9
                    int days = (holiday.StopDate.Date - holiday.StartDate.Date).Days;
                    for (int i = 0; i <= days; i++)
                    {
                        // Unids are numbered in sequence from 1 across all holidays, so they stay
                        // unique within one request.
                        DateTime fordate = holiday.StartDate.AddDays(i);

                        Hol hol = new Hol()
                        {
                            Name = string.IsNullOrEmpty(holiday.Name) ? string.Empty : holiday.Name,
                            Date = new SqlDateData() { Year = fordate.Year, Month = fordate.Month, Day = fordate.Day },
                            NumDays = 1, //1 day per holiday day
                            Repeat = false,
                            HolCalUnid = 1,
                            Unid = id++
                        };

                        // Each of the eight holiday group flags adds the holiday type with the
                        // same number, 1 to 8. A day with no flags set gets no types.
                        if (holiday.HolidayGroup1)
                            hol.HolTypesUnid.Add(1);

                        if (holiday.HolidayGroup2)
                            hol.HolTypesUnid.Add(2);

                        if (holiday.HolidayGroup3)
                            hol.HolTypesUnid.Add(3);

                        if (holiday.HolidayGroup4)
                            hol.HolTypesUnid.Add(4);

                        if (holiday.HolidayGroup5)
                            hol.HolTypesUnid.Add(5);

                        if (holiday.HolidayGroup6)
                            hol.HolTypesUnid.Add(6);

                        if (holiday.HolidayGroup7)
                            hol.HolTypesUnid.Add(7);

                        if (holiday.HolidayGroup8)
                            hol.HolTypesUnid.Add(8);

                        holList.Add(hol);
                    }
                }

                DbChange req = new DbChange();
                req.HolDeleteAll = true;
                req.Hol.AddRange(holList);

                QueueDbChange(req, UCommandType.DOWNLOAD_HOLIDAYS);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                RaiseSingleEvent(ControllerID, 0, 0, EventSource.EC, "SE067", string.Empty);
            }
        }

        #endregion

        #endregion
    }
}
