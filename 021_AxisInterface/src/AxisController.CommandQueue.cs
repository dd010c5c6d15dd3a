/*
 * Queues commands for one networked door controller and carries them out as HTTP calls to its CGI
 * endpoints. QueueCommand and QueuePriorityCommand add commands to two separate queues, each under
 * its own lock, and the matching Dequeue methods hand them back one at a time.
 * ProcessSingleCommand then routes each command by type and, for many types, picks the newer or
 * the Legacy method from the parsed firmware version. GetControllerInfo is where MajorFirmware and
 * MinorFirmware are set, so its result steers later dispatch. SetSystemDateTime stores
 * _posixString and DSTEnabled, which the queue-count and controller-info timestamps reuse. Every
 * method here except ClearQueue catches and logs its own exceptions instead of passing them up.
 */
namespace AxisInterface
{
    using System;
    using System.IO;
    using System.Net;
    using System.Text;
    using System.Security;
    using System.Collections.Generic;

    internal partial class AxisController: IS2000Common.BaseClass.WebAccessControlController
    {
        #region Functions

        //The actual sending of commands via the Queue
        protected void ProcessSingleCommand(IS2000Common.ISCommand cmd)
        {
            // Each case reads its arguments from cmd.Parameters by string key and casts them. A
            // missing key or a value of another type throws, and the catch at the end logs it, so
            // the bad command is dropped and the caller carries on. A command type with no case
            // below falls out of the switch and is silently ignored.
            try
            {
                // Only some types branch on firmware. Door mode, time zone, controller info, audit
                // trail, strike, credential clear, reboot, upgrade, reset, macro, I/O, relay,
                // output and anti-passback commands each call one method whatever the version.
                switch(cmd.CommandType)
                {
                    case IS2000Common.Enums.ISCommandType.UpdateTimeAndAccess:
                        {
                            // Firmware 1.50 and later, major versions above 1 included, takes the
                            // newer calls; anything else, including the zero values left before
                            // GetControllerInfo has parsed a version, falls to the Legacy path. The same test is repeated in every versioned case
                            // below, so a change to the cutoff must be made in each one.
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                // The "schedules" key is shared with the user-schedule commands,
                                // but here it must hold a List of AxisSubtractiveSchedule. A list
                                // of another element type throws InvalidCastException and is
                                // logged by the outer catch.
                                List<AxisSubtractiveSchedule> subtractiveSchedules = (List<AxisSubtractiveSchedule>)cmd.Parameters["schedules"];
                                AddSubtractiveSchedule(subtractiveSchedules);
                            }
                            else
                            {
                                List<AxisSubtractiveSchedule> subtractiveSchedules = (List<AxisSubtractiveSchedule>)cmd.Parameters["schedules"];
                                AddSubtractiveScheduleLegacy(subtractiveSchedules);
                            }
                            break;
                        }

                    // Door status requests carry no parameters; only the firmware version chooses
                    // the call.
                    case IS2000Common.Enums.ISCommandType.RequestDoorStatus:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                GetDoorStatus();
                            }
                            else
                            {
                                GetDoorStatusLegacy();
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.UpdateDoorState:
                        {
                            // cmd.PointID names the door, and the same call is made for every
                            // firmware version.
                            ChangeDoorMode(cmd.PointID, (AxisDoorMode)cmd.Parameters["mode"]);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.SetTimezone:
                        {
                            string timezone = (string)cmd.Parameters["timezone"];
                            bool adjustDST = (bool)cmd.Parameters["adjustDST"];
                            // SetSystemDateTime also stores adjustDST and the derived POSIX string
                            // on this instance, and timestamps built later from them depend on
                            // this command having run.
                            SetSystemDateTime(timezone, adjustDST);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.GetControllerInfo:
                        {
                            // Running this command again re-reads the firmware version.
                            // UpgradeFirmware does not touch MajorFirmware or MinorFirmware, so
                            // after an upgrade the dispatch keeps using the old values until this
                            // runs again.
                            GetControllerInfo();
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.UpdateUserSchedule:
                        {
                            // Here the list is cast once, before the version test, so a bad
                            // parameter throws before either branch runs. The key "schedules" must
                            // hold ISTimeSchedule items for this case.
                            List<IS2000Common.ISTimeSchedule> userSchedules = (List<IS2000Common.ISTimeSchedule>)cmd.Parameters["schedules"];
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                AddOrModifyTimeschedule(userSchedules);
                            }
                            else
                            {
                                AddOrModifyTimescheduleLegacy(userSchedules);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.DeleteUserSchedule:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                List<IS2000Common.ISTimeSchedule> userSchedules = (List<IS2000Common.ISTimeSchedule>)cmd.Parameters["schedules"];
                                // Deletion takes cmd.PointID as well as the schedule list, which
                                // the add and modify path does not use.
                                DeleteTimeSchedule(cmd.PointID, userSchedules);
                            }
                            else
                            {
                                List<IS2000Common.ISTimeSchedule> userSchedules = (List<IS2000Common.ISTimeSchedule>)cmd.Parameters["schedules"];
                                DeleteTimeScheduleLegacy(cmd.PointID, userSchedules);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ClearUserSchedule:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                ClearTimeSchedule();
                            }
                            else
                            {
                                ClearTimeScheduleLegacy();
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.RequestAuditTrail:
                        {
                            // The value must be a boxed DateTime and is passed on unchanged.
                            DateTime start = (DateTime)cmd.Parameters["start"];
                            GetAuditTrail(start);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.UpdateCardFormats:
                        {
                            // The formats list is cast before the branch and handed to whichever
                            // method the version selects.
                            List<IS2000Common.ISCardFormat> cardFormats = (List<IS2000Common.ISCardFormat>)cmd.Parameters["formats"];
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                ModifyCardFormat(cardFormats);
                            }
                            else
                            {
                                ModifyCardFormatLegacy(cardFormats);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ActivateStrike:
                        {
                            // cmd.PointID selects the strike to release; no parameters are read.
                            MomentaryUnlock(cmd.PointID);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.UpdateSingleUser:
                        {
                            // The "user" key holds a List here and for FullDownloadUser, but a
                            // single ISUser for DeleteSingleUser. Whatever builds each command
                            // must box the type that matches its case.
                            List<IS2000Common.ISUser> user = (List<IS2000Common.ISUser>)cmd.Parameters["user"];
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                AddOrModifyUser(user);
                            }
                            else
                            {
                                AddOrModifyUserLegacy(user);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.FullDownloadUser:
                        {
                            List<IS2000Common.ISUser> users = (List<IS2000Common.ISUser>)cmd.Parameters["user"];
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                FullDownloadUsers(users);
                            }
                            else
                            {
                                FullDownloadUsersLegacy(users);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.DeleteSingleUser:
                        {
                            // Unlike the add and download cases, "user" must hold one ISUser here.
                            // Passing a list throws InvalidCastException, which is logged.
                            IS2000Common.ISUser user = (IS2000Common.ISUser)cmd.Parameters["user"];
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                RemoveUser(user);
                            }
                            else
                            {
                                RemoveUserLegacy(user);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ClearCredentialMemory:
                        {
                            // Clearing credential memory uses one call for every firmware version.
                            ClearUsers();
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.BulkAddOrModifyAccessLevel:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                // The "AccessLevels" key is read inside each branch with the same
                                // cast to a List of AxisAccessLevel.
                                BulkAddOrModifyAccessLevel((List<AxisAccessLevel>)cmd.Parameters["AccessLevels"]);
                            }
                            else
                            {
                                BulkAddOrModifyAccessLevelLegacy((List<AxisAccessLevel>)cmd.Parameters["AccessLevels"]);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ClearAccessLevel:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                ClearAccessLevels((List<AxisAccessLevel>)cmd.Parameters["AccessLevels"]);
                            }
                            else
                            {
                                ClearAccessLevelsLegacy((List<AxisAccessLevel>)cmd.Parameters["AccessLevels"]);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.RemoveatIndex:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                // Unboxing to UInt16 needs a value boxed as exactly UInt16. A
                                // boxed int throws InvalidCastException, which the outer catch
                                // logs.
                                RemoveAccessLevel((UInt16)cmd.Parameters["AccessLevelID"]);
                            }
                            else
                            {
                                RemoveAccessLevelLegacy((UInt16)cmd.Parameters["AccessLevelID"]);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.UpdateReaderOperationalMode:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                // cmd.PointID selects the reader, and the mode must be boxed as
                                // ISReaderMode or its underlying type.
                                ChangeReaderMode(cmd.PointID, (IS2000Common.Enums.ISReaderMode)cmd.Parameters["mode"]);
                            }
                            else
                            {
                                ChangeReaderModeLegacy(cmd.PointID, (IS2000Common.Enums.ISReaderMode)cmd.Parameters["mode"]);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.InitializePanel:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                // Both panel commands, initialize and update settings, read the
                                // same "controllerSettings" key as AxisPanelSettings.
                                InitializePanel((AxisPanelSettings)cmd.Parameters["controllerSettings"]);
                            }
                            else
                            {
                                InitializePanelLegacy((AxisPanelSettings)cmd.Parameters["controllerSettings"]);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.UpdateControllerSettings:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                UpdateControllerSettings((AxisPanelSettings)cmd.Parameters["controllerSettings"]);
                            }
                            else
                            {
                                UpdateControllerSettingsLegacy((AxisPanelSettings)cmd.Parameters["controllerSettings"]);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.RebootController:
                        {
                            RebootController();
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.AddOrModifyDoorSchedule:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                // The door schedule arrives as a UInt16 under "doorSchedule" and
                                // is paired with cmd.PointID; the same exact-type unboxing rule
                                // applies.
                                AddOrModifyDoorSchedule(cmd.PointID, (UInt16)cmd.Parameters["doorSchedule"]);
                            }
                            else
                            {
                                AddOrModifyDoorScheduleLegacy(cmd.PointID, (UInt16)cmd.Parameters["doorSchedule"]);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.RemoveDoorSchedule:
                        {
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                RemoveDoorSchedule(cmd.PointID);
                            }
                            else
                            {
                                RemoveDoorScheduleLegacy(cmd.PointID);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.UpgradeController:
                        {
                            // FileLocation is a local path that UpgradeFirmware opens and streams;
                            // this case has no version branch.
                            UpgradeFirmware((string)cmd.Parameters["FileLocation"]);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ResetController:
                        {
                            ResetController();
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ExportUserData:
                        {
                            // The file name is read before the version test and passed to
                            // whichever export runs.
                            string filename = (string)cmd.Parameters["FileName"];
                            if (this.MajorFirmware > 1 || (this.MajorFirmware == 1 && this.MinorFirmware >= 50))
                            {
                                ExportUserData(filename);
                            }
                            else
                            {
                                ExportUserDataLegacy(filename);
                            }
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.AddTriggerAndMacros:
                        {
                            List<AxisTriggerAndMacro> macros = (List<AxisTriggerAndMacro>)cmd.Parameters["macros"];
                            AddTriggerAndMacro(macros);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ClearAllTriggerAndMacro:
                        {
                            ClearTriggerAndMacro();
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ChangeIO:
                        {
                            // The three values must be boxed as exactly uint, IOType and bool.
                            // ChangeIOType turns IONumber into the device's zero-based port index.
                            uint ioNumber = (uint)cmd.Parameters["IONumber"];
                            IS2000Common.Enums.IOType io = (IS2000Common.Enums.IOType)cmd.Parameters["ioType"];
                            bool normallyOpen = (bool)cmd.Parameters["NormallyOpen"];
                            ChangeIOType(ioNumber, io, normallyOpen);
                            break;
                        }


                    case IS2000Common.Enums.ISCommandType.TriggerVirtualRelay:
                        {
                            // port must be boxed as UInt16; IONum in the output-state case below
                            // follows the same rule.
                            UInt16 port = (UInt16)cmd.Parameters["port"];
                            bool active = (bool)cmd.Parameters["active"];
                            SetVirtualRelay(port, active);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.UpdateOutputState:
                        {
                            UInt16 ioNum = (UInt16)cmd.Parameters["IONum"];
                            bool isActive = (bool)cmd.Parameters["IsActive"];
                            SetOutputState(ioNum, isActive);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.SetAntiPassback:
                        {
                            // Anti-passback is keyed by the credential string. Setting it also
                            // takes a UInt16 area, while resetting does not.
                            string credential = (string)cmd.Parameters["credential"];
                            UInt16 area = (UInt16)cmd.Parameters["area"];
                            SetAntiPassback(credential, area);
                            break;
                        }

                    case IS2000Common.Enums.ISCommandType.ResetAntiPassback:
                        {
                            string credential = (string)cmd.Parameters["credential"];
                            ResetAntipassback(credential);
                            break;
                        }

                }
            }
            catch (Exception ex)
            {
                // The log entry carries the controller address and the method name. The exception
                // is not rethrown, so the failed command is not retried here.
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, "Controller " + this.Address, "ProcessSingleCommand()", ex);
            }
        }

        #region Helper Functions

        //Queue Up The Command For Later Execution
        internal void QueueCommand(IS2000Common.ISCommand cmd)
        {
            try
            {
                // _commandListLock is shared with DequeueCommand and ClearQueue, so the count
                // written into the status text matches the queue just after this enqueue. The
                // priority queue uses a different lock.
                lock (this._commandListLock)
                {
                    // The QueueCountChanged message is created before the enqueue, but its text is
                    // added afterwards, so it reports the new count.
                    IS2000Common.ISMessage queueMessage = new IS2000Common.ISMessage
                    {
                        ControllerID = this._controllerID,
                        CommandType = IS2000Common.Enums.ISCommandType.QueueCountChanged,
                        IPAddress = this.Address,
                        PointType = IS2000Common.Enums.ISPoint.Controller
                    };

                    this._commandQueue.Enqueue(cmd);

                    // The text reads SE999|time|controller ID|CONTROLLER||count|, so a third
                    // queued command gives a count of 3. The time is server local time when
                    // UseServerTime is set; otherwise it is UTC converted through _posixString and
                    // DSTEnabled. A fresh GUID keys each entry.
                    queueMessage.results.Add(Guid.NewGuid().ToString(),
                        this.UseServerTime ? "SE999|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + this._controllerID + "|CONTROLLER||" + this._commandQueue.Count + "|"
                        : "SE999|" + IS2000Common.ISTimeZone.Instance.UtcToLocalPosix(this._posixString, DateTime.UtcNow, this.DSTEnabled) + "|" + this._controllerID + "|CONTROLLER||" + this._commandQueue.Count + "|");

                    // The debug line repeats the new count with millisecond time, for tracing
                    // queue growth per controller address.
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_DBG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Command Queued - " + this.Address + " - Command Count : " + this._commandQueue.Count);
                }
            }
            catch (Exception ex)
            {
                // If the failure comes after Enqueue, for example in the time conversion, the
                // command stays queued even though an error is logged.
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, ex);
            }

        }

        //Remove the command from the queue
        internal IS2000Common.ISCommand DequeueCommand()
        {
            // cmd stays null whenever anything inside the lock throws, so callers must treat null
            // as no command.
            IS2000Common.ISCommand cmd = null;
            try
            {
                lock (this._commandListLock)
                {
                    IS2000Common.ISMessage queueMessage = new IS2000Common.ISMessage
                    {
                        ControllerID = this._controllerID,
                        CommandType = IS2000Common.Enums.ISCommandType.QueueCountChanged,
                        IPAddress = this.Address,
                        PointType = IS2000Common.Enums.ISPoint.Controller
                    };


                    // The count in the status text below is read after this removal, so a queue
                    // that held 1 command reports 0.
                    cmd = this._commandQueue.Dequeue();


                    // Same SE999 layout and time choice as in QueueCommand.
                    queueMessage.results.Add(Guid.NewGuid().ToString(),
                        this.UseServerTime ? "SE999|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + this._controllerID + "|CONTROLLER||" + this._commandQueue.Count + "|"
                        : "SE999|" + IS2000Common.ISTimeZone.Instance.UtcToLocalPosix(this._posixString, DateTime.UtcNow, this.DSTEnabled) + "|" + this._controllerID + "|CONTROLLER||" + this._commandQueue.Count + "|");
                }
            }
            catch (Exception ex)
            {
                // Any exception, including one from Dequeue itself, is only logged. When Dequeue
                // has already succeeded, the removed command is still returned.
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, ex);
            }

            return cmd;
        }

        /// <summary>
        /// Priority commands go to a second queue under their own lock, and no QueueCountChanged
        /// text is built for them. The SE999 count therefore covers only the regular queue.
        /// </summary>
        internal void QueuePriorityCommand(IS2000Common.ISCommand cmd)
        {
            try
            {
                lock (this._priorityCommandQueueLock)
                {
                    this._priorityCommandQueue.Enqueue(cmd);
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_DBG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Priority Command Queued - " + this.Address + " - Command Count : " + this._priorityCommandQueue.Count);
                }
            }
            catch (Exception ex)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, ex);
            }

        }
        /// <summary>
        /// Mirrors DequeueCommand for the priority queue and likewise returns null when Dequeue
        /// throws.
        /// </summary>
        internal IS2000Common.ISCommand DequeuePriorityCommand()
        {
            IS2000Common.ISCommand cmd = null;
            try
            {
                lock (this._priorityCommandQueueLock)
                {
                    cmd = this._priorityCommandQueue.Dequeue();
                }
            }
            catch (Exception ex)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, ex);
            }

            return cmd;
        }

        internal void ClearQueue()
        {
            // Unlike the other queue methods, this has no try/catch. An exception from the time
            // conversion reaches the caller after the queue has already been cleared. The priority
            // queue is left untouched.
            lock (this._commandListLock)
            {
                //clear our entire queue of commands
                this._commandQueue.Clear();

                //Create our queue update message
                IS2000Common.ISMessage queueMessage = new IS2000Common.ISMessage
                {
                    ControllerID = this._controllerID,
                    CommandType = IS2000Common.Enums.ISCommandType.QueueCountChanged,
                    IPAddress = this.Address,
                    PointType = IS2000Common.Enums.ISPoint.Controller
                };

                // Count is read after Clear, so the text reports an empty queue with the usual
                // SE999 layout.
                queueMessage.results.Add(Guid.NewGuid().ToString(),
                    this.UseServerTime ? "SE999|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + this._controllerID + "|CONTROLLER||" + this._commandQueue.Count + "|"
                    : "SE999|" + IS2000Common.ISTimeZone.Instance.UtcToLocalPosix(this._posixString, DateTime.UtcNow, this.DSTEnabled) + "|" + this._controllerID + "|CONTROLLER||" + this._commandQueue.Count + "|");
            }
        }


        internal void ChangeIOType(uint ioNumber, IS2000Common.Enums.IOType io, bool normallyOpen)
        {
            try
            {
                // normallyOpen sets the idle state word: true gives "closed" and false gives
                // "open". The same word goes into both the input trigger and the output active
                // parameters of the URL.
                string trigState = normallyOpen ? "closed" : "open";
                // Any IOType other than Input is sent as output.
                string ioState = io == IS2000Common.Enums.IOType.Input ? "input" : "output";
                string results = string.Empty;

                // Placeholder {2} is ioNumber - 1, so IONumber 1 addresses IOPort.I0 and IONumber
                // 4 addresses IOPort.I3. The SSL flag changes only the scheme.
                HttpWebRequest req = this.SSL ? (HttpWebRequest)System.Net.WebRequest.Create(string.Format("https://{0}:{1}/axis-cgi/param.cgi?action=update&IOPort.I{2}.Direction={3}&root_IOPort_I{2}_Input_Trig={4}&root_IOPort_I{2}_Output_Active={4}", this.Address, this.Port, ioNumber - 1, ioState, trigState)) :
                     (HttpWebRequest)System.Net.WebRequest.Create(string.Format("http://{0}:{1}/axis-cgi/param.cgi?action=update&IOPort.I{2}.Direction={3}&root_IOPort_I{2}_Input_Trig={4}&root_IOPort_I{2}_Output_Active={4}", this.Address, this.Port, ioNumber - 1, ioState, trigState));
                IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_DBG, req.RequestUri.ToString());
                // Credentials come from Username and _securePassword. BindIPEndpointCallback
                // chooses the local endpoint this connection binds to.
                req.Credentials = new NetworkCredential(this.Username, this._securePassword);
                req.ServicePoint.BindIPEndPointDelegate = this.BindIPEndpointCallback;

                // HttpWebRequest.GetResponse throws WebException on an HTTP error status, so a
                // rejected update lands in the catch and is only logged.
                using (WebResponse resp = req.GetResponse())
                {
                    using (Stream stream = resp.GetResponseStream())
                    {
                        using (StreamReader sr = new StreamReader(stream))
                        {
                            results = sr.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, ex);
            }

        }

        internal void UpgradeFirmware(string fileName)
        {
            try
            {
                string results = string.Empty;

                // The boundary ends with the current tick count in hex, so it changes on every
                // call and is unlikely to appear inside the binary image.
                string boundary = "---------------------------" + DateTime.Now.Ticks.ToString("x");

                // The form field name is the bare file name, while filename carries the path
                // exactly as passed. For example, a path C:\fw\image.bin gives name image.bin and
                // filename C:\fw\image.bin.
                string header = string.Format("Content-Disposition: form-data; name=\"{0}\"; filename=\"{1}\"\r\nContent-Type: application/octet-stream\r\n\r\n",
                    Path.GetFileName(fileName), fileName);

                // The opening delimiter is CRLF, two dashes, the boundary and CRLF. The closing
                // delimiter built below adds two trailing dashes, as multipart framing requires.
                byte[] boundarybytes = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "\r\n");
                byte[] headerbytes = System.Text.Encoding.UTF8.GetBytes(header);
                // The file is copied through this 4096-byte buffer, so it is never loaded whole
                // into memory.
                byte[] buffer = new byte[4096];

                int bytesRead = 0;
                byte[] endBoundary = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "--\r\n");

                HttpWebRequest req = this.SSL ? (HttpWebRequest)System.Net.WebRequest.Create(string.Format("https://{0}:{1}/axis-cgi/firmwareupgrade.cgi?type=normal", this.Address, this.Port))
             : (HttpWebRequest)System.Net.WebRequest.Create(string.Format("http://{0}:{1}/axis-cgi/firmwareupgrade.cgi?type=normal", this.Address, this.Port));

                // Content type, credentials and method are all set before GetRequestStream,
                // because HttpWebRequest rejects such changes once the body stream has been
                // requested.
                req.ContentType = "multipart/form-data; boundary=" + boundary;
                req.KeepAlive = true;
                req.Credentials = new NetworkCredential(this.Username, this._securePassword);
                req.ServicePoint.BindIPEndPointDelegate = this.BindIPEndpointCallback;

                req.Method = "POST";

                // The body is written in a fixed order: opening boundary, part headers, file
                // bytes, then closing boundary. Reordering these breaks the multipart parse on the
                // device.
                using (Stream rs = req.GetRequestStream())
                {

                    // A missing or locked file throws here, before any body bytes are written, and
                    // the catch logs it.
                    using (FileStream fileStream = new FileStream(fileName, FileMode.Open, FileAccess.Read))
                    {
                        rs.Write(boundarybytes, 0, boundarybytes.Length);
                        rs.Write(headerbytes, 0, headerbytes.Length);

                        // Read returns 0 only at end of file, which ends the loop. Each pass
                        // writes just the bytes read, so a short final chunk is not padded.
                        while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) != 0)
                        {
                            rs.Write(buffer, 0, bytesRead);
                        }
                        fileStream.Close();

                        rs.Write(endBoundary, 0, endBoundary.Length);
                        rs.Close();
                    }
                }

                // GetResponse completes the upload and waits for the device's reply. An HTTP error
                // status raises WebException, which is logged.
                var response = req.GetResponse();
                var sr = new StreamReader(response.GetResponseStream());
            }
            catch (Exception ex)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, "Controller " + this.Address, "UpgradeFirmware()", ex);
            }
        }

        internal void SetSystemDateTime(string timeZone, bool adjustDST)
        {
            try
            {
                // DSTEnabled is stored before any request is made, so it changes even if a later
                // step fails.
                this.DSTEnabled = adjustDST;

                if (timeZone != null)
                {
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_DBG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + this.Address + " - SetSystemDateTime() - " + timeZone); ;
                }
                else
                {
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_DBG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + this.Address + " - SetSystemDateTime() - TIMEZONE IS NULL");
                }

                // _posixString is replaced here and is shared with the SE999 and SE007 timestamp
                // code, so it changes even when the device requests below fail.
                this._posixString = IS2000Common.ISTimeZone.Instance.GetPOSIXString(timeZone); ;

                var urlencode = System.Web.HttpUtility.UrlEncode(this._posixString);
                // An empty encoded string means no POSIX string came back for the zone. In that
                // case nothing is sent to the device and an SE987 event is raised instead.
                if (urlencode != string.Empty)
                {
                    string results = string.Empty;

                    var setTimezoneURL = this.SSL ? (string.Format("https://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.POSIXTimeZone={2}",
                        this.Address, this.Port, urlencode)) : (string.Format("http://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.POSIXTimeZone={2}",
                        this.Address, this.Port, urlencode));

                    // The first of three requests, sent in order, sets the POSIX time zone on the
                    // device.
                    this.ChilKatHttp("SetSystemDateTime()", setTimezoneURL, 10, 10);

                    // The second request sets SyncSource to None together with the DST flag, which
                    // is yes or no from adjustDST, before the clock is set manually.
                    var setDSTURL = this.SSL ? (string.Format("https://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.SyncSource={2}&root.Time.DST.Enabled={3}",
                        this.Address, this.Port, "None", adjustDST ? "yes" : "no")) : (string.Format("http://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.SyncSource={2}&root.Time.DST.Enabled={3}",
                        this.Address, this.Port, "None", adjustDST ? "yes" : "no"));

                    this.ChilKatHttp("SetSystemDateTime()", setDSTURL, 10, 10);


                    // The current time is computed on this host for the chosen zone and DST
                    // setting, then sent as separate unpadded fields. For example, 14:05:09 sends
                    // hour=14&minute=5&second=9, which matches the zone sent in the first request.
                    var currentTime = IS2000Common.ISTimeZone.Instance.GetDateTimeNow(timeZone, adjustDST);

                    var setDateURL = this.SSL ? (string.Format("https://{0}:{1}/axis-cgi/date.cgi?action=set&year={2}&month={3}&day={4}&hour={5}&minute={6}&second={7}",
                        this.Address, this.Port, currentTime.Year, currentTime.Month, currentTime.Day, currentTime.Hour, currentTime.Minute, currentTime.Second)) :
                        (string.Format("http://{0}:{1}/axis-cgi/date.cgi?action=set&year={2}&month={3}&day={4}&hour={5}&minute={6}&second={7}",
                        this.Address, this.Port, currentTime.Year, currentTime.Month, currentTime.Day, currentTime.Hour, currentTime.Minute, currentTime.Second));

                    this.ChilKatHttp("SetSystemDateTime()", setDateURL, 10, 10);
                }
                else
                {
                    // On the failure path the message uses the SetTimezone command type, and its
                    // text reads SE987|time|controller ID|.
                    IS2000Common.ISMessage controllerInfoMessage = new IS2000Common.ISMessage();
                    controllerInfoMessage.ControllerID = this._controllerID;
                    controllerInfoMessage.CommandType = IS2000Common.Enums.ISCommandType.SetTimezone;
                    controllerInfoMessage.IPAddress = this.Address;
                    controllerInfoMessage.PointType = IS2000Common.Enums.ISPoint.Controller;

                    // With UseServerTime off, this converts UTC through the _posixString just
                    // stored, which is empty on this path.
                    string currentTime = this.UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") :
                        IS2000Common.ISTimeZone.Instance.UtcToLocalPosix(this._posixString, DateTime.UtcNow, this.DSTEnabled);

                    controllerInfoMessage.results.Add(Guid.NewGuid().ToString(),
                        "SE987|" + currentTime + "|" +
                        this._controllerID + "|"
                        );

                    this.EventAvailable(this, new IS2000Common.ISMessageArgs { message = controllerInfoMessage });
                }
            }
            catch (Exception ex)
            {
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, ex);
            }
        }
        #endregion

        #region Controller
        protected void GetControllerInfo()
        {
            try
            {
                string firmwareString = string.Empty;
                string serialNumber = string.Empty;
                string firmwareVersion = string.Empty;
                string macAddr = string.Empty;
                string ipAddr = string.Empty;
                string model = string.Empty;

                // These progress lines are written only while _connected is false, so a connected
                // controller skips them.
                if (!this._connected)
                {
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_MSG, string.Format(@"{0} - {1} - Controller {2}  - GetControllerInfo() - Retrieving controller information. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));
                }

                // One param.cgi list request asks for the serial number, eth0 MAC and IP address,
                // firmware version and product name. The parser below expects one key=value pair
                // per line.
                var eventURL = this.SSL ? string.Format("https://{0}:{1}/axis-cgi/param.cgi?action=list&group=root.Properties.System.SerialNumber,root.Network.eth0.MACAddress,root.Network.eth0.IPAddress,root.Properties.Firmware.Version,root.Brand.ProdFullName", this.Address, this.Port)
                : string.Format("http://{0}:{1}/axis-cgi/param.cgi?action=list&group=root.Properties.System.SerialNumber,root.Network.eth0.MACAddress,root.Network.eth0.IPAddress,root.Properties.Firmware.Version,root.Brand.ProdFullName", this.Address, this.Port);

                if (!this._connected)
                {
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_MSG, string.Format(@"{0} - {1} - Controller {2}  - GetControllerInfo() - GetQuickStr() started. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));
                }

                // ChilKatHttp returns the response text. An empty or null result goes to the
                // warning branch, and no event is raised.
                firmwareString = this.ChilKatHttp("GetControllerInfo()", eventURL, 10, 10);


                if (!this._connected)
                {
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_MSG, string.Format(@"{0} - {1} - Controller {2}  - GetControllerInfo() - GetQuickStr() completed. ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));
                }

                // The message is built before parsing but is raised only if the reply was
                // non-empty.
                IS2000Common.ISMessage controllerInfoMessage = new IS2000Common.ISMessage();
                controllerInfoMessage.ControllerID = this._controllerID;
                controllerInfoMessage.CommandType = IS2000Common.Enums.ISCommandType.GetControllerInfo;
                controllerInfoMessage.IPAddress = this.Address;
                controllerInfoMessage.PointType = IS2000Common.Enums.ISPoint.Controller;

                IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, string.Format(@"{0} - {1} - Controller {2}  - GetControllerInfo() - {3} ",
                   DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID, eventURL));

                IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, string.Format(@"{0} - {1} - Controller {2}  - GetControllerInfo() - {3} ",
                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID, firmwareString));

                if (!string.IsNullOrEmpty(firmwareString))
                {

                    // Lines are split on newline with empty entries dropped. Each line is split on
                    // '=', and the first piece must match the full parameter name exactly. Lines
                    // with other keys are ignored.
                    var data = firmwareString.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (var line in data)
                    {
                        var pieces = line.Split(new[] { '=' });
                        // pieces[1] is read only after a key matches, so an unmatched line without
                        // '=' is skipped without error.
                        switch (pieces[0])
                        {
                            case "root.Properties.System.SerialNumber":
                                serialNumber = pieces[1];
                                // The serial number is stored lowercased on the instance but goes
                                // into the SE007 text as received.
                                this.SerialNumber = pieces[1].ToLower();
                                IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, string.Format(@"{0} - {1} - Controller {2}  - GetControllerInfo() - Serial Number : {3} ",
                                   DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID, this.SerialNumber));
                                break;
                            case "root.Network.eth0.MACAddress":
                                macAddr = pieces[1];
                                break;
                            case "root.Network.eth0.IPAddress":
                                ipAddr = pieces[1];
                                break;
                            case "root.Properties.Firmware.Version":
                                firmwareVersion = pieces[1];
                                // The version needs at least three dot-separated integers. 1.65.2
                                // gives Major 1, Minor 65 and Micro 2, which selects the newer
                                // calls in ProcessSingleCommand, while 1.40.0 keeps the Legacy
                                // ones. A shorter or non-numeric version throws and skips the
                                // SE007 event, and any part parsed before the throw stays set.
                                var firmwareArray = firmwareVersion.Split('.');
                                this.MajorFirmware = int.Parse(firmwareArray[0]);
                                this.MinorFirmware = int.Parse(firmwareArray[1]);
                                this.MicroFirmware = int.Parse(firmwareArray[2]);
                                break;
                            case "root.Brand.ProdFullName":
                                model = pieces[1];
                                break;
                        }
                    }

                    // The timestamp follows the same server-time or POSIX-zone choice as the queue
                    // messages.
                    string currentTime = this.UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") :
                        IS2000Common.ISTimeZone.Instance.UtcToLocalPosix(this._posixString, DateTime.UtcNow, DSTEnabled); ;

                    // The text reads SE007|time|controller ID|serial|MAC|IP|firmware|model. A key
                    // missing from the reply leaves its field empty, so with no model line the
                    // text ends with the firmware followed by a bare bar.
                    controllerInfoMessage.results.Add(Guid.NewGuid().ToString(),
                        "SE007|" + currentTime + "|" +
                        this._controllerID + "|" +
                        serialNumber + "|" +
                        macAddr + "|" +
                        ipAddr + "|" +
                        firmwareVersion + "|" +
                        model);

                    this.EventAvailable(this, new IS2000Common.ISMessageArgs { message = controllerInfoMessage });
                }
                else
                {
                    // With an empty reply only this warning is logged, and the firmware fields
                    // keep their earlier values.
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LOGGING_WRN, string.Format(@"{0} - {1} - Controller {2}  - GetControllerInfo() - COULD NOT GET CONTROLLER INFORMATION! ENSURE THAT .cgi IS NOT BLOCKED!",
                        DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, this.ControllerID));
                }
            }
            catch (Exception ex)
            {
                // Parse errors and request failures both end here, logged with the controller
                // address; no SE007 event is raised for them.
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.LOGGING_ERR, "Controller " + this.Address, "GetControllerInfo()", ex);
            }
        }

        #endregion

        #endregion
    }
}
