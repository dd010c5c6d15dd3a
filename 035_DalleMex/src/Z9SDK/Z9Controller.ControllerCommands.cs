/*
 * Turns host-side access-control commands into Z9 protocol messages and sends them to the panel
 * through the Controller connection. Schedules, credentials, card formats and credential deletions
 * are built into DbChange messages and handed to QueueDbChange with a command type. Immediate
 * operations become DevActionReq messages addressed by ids from GetZ9Id; these cover masking, door
 * modes, outputs, macros and schedule overrides. File upload and log download run synchronously,
 * one chunk at a time: each request is sent, then the calling thread waits on a reset event and
 * checks a tracker dictionary, keyed by request id, for the matching response. Several methods
 * catch and log exceptions, while others let them reach the caller.
 */
namespace DalleMex.Z9SDK
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Threading;
    using UCommon;
    using UCommon.AccessControl;
    using UCommon.Base;
    using UCommon.Enum;
    using Z9.Protobuf;
    using Z9.Spcore.Proto;

    public abstract partial class Z9Controller : UBaseAccessController, ISpCoreControllerStateObserver
    {
        /// <summary>
        /// Converts each TimeSchedule into a Z9 Sched whose unid equals the ScheduleID, and sends
        /// every schedule in one DbChange.
        /// </summary>
        protected override void AddOrModifyTimeschedule(List<TimeSchedule> timeSchedules)
        {
            try
            {
                List<Sched> scheds = new List<Sched>();
                List<int> deleteSchedIds = new List<int>();
                foreach (var schedule in timeSchedules)
                {
                    var idx = new Sched();
                    Z9.Protobuf.SpCoreProtoUtil.InitRequired(idx, false);
                    idx.Name = "Schedule " + schedule.ScheduleID;
                    idx.Unid = schedule.ScheduleID;

                    foreach (var interval in schedule.Intervals)
                    {
                        // An interval with StopTime 0 is treated as unused and yields no element.
                        if (interval.StopTime == 0)
                        {
                            continue;
                        }
                        else
                        {
                            // Times are encoded as HHMM integers, so StartTime 830 gives 08:30:00
                            // and StopTime 1745 gives 17:45:59. The stop second of 59 makes the
                            // whole stop minute part of the interval.
                            var ele = new SchedElement()
                            {
                                Start = new SqlTimeData() { Hour = interval.StartTime / 100, Minute = interval.StartTime % 100, Second = 0 },
                                Stop = new SqlTimeData() { Hour = interval.StopTime / 100, Minute = interval.StopTime % 100, Second = 59 },
                                PlusDays = 0,
                                Holidays = false
                            };
                            // Each weekday flag adds one SchedDay. An interval with no weekday set
                            // still becomes an element.
                            if (interval.Monday)
                            {
                                ele.SchedDays.Add(SchedDay.Monday);
                            }
                            if (interval.Tuesday)
                            {
                                ele.SchedDays.Add(SchedDay.Tuesday);
                            }
                            if (interval.Wedensday)
                            {
                                ele.SchedDays.Add(SchedDay.Wednesday);
                            }
                            if (interval.Thursday)
                            {
                                ele.SchedDays.Add(SchedDay.Thursday);
                            }
                            if (interval.Friday)
                            {
                                ele.SchedDays.Add(SchedDay.Friday);
                            }
                            if (interval.Saturday)
                            {
                                ele.SchedDays.Add(SchedDay.Saturday);
                            }
                            if (interval.Sunday)
                            {
                                ele.SchedDays.Add(SchedDay.Sunday);
                            }
                            // Holiday1 to Holiday8 map to holiday type unids 1 to 8 on the panel.
                            if (interval.Holiday1)
                            {
                                ele.HolTypesUnid.Add(1);
                            }
                            if (interval.Holiday2)
                            {
                                ele.HolTypesUnid.Add(2);
                            }
                            if (interval.Holiday3)
                            {
                                ele.HolTypesUnid.Add(3);
                            }
                            if (interval.Holiday4)
                            {
                                ele.HolTypesUnid.Add(4);
                            }
                            if (interval.Holiday5)
                            {
                                ele.HolTypesUnid.Add(5);
                            }
                            if (interval.Holiday6)
                            {
                                ele.HolTypesUnid.Add(6);
                            }
                            if (interval.Holiday7)
                            {
                                ele.HolTypesUnid.Add(7);
                            }
                            if (interval.Holiday8)
                            {
                                ele.HolTypesUnid.Add(8);
                            }
                            // Holidays becomes true only when at least one holiday type was added,
                            // replacing the false set in the initializer.
                            ele.Holidays = ele.HolTypesUnid.Count > 0;
                            idx.Elements.Add(ele);
                        }
                    }
                    // A schedule left with no usable intervals is not sent empty. Its id goes into
                    // the delete list instead, so clearing every interval removes the schedule
                    // from the panel.
                    if (idx.Elements.Count > 0)
                    {
                        scheds.Add(idx);
                    }
                    else
                    {
                        deleteSchedIds.Add(schedule.ScheduleID);
                    }
                }
                // Updates and deletions travel together in one change, so a single call can both
                // replace some schedules and remove others.
                DbChange dbChange = new DbChange();
                dbChange.Sched.AddRange(scheds);
                dbChange.SchedDelete.AddRange(deleteSchedIds);

                QueueDbChange(dbChange, UCommandType.ADD_UPDATE_SCHEDULE);

            }
            catch (Exception ex)
            {
                // A failure while building the change means nothing is queued for any schedule in
                // the list. The error is logged and event SE065 is raised against this controller.
                Logger.Error(ex);
                this.RaiseSingleEvent(ControllerID, 0, 0, UCommon.EventSource.Controller, "SE065", string.Empty);
            }
        }

        /// <summary>
        /// Builds one Cred per credential of each person and queues the Creds in batches of 150.
        /// Full and single downloads differ only in the log line, the command type of the last
        /// batch, and whether a failure raises an event.
        /// </summary>
        protected override void AddOrModifyUsers(List<Personnel> user, bool isFullDownload = false)
        {
            try
            {
                ConsoleLogger.Info(isFullDownload ? string.Format("Controller [{0}] - Start of Full Personnel Download", ControllerID) : string.Format("Controller [{0}] - Start of Single Personnel Download", ControllerID));

                List<Cred> creds = new List<Cred>();
                List<CredStateRecord> credStateRecords = new List<CredStateRecord>();
                DbChange dbChange = new DbChange();
                foreach (var personell in user)
                {
                    foreach (var credential in personell.Credentials)
                    {
                        var idx = new Cred();

                        // The credential ID becomes the Cred unid, the same id RemoveUser deletes
                        // by.
                        var credUnid = credential.ID;
                        Z9.Protobuf.SpCoreProtoUtil.InitRequired(idx, false);

                        idx.DoorAccessModifiers = new DoorAccessModifiers();

                        idx.Unid = credUnid;
                        // Only door privileges are allowed for these credentials.
                        idx.AllowedPrivTypes = new PrivTypes() { Door = true };
                        idx.CardPin = new CardPin() { CredNum = new BigIntegerData() };
                        idx.CardPin.CredNum = Z9.Protobuf.SpCoreProtoUtil.ToBigIntegerData(credential.CardNumber);
                        idx.Enabled = credential.CardActive;
                        // TriggerCode supplies the credential type unid.
                        idx.CredTypeUnid = credential.TriggerCode;

                        // A null PIN is sent as an empty string, because protobuf string setters
                        // reject null.
                        idx.CardPin.Pin = string.IsNullOrEmpty(credential.PIN)
                                ? string.Empty
                                : credential.PIN;
                        // Template unid 1 is the card-and-PIN template that AddOrModifyCardFormats
                        // registers under that same unid, so the two values must stay in step.
                        idx.CredTemplateUnid = 1;

                        // An unset activation date (DateTime.MinValue) becomes a date one year
                        // before now, which makes the credential effective at once.
                        idx.Effective = credential.ActivationDate == DateTime.MinValue
                                ? Z9.Protobuf.SpCoreProtoUtil.ToDateTimeData(DateTime.UtcNow.AddYears(-1)) // Default to 1 year ago
                                 : Z9.Protobuf.SpCoreProtoUtil.ToDateTimeData(credential.ActivationDate);
                        // An unset expiration date leaves Expires null, so no expiry is sent.
                        idx.Expires = credential.ExpirationDate == DateTime.MinValue ? null : Z9.Protobuf.SpCoreProtoUtil.ToDateTimeData(credential.ExpirationDate);
                        // ADA, VIP and PINExempt become extended door time, anti-passback
                        // exemption and confirming-PIN exemption.
                        idx.DoorAccessModifiers.ExtDoorTime = credential.ADA;
                        idx.DoorAccessModifiers.ApbExempt = credential.VIP;
                        idx.DoorAccessModifiers.ConfirmingPinExempt = credential.PINExempt;

                        //Append Credential State Records
                        var credStateRecord = new CredStateRecord();
                        // A state record is built for every credential and keyed by the same unid.
                        // It reaches the panel only when APBEnabled is true.
                        credStateRecord.CredUnid = idx.Unid;
                        credStateRecord.CredState = new CredState();
                        credStateRecord.CredState.LastModified = Z9.Protobuf.SpCoreProtoUtil.ToDateTimeData(DateTime.UtcNow);
                        credStateRecord.CredState.FreeApbPass = credential.FreeAPB;
                        // The controlled-area field is left unset in the record.
                        credStateRecord.CredState.ClearControlledAreaUnid();

                        credStateRecords.Add(credStateRecord);
                        //Add Interval Access Values

                        foreach (var intervals in personell.AccessLevels)
                        {
                            // Every credential of one person gets the same bindings, one per
                            // access level id.
                            idx.PrivBindings.Add(new CredPrivBinding() { PrivUnid = intervals });
                        }

                        creds.Add(idx);

                        // After every 150 credentials the batch is queued as
                        // DOWNLOAD_PERSONNEL_CREDENTIALS and all buffers start fresh. A new
                        // DbChange is created because the queued one still holds the batch.
                        // Example: 320 credentials give two batches of 150 here and 20 in the
                        // final send below.
                        if (creds.Count == 150)
                        {
                            dbChange.Cred.AddRange(creds);
                            QueueDbChange(dbChange, UCommandType.DOWNLOAD_PERSONNEL_CREDENTIALS);
                            if (this.APBEnabled) Controller.SendCredStateRecords(credStateRecords);
                            creds.Clear();
                            credStateRecords.Clear();
                            dbChange = new DbChange();
                        }

                    }
                }

                // The remainder is queued even when it is empty, for example with no credentials
                // at all or an exact multiple of 150, so the final command type is always sent
                // once.
                dbChange.Cred.AddRange(creds);
                QueueDbChange(dbChange, isFullDownload ? UCommandType.ADD_ALL_CREDENTIALS : UCommandType.ADD_UPDATE_CREDENTIALS);
                if (this.APBEnabled) Controller.SendCredStateRecords(credStateRecords);
            }
            catch (Exception ex)
            {
                // Only a full download reports the failure, as event SE062. Batches queued before
                // the exception stay queued.
                Logger.Error(ex);
                if (isFullDownload)
                {
                    this.RaiseSingleEvent(ControllerID, 0, 0, UCommon.EventSource.Controller, "SE062", string.Empty);
                }
            }

        }

        /// <summary>
        /// Masks or unmasks one input, addressed by its subcontroller and device address.
        /// </summary>
        protected override void InputMasking(Input input, bool masking)
        {
            try
            {
                DevActionReq req = new DevActionReq() { DevUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = Z9.Spcore.Proto.DevType.INP, SubControllerID = input.SubController, DeviceID = input.DeviceAddress }) };
                req.DevActionType = masking ? DevActionType.INPUT_MASK : DevActionType.INPUT_UNMASK;
                Controller.DevActionReq(req);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Forced-door (309) and strike (310) masking mask or unmask the door's contact input, the sensor it uses as its
        /// position switch; the reader modes and unlock are door actions.
        /// </summary>
        protected override void MaskDoorContact(int doorID, DoorMaskType maskType)
        {
            try
            {
                // Forced and strike types act on the door's position-switch input rather than on
                // the door itself.
                if (maskType == DoorMaskType.MaskDoorForced || maskType == DoorMaskType.UnmaskDoorForced || maskType == DoorMaskType.StrikeMasked || maskType == DoorMaskType.StrikeNormal)
                {
                    int doorUnid = GetZ9Id(new Z9AddressUnid { DeviceType = Z9.Spcore.Proto.DevType.Door, DeviceID = doorID });
                    // The contact is found by scanning CurrentConfiguration for a device whose
                    // logical parent is the door. If no such device exists, First throws and the
                    // exception is only logged.
                    Dev contact = CurrentConfiguration.First(x => x.LogicalParentUnid == doorUnid && x.DevUse == DevUse.DoorPositionSwitch);
                    // MaskDoorForced and StrikeMasked mask the input; UnmaskDoorForced and
                    // StrikeNormal unmask it.
                    bool mask = maskType == DoorMaskType.MaskDoorForced || maskType == DoorMaskType.StrikeMasked;
                    Controller.DevActionReq(new DevActionReq { DevUnid = contact.Unid, DevActionType = mask ? DevActionType.INPUT_MASK : DevActionType.INPUT_UNMASK });
                    return;
                }
                // The remaining types are actions on the door device, whose address GetDoorAddress
                // derives from the door id.
                int address = this.GetDoorAddress(Z9.Spcore.Proto.DevType.INP, doorID);
                DevActionReq din = new DevActionReq() { DevUnid = this.GetZ9Id(new Z9AddressUnid { DeviceType = Z9.Spcore.Proto.DevType.EXP_DOOR, DeviceID = address }) };
                // CardOnly, Both and PinOnly change the reader mode to card, card plus PIN, or
                // PIN. Unlock sends the unlock action.
                switch (maskType)
                {
                    case DoorMaskType.CardOnly: din.DevActionType = DevActionType.DOOR_CHANGE_RM_CR; break;
                    case DoorMaskType.Both: din.DevActionType = DevActionType.DOOR_CHANGE_RM_BO; break;
                    case DoorMaskType.PinOnly: din.DevActionType = DevActionType.DOOR_CHANGE_RM_PI; break;
                    case DoorMaskType.Unlock: din.DevActionType = DevActionType.DIN_UNLOCK; break;
                }
                Controller.DevActionReq(din);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Uploads a firmware image and asks the panel to upgrade from it only when the upload
        /// succeeds. A missing file or an unaccepted extension is skipped without any log entry.
        /// </summary>
        protected virtual void UpgradeFirmware(uint subcontrollerId, string filePath)
        {
            try
            {
                // Surrounding quotes are trimmed so that a quoted path still resolves.
                filePath = filePath.Trim('"');
                var extension = Path.GetExtension(filePath);
                if (File.Exists(filePath))
                {
                    // The extension comparison is exact and case-sensitive, so ".APP" is not
                    // accepted.
                    if (extension.Equals(".app") || extension.Equals(".img") || extension.Equals(".tar") || extension.Equals(".upgrade"))
                    {
                        // An .upgrade file is stored as firmware.upgrade. Any other accepted file
                        // is stored as "upgrade" plus its extension, for example upgrade.img.
                        var destFileName = extension.Equals(".upgrade") ? "firmware" + extension : "upgrade" + extension;
                        if (UploadFile(filePath, destFileName, FileCategory.APP))
                        {
                            Z9.Spcore.Proto.UpgradeReq upgradeReq = new UpgradeReq();
                            upgradeReq.Filename = destFileName;
                            Controller.Upgrade(upgradeReq);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Uploads a license file under a fixed name and restarts the controller only if the upload
        /// succeeds. A failed upload leaves the controller running.
        /// </summary>
        protected void UpdateLicense(string filePath)
        {
            try
            {
                filePath = filePath.Trim('"');
                var extension = Path.GetExtension(filePath);
                var destFileName = "rebranding-secondary.license";
                if (UploadFile(filePath, destFileName, FileCategory.LICENSE))
                {
                    Controller.Restart();
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Sends the file one chunk at a time and waits for each chunk's response before sending
        /// the next. Returns true only if every chunk was answered without an exception. An empty
        /// file yields zero chunks and returns true without sending anything.
        /// </summary>
        protected bool UploadFile(string filePath, string destFileName, Z9.Spcore.Proto.FileCategory cat)
        {
            bool result = false;
            try
            {
                using (var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                {
                    long fileSize = stream.Length;

                    // This is ceiling division. With a chunk size of 4096, a 10000-byte file gives
                    // 2 full chunks plus 1 for the remaining 1808 bytes.
                    long numChunks = (fileSize / MaxFileChunkSize) + (fileSize % MaxFileChunkSize != 0 ? 1 : 0);

                    // One buffer is reused for every chunk. CopyFrom below copies just the bytes
                    // read before the next read overwrites them.
                    var bytesToSend = new byte[MaxFileChunkSize];

                    // offset counts the bytes already sent and tells the panel where each chunk
                    // belongs in the file.
                    var offset = 0;

                    ConsoleLogger.Info("PushFile: filePath=" + filePath);
                    ConsoleLogger.Info(string.Format("PushFile: fileSize={0} chunkSize={1} numChunks={2}", fileSize, MaxFileChunkSize, numChunks));
                    ConsoleLogger.Info("PushFile: destinationFilename=" + destFileName);
                    ConsoleLogger.Info("Uploading file {0} : - Number of Chunks = {1}", filePath, numChunks);

                    for (int i = 0; i < numChunks; i++)
                    {

                        var isLastChunk = i == numChunks - 1;
                        // Only a partial last chunk is shorter. In the example above, the third
                        // chunk sends 10000 - 8192 = 1808 bytes.
                        var numBytes = isLastChunk && fileSize % MaxFileChunkSize != 0 ? (int)(fileSize - offset) : MaxFileChunkSize;

                        stream.Read(bytesToSend, 0, numBytes);
                        ConsoleLogger.Debug(string.Format("Sending software update chunk {0}, bytes={1}", i, numBytes) + (isLastChunk ? " (last)" : ""));

                        // RequestId starts at 1 and is the key used to find this chunk's response
                        // in FileChunkTracker.
                        PushFileChunkReq req = new PushFileChunkReq()
                        {
                            RequestId = i + 1,
                            Category = cat,
                            Filename = destFileName,
                            Offset = offset,
                            Bytes = Google.Protobuf.ByteString.CopyFrom(bytesToSend, 0, numBytes),
                            Eof = isLastChunk
                        };

                        offset += numBytes;

                        Controller.PushFileChunkReq(req);

                        var startTime = DateTime.UtcNow;
                        var initialFileChunkTimeout = startTime.Add(FILE_TIMEOUT);

                        // The tracker is checked first, in case the response arrived before the
                        // wait began. Otherwise the thread blocks on PushFileChunkRespEvent for
                        // what remains of NetworkTimeout and checks again when woken.
                        while (!result)
                        {
                            PushFileChunkResp resp;
                            FileChunkTracker.TryRemove(req.RequestId, out resp);
                            if (resp != null)
                            {
                                // A response carrying exception text marks failure. Any other
                                // response counts as success for this chunk and ends the wait.
                                if (resp.ExceptionCase == PushFileChunkResp.ExceptionOneofCase.Exception && !string.IsNullOrEmpty(resp.Exception))
                                {
                                    result = true;
                                }
                                break;
                            }

                            // The wait is measured from the send time, so wake-ups caused by other
                            // responses do not extend the total timeout.
                            TimeSpan wait = NetworkTimeout - (DateTime.UtcNow - startTime);
                            if (wait <= TimeSpan.Zero || !PushFileChunkRespEvent.WaitOne(wait))
                            {
                                result = true;
                                break;
                            }
                        }
                        // The first failed or timed-out chunk stops the upload, and later chunks
                        // are not sent.
                        if (result == true)
                        {
                            ConsoleLogger.Info("Failed file upload.");
                            break;
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                result = true;
            }
            // Inverted because result tracks failure; an exception while opening or reading the
            // file sets result and therefore returns false.
            return !result;
        }
        /// <summary>
        /// Asks the panel for a system info report. The reply is not handled in this method.
        /// </summary>
        protected void SystemInfo()
        {
            ReportReq req = new ReportReq()
            {
                Report = new Report()
                {
                    TemplateType = Z9.Spcore.Proto.ReportTemplateType.SYSTEM_INFO
                }
            };
            Controller.ReportReq(req);
        }

        /// <summary>
        /// Deletes credentials by their ids in one change queued as REMOVE_CREDENTIALS.
        /// </summary>
        protected void RemoveUser(List<AccessCredential> creds)
        {
            try
            {
                DbChange db = new DbChange();
                foreach (var cred in creds)
                {
                    db.CredDelete.Add(cred.ID);
                }
                QueueDbChange(db, UCommandType.REMOVE_CREDENTIALS);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Sets a door's mode immediately with a device action instead of a queued change.
        /// </summary>
        protected void ChangeDoorMode(uint doorId, ReaderMode mode)
        {
            int z9Id = GetZ9Id(new Z9AddressUnid() { DeviceType = Z9.Spcore.Proto.DevType.EXP_DOOR, DeviceID = (int)doorId });
            Logger.Info(string.Format("Controller [{0}] - Change Reader Mode for - Door [{1}] to Reader Mode :[{2}]", ControllerID, doorId, mode.ToString()));
            DevActionReq req = new DevActionReq() { DevUnid = z9Id };
            if (mode == ReaderMode.DOOR_TIMED)
            {
                // apb TimedMode is actually Temporary Unlock Release.
                req.DevActionType = DevActionType.DOOR_END_OVERRIDE;
            }
            else
            {
                // Any mode other than DOOR_TIMED is sent as a door-mode parameter change. DoorMode
                // holds the value from ConvertDoorMode, and ResetToDefault is false.
                req.DevActionType = Z9.Spcore.Proto.DevActionType.DEV_SET_PARAMS;
                req.DevActionParams = new DevActionParams { Type = DevActionParamsType.EXT_DOOR_MODE, ExtDoorModeDevActionParams = new DoorModeDevActionParams() };
                req.DevActionParams.ExtDoorModeDevActionParams.ResetToDefault = false;
                req.DevActionParams.ExtDoorModeDevActionParams.DoorMode = this.ConvertDoorMode(mode);
                Logger.Info(string.Format("Controller [{0}] - Converted Door Mode for Door [{1}] from [{2}] is Z9:[{3}]", ControllerID, doorId, mode, req.DevActionParams.ExtDoorModeDevActionParams.DoorMode));
            }
            Controller.DevActionReq(req);
        }


        /// <summary>
        /// Unlocks the door for its strike time, as the panel's own door action (the one macros use).
        /// </summary>
        internal void MomentaryUnlock(uint doorId)
        {
            // Uses the same door addressing as ChangeDoorMode.
            int z9Id = GetZ9Id(new Z9AddressUnid() { DeviceType = Z9.Spcore.Proto.DevType.EXP_DOOR, DeviceID = (int)doorId });
            Controller.DevActionReq(new DevActionReq() { DevUnid = z9Id, DevActionType = DevActionType.DoorMomentaryUnlock });
        }

        /// <summary>
        /// Replaces the panel's whole set of data formats, layouts and credential templates. Each
        /// format with a bit count becomes a binary format whose unid is the format id.
        /// </summary>
        protected void AddOrModifyCardFormats(List<CardFormat> formats)
        {
            List<DataFormat> dataFormats = new List<DataFormat>();
            List<DataLayout> dataLayouts = new List<DataLayout>();
            List<CredTemplate> credTemplates = new List<CredTemplate>();
            foreach (var format in formats)
            {
                // A NumBits of -1 marks a format that is not sent.
                if (format.NumBits != -1)
                {
                    // The card number field is always present.
                    var credElem = new List<BinaryElement>() { CommonDataFormats.NewFieldBinaryElement(format.CardNumberOffset, format.CardNumberBits, DataFormatField.CARD) };
                    // A negative facility code leaves the format without a facility field.
                    if (format.FacilityCode >= 0)
                    {
                        credElem.Add(CommonDataFormats.NewFieldBinaryElement(format.FacilityCodeOffset, format.FacilityCodeBits, DataFormatField.FACILITY_CODE, facilityCode: format.FacilityCode));
                    }

                    var df = new DataFormat(
                        CommonDataFormats.NewBinaryFormat("Card Format " + format.ID, format.NumBits, format.NumBits, credElem.ToArray()))
                    { Unid = format.ID };
                    // Each format gets a matching layout derived from it.
                    var dl = CommonDataLayouts.ForDataFormat(df);
                    dataFormats.Add(df);
                    dataLayouts.Add(dl);
                }
            }

            //Add Card Pin Cred Template
            var credentialPin = Z9.Protobuf.CommonCredTemplates.CARD_PIN();
            Z9.Protobuf.SpCoreProtoUtil.InitRequired(credentialPin);
            // Unid 1 is the template that every Cred in AddOrModifyUsers references. AnyDataLayout
            // lets it accept cards read with any of the layouts above.
            credentialPin.Unid = 1;
            credentialPin.CardPinTemplate.AnyDataLayout = true;
            credTemplates.Add(credentialPin);

            //add Sup Pin
            var supPin = Z9.Protobuf.CommonCredTemplates.APP_USER_PASS();
            // The app user password template is given unid 1000, apart from the card template.
            supPin.Unid = 1000;
            credTemplates.Add(supPin);

            DbChange dbChange = new DbChange();
            // The delete-all flags clear existing entries, so any format missing from the list is
            // removed from the panel.
            dbChange.DataFormatDeleteAll = true;
            dbChange.DataLayoutDeleteAll = true;
            dbChange.CredTemplateDeleteAll = true;
            if (dataFormats.Count > 0) dbChange.DataFormat.AddRange(dataFormats);
            if (dataLayouts.Count > 0) dbChange.DataLayout.AddRange(dataLayouts);
            if (credTemplates.Count > 0) dbChange.CredTemplate.AddRange(credTemplates);

            QueueDbChange(dbChange, UCommandType.SEND_CARD_FORMATS);
        }

        /// <summary>
        /// Pulls the diagnostics archive from the panel chunk by chunk into a zip file under the
        /// local Logs folder. The file is named by driver id, controller id and the current time.
        /// </summary>
        protected void GetLogs()
        {
            try
            {
                var destFileName = string.Format("{0}\\Logs\\{1}.{2} - {3}.zip", UConstants.LocalPath, DriverID, ControllerID, DateTime.Now.ToString(UConstants.DATE_FORMAT_CONTROLLER_LOG_STRING));
                var numFailures = 0;

                // Offset and RequestId advance after each chunk that carries data. After a
                // failure, the same offset is requested again.
                PullFileChunkReq request = new PullFileChunkReq()
                {
                    RequestId = 1,
                    Category = FileCategory.SYSTEM_DIAGNOSTICS,
                    Filename = "diagnostics.zip",
                    Offset = 0
                };

                using (var stream = File.Create(destFileName))
                {
                    while (true)
                    {
                        // After more than MAX_RETRIES failed chunks, the partial file is closed
                        // and deleted.
                        if (numFailures > MAX_RETRIES)
                        {
                            Logger.Error(string.Format("Could not retrieve the log for controller {0}. Too many failures. Getting rid of file ${1}", ControllerID, destFileName));
                            stream.Close();
                            File.Delete(destFileName);
                            return;
                        }

                        request.ClearRequestId();
                        Controller.PullFileChunkReq(request);
                        var startTime = DateTime.UtcNow;
                        Logger.Debug(string.Format("Controller :{0} - PullFile requestId={1} : Sent", ControllerID, request.RequestId));
                        // Uses the same wait pattern as UploadFile: check PullFileChunkTracker,
                        // otherwise block on PullFileChunkRespEvent until NetworkTimeout has
                        // passed since the send.
                        while (true)
                        {
                            PullFileChunkResp resp;
                            PullFileChunkTracker.TryRemove(request.RequestId, out resp);
                            if (resp != null)
                            {
                                // A reply with exception text counts as a failure and retries the
                                // same chunk.
                                if (resp.ExceptionCase == PullFileChunkResp.ExceptionOneofCase.Exception && !string.IsNullOrEmpty(resp.Exception))
                                {
                                    numFailures += 1;
                                    break;
                                }
                                else if (resp.BytesCase == PullFileChunkResp.BytesOneofCase.Bytes && !resp.Bytes.IsEmpty)
                                {
                                    // The bytes are appended, then the offset moves by their
                                    // length so that the next request asks for the following part.
                                    Logger.Debug("ControllerID {0} - PullFile Id: {1}; Num Bytes : {2}", ControllerID, request.RequestId, resp.Bytes.Length);
                                    resp.Bytes.WriteTo(stream);

                                    request.Offset += resp.Bytes.Length;
                                    request.RequestId += 1;
                                }
                                else if (resp.BytesCase == PullFileChunkResp.BytesOneofCase.Bytes && resp.Bytes.IsEmpty)
                                {
                                    // An empty payload also counts as a failure, but the reply is
                                    // still checked for EOF below.
                                    numFailures += 1;
                                }

                                // EOF ends the download, and the using block closes the file.
                                if (resp.EofCase == PullFileChunkResp.EofOneofCase.Eof && resp.Eof)
                                {
                                    Logger.Debug(Controller.GetLogPrefix() + "PullFile requestId=" + request.RequestId + ": EOF");
                                    return;
                                }
                                break;
                            }
                            TimeSpan wait = NetworkTimeout - (DateTime.UtcNow - startTime);
                            if (wait <= TimeSpan.Zero || !this.PullFileChunkRespEvent.WaitOne(wait))
                            {
                                Logger.Info(string.Format("Timeout has occurred when pulling file chunk. {0}", request.RequestId));
                                // A timeout throws out of both loops. The catch below only logs
                                // it.
                                throw new Exception("Network Timeout: PullFileChunkReq.RequestId=" + request.RequestId);
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }


        /// <summary>
        /// Restarts the controller directly, without queueing, unlike RestartController.
        /// </summary>
        protected void RebootController()
        {
            Controller.Restart();
        }

        /// <summary>
        /// Resets the controller device (CTRL id 1) to its defaults. The RESET event is raised
        /// before the action is queued, so it is reported whatever the panel then does.
        /// </summary>
        protected void ResetController()
        {
            DevActionReq req = new DevActionReq()
            {
                DevActionType = Z9.Spcore.Proto.DevActionType.DEV_RESET_TO_DEFAULTS,
                DevUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = Z9.Spcore.Proto.DevType.CTRL, DeviceID = 1 })
            };

            this.RaiseSingleEvent(ControllerID, 0, 0, UCommon.EventSource.Controller, "RESET", string.Empty);
            QueueDevAction(req, UCommandType.RESET_CONTROLLER);
        }

        /// <summary>
        /// Queues the restart through QueueDevAction, unlike RebootController, which calls Restart
        /// at once.
        /// </summary>
        protected void RestartController()
        {
            DevActionReq req = new DevActionReq()
            {
                DevActionType = Z9.Spcore.Proto.DevActionType.DEV_RESTART,
                DevUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = Z9.Spcore.Proto.DevType.CTRL, DeviceID = 1 })
            };

            QueueDevAction(req, UCommandType.RESTART_CONTROLLER);
        }

        /// <summary>
        /// Sets panel time
        /// </summary>
        /// <param name="ntpServer">List of ntpServers</param>
        /// <param name="timeZone">Time zone of the panel.</param>
        /// <param name="ntpEnabled">True if we want to override time with ntpService.</param>
        protected void SetPanelTime(List<string> ntpServer, string timeZone, bool ntpEnabled)
        {
            DateTimeConfig timeConfig = new DateTimeConfig();
            // NTP is used only when it is enabled and at least one server is given. Otherwise NTP
            // is turned off and the host's local time is pushed.
            if (ntpEnabled && ntpServer.Count > 0)
            {
                timeConfig.Ntp = true;
                foreach (string item in ntpServer)
                {
                    timeConfig.NtpServers.Add(item);
                }
            }
            else
            {
                timeConfig.Ntp = false;
                timeConfig.DateTime = Z9.Protobuf.SpCoreProtoUtil.ToDateTimeData(DateTime.Now);
            }
            // The time zone is sent in both cases.
            timeConfig.TimeZone = timeZone;
            ConsoleLogger.Info(string.Format("SetTimeRequest - ControllerID {0} - {1}", ControllerID, timeConfig.ToString()));
            Controller.SetTimeReq(timeConfig);
        }

        /// <summary>
        /// Applies a schedule command to the schedule with the given unid, addressed through the
        /// controller device.
        /// </summary>
        protected void TimeScheduleCommand(ScheduleCommand scmd, uint scheduleId)
        {
            DevActionReq req = new DevActionReq() { DevUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = Z9.Spcore.Proto.DevType.CTRL, DeviceID = 1 }) };

            switch (scmd)
            {
                case ScheduleCommand.EnableSchedule: req.DevActionType = DevActionType.SCHED_ENABLE; break;
                case ScheduleCommand.DisableSchedule: req.DevActionType = DevActionType.SCHED_DISABLE; break;
                // Unlock and lock both map to the override action, and nothing here tells them
                // apart.
                case ScheduleCommand.UnlockSchedule:
                case ScheduleCommand.LockSchedule: req.DevActionType = DevActionType.SCHED_OVERRIDE; break;
            }
            // The override parameters naming the schedule are attached for every command,
            // including enable and disable.
            req.DevActionParams = new Z9.Spcore.Proto.DevActionParams() { Type = DevActionParamsType.EXT_SCHED_OVERRIDE };
            Z9.Protobuf.SpCoreProtoUtil.InitRequired(req.DevActionParams);
            req.DevActionParams.ExtSchedOverrideDevActionParams.SchedExpression = new SchedExpression() { Type = SchedExpressionType.SCHED_REF, SchedUnid = (int)scheduleId };
            Controller.DevActionReq(req);
        }

        /// <summary>
        /// Macro ids are offset by 65536 to form policy unids. Macro 5 becomes 65541, and
        /// DecodeMacroId turns 65541 back into 5.
        /// </summary>
        protected int CreateMacroId(int macroId)
        {
            return 65536 + macroId;
        }

        protected int DecodeMacroId(int macroId)
        {
            return macroId - 65536;
        }

        /// <summary>
        /// Drives one output, addressed by its subcontroller and device address.
        /// </summary>
        protected void SetControlPoint(Output output, RelayMode mode)
        {
            DevActionReq req = new DevActionReq();
            switch (mode)
            {
                case RelayMode.STRIKE:
                    req.DevActionType = DevActionType.ACT_ON; break;
                case RelayMode.OVERRIDE_ON:
                    req.DevActionType = DevActionType.ACT_OFF; break;
                case RelayMode.PULSE:
                    req.DevActionType = DevActionType.PULSE;
                    req.DevActionParams = new DevActionParams() { Type = DevActionParamsType.EXT_ACTUATOR_PULSE, ExtActuatorPulseDevActionParams = new ActuatorPulseDevActionParams() };
                    Z9.Protobuf.SpCoreProtoUtil.InitRequired(req.DevActionParams);
                    // PulseTime is multiplied by 1000 to give milliseconds, so a PulseTime of 3
                    // gives a 3000 ms pulse.
                    req.DevActionParams.ExtActuatorPulseDevActionParams.PulseMillis = output.PulseTime * 1000;
                    break;
            }
            Z9AddressUnid address = new Z9AddressUnid() { SubControllerID = output.SubController, DeviceType = Z9.Spcore.Proto.DevType.ACT, DeviceID = output.DeviceAddress };
            req.DevUnid = GetZ9Id(address);
            Controller.DevActionReq(req);
        }

        /// <summary>
        /// Triggers the panel policy for a macro. The policy unid comes from CreateMacroId, so it
        /// must match how the macro was stored.
        /// </summary>
        protected void ExecuteMacro(int macroId)
        {
            try
            {
                DevActionReq req = new DevActionReq()
                {
                    DevActionType = DevActionType.ACT_POLICY_TRIGGER,
                    DevUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = Z9.Spcore.Proto.DevType.CTRL, DeviceID = 1 })
                };
                req.DevActionParams = new DevActionParams() { Type = DevActionParamsType.EXT_POLICY_TRIGGER };
                Z9.Protobuf.SpCoreProtoUtil.InitRequired(req.DevActionParams);
                req.DevActionParams.ExtPolicyTriggerDevActionParams.PolicyExpression = new PolicyExpression() { Type = PolicyExpressionType.POLICY_REF, PolicyUnid = CreateMacroId(macroId) };

                Controller.DevActionReq(req);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Acknowledges a single event by sending its id in a one-element set.
        /// </summary>
        internal void ConsumeEvent(long eventId)
        {
            try
            {
                HashSet<long> eventIds = new HashSet<long>();
                eventIds.Add(eventId);
                Controller.ConsumeEvts(eventIds);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }
    }
}
