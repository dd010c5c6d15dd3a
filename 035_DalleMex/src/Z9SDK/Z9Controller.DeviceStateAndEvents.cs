/*
 * Turns device-state records and events from a Z9 controller into single events keyed by codes:
 * SE300 and SE301 for controller communication state, SE098 for a version, SE200 for inputs, SE201
 * for outputs and RI9xx for door modes. ProcessDevStateRecord decodes each record's unit id and
 * creates a SubcontrollerInfo entry for a non-zero sub-controller on first sight. It then branches
 * on device type, updating that shared entry (online flag, firmware, hardware generation, panel
 * type) and the LastDevStateControllerOnline timestamps. Hardware times are converted to
 * PanelTimezone before an event is raised. OnEvts processes incoming events when
 * CurrentConfiguration has entries and otherwise appends them to EventBuffer.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using UCommon;
using UCommon.Base;
using UCommon.Enum;
using Z9.Protobuf;
using Z9.Spcore.Proto;
using Z9Lib;

namespace DalleMex.Z9SDK
{
    public abstract partial class Z9Controller : UBaseAccessController, ISpCoreControllerStateObserver
    {

        #region methods

        /// <summary>
        /// Handles records one at a time. A failure in one record is logged and does not stop the
        /// others, and each record is written to the console log afterward, whether or not its
        /// handling succeeded.
        /// </summary>
        protected virtual void ProcessDevStateRecord(List<DevStateRecord> devStateRecords)
        {
            // An empty list returns at once, so nothing is logged for it.
            if (devStateRecords.Count == 0)
                return;

            foreach (var r in devStateRecords)
            {
                try
                {
                    // DecodeZ9Id splits the unit id into sub-controller id, device type and device
                    // id, and every branch below keys off these parts.
                    var id = DecodeZ9Id(r.DevUnid);
                    Z9SubControllerInfo sci = null;
                    // Sub-controller id 0 never gets a SubcontrollerInfo entry, so sci stays null
                    // for it. The aspect handlers that need an entry guard on the same id check.
                    if (id.SubControllerID != 0)
                    {
                        // The entry is created before any aspect is read, so later aspects of this
                        // same record, such as hardware generation and panel id, can index
                        // SubcontrollerInfo directly without a missing key.
                        if (!SubcontrollerInfo.ContainsKey(id.SubControllerID))
                        {
                            sci = new Z9SubControllerInfo();
                            sci.SubcontrollerAddress = id.SubControllerID;
                            SubcontrollerInfo.TryAdd(id.SubControllerID, sci);
                        }
                        else
                        {
                            sci = SubcontrollerInfo[id.SubControllerID];
                        }
                    }

                    // Value is declared once per record and is shared by all the aspects of that
                    // record, across every branch below.
                    string Value = "";

                    switch (id.DeviceType)
                    {
                        case DevType.Controller:
                            foreach (var Sd in r.DevState.DevAspectStates)
                            {
                                switch (Sd.Key)
                                {
                                    case DevAspect.DaEnabled:
                                        // HwTime.Millis is Unix time in milliseconds, converted to
                                        // the panel's time zone. The result stamps both the raised
                                        // event and the last-online map.
                                        var devStateTime = UConverter.LinuxTimeToSpecificTimezone(Sd.Value.HwTime.Millis, false, PanelTimezone);

                                        // The comm state and its stale flag must both be set in
                                        // their oneof fields, and the state must not be stale. A
                                        // report that lacks the stale flag raises neither SE300
                                        // nor SE301.
                                        if (Sd.Value.CommState == CommState.CsComm && Sd.Value.CommStateCase == DevAspectState.CommStateOneofCase.CosComm &&
                                             !Sd.Value.CommStateStale && Sd.Value.CommStateStaleCase == DevAspectState.CommStateStaleOneofCase.CosCommStale)
                                        {
                                            RaiseSingleEvent(ControllerID, (uint)id.SubControllerID, 0, EventSource.esPanel, "SE300", Value, devStateTime);

                                            // Keeps the newest time per sub-controller. If 10:05
                                            // is stored and a report stamped 10:00 arrives, the
                                            // merge returns 10:05, so a late record cannot move
                                            // the time backward.
                                            LastDevStateControllerOnline.AddOrUpdate(id.SubControllerID, devStateTime, (iD, dateTime) =>
                                            {
                                                if (dateTime < devStateTime)
                                                    return devStateTime;

                                                return dateTime;
                                            });

                                            // sci is null for sub-controller 0, so only registered
                                            // sub-controllers get their online flag set.
                                            if (sci != null)
                                                sci.Online = true;
                                        }

                                        if (Sd.Value.CommState == CommState.CsNoComm && Sd.Value.CommStateCase == DevAspectState.CommStateOneofCase.CosComm &&
                                             !Sd.Value.CommStateStale && Sd.Value.CommStateStaleCase == DevAspectState.CommStateStaleOneofCase.CosCommStale)
                                        {
                                            // The offline event carries "0" as its value, while
                                            // the online event passes the record's Value, which is
                                            // still empty at that point.
                                            RaiseSingleEvent(ControllerID, (uint)id.SubControllerID, 0, EventSource.esPanel, "SE301", "0", devStateTime);

                                            // Uses the same newest-wins merge as the online case,
                                            // so both online and offline reports update one shared
                                            // timestamp per sub-controller.
                                            LastDevStateControllerOnline.AddOrUpdate(id.SubControllerID, devStateTime, (iD, dateTime) =>
                                            {
                                                if (dateTime < devStateTime)
                                                    return devStateTime;

                                                return dateTime;
                                            });

                                            if (sci != null)
                                                sci.Online = false;
                                        }
                                        break;
                                    case DevAspect.DaStaticVersion:
                                        var da = Sd.Value;

                                        // Only the first comma-separated field, trimmed, is sent
                                        // in SE098; "4.1.2 , rev B" gives "4.1.2". That event is
                                        // raised only for device id 2, while the full, unsplit
                                        // string is stored as FirmwareVersion for any non-zero
                                        // sub-controller.
                                        if (id.SubControllerID != 0 && !String.IsNullOrEmpty(da.Data))
                                        {
                                            if (!String.IsNullOrEmpty(da.Data))
                                            {
                                                var champ = da.Data.Split(new char[] { ',' })[0].TrimStart().TrimEnd();

                                                if (id.DeviceID == 2 && id.SubControllerID != 0)
                                                    RaiseSingleEvent(ControllerID, (uint)id.SubControllerID, 0, EventSource.esPanel, "SE098", champ);
                                            }

                                            if (id.SubControllerID != 0)
                                                sci.FirmwareVersion = Sd.Value.Data;
                                        }
                                        break;
                                    case DevAspect.DaStaticHardwareGeneration:
                                        {
                                            var data = Sd.Value;
                                            if (id.SubControllerID != 0 && !String.IsNullOrEmpty(data.Data))
                                            {
                                                var subCtrlInfo = SubcontrollerInfo[id.SubControllerID];
                                                // int.Parse throws on non-numeric data. The outer
                                                // catch then logs the exception and skips the
                                                // record's remaining aspects. Values 2 and 3 select
                                                // GEN2 and GEN3, and any other number gives
                                                // UNDEFINED.
                                                switch (int.Parse(data.Data))
                                                {
                                                    case 2:
                                                        subCtrlInfo.HardwareGeneration = AzureHardwareGen.GEN2;
                                                        break;
                                                    case 3:
                                                        subCtrlInfo.HardwareGeneration = AzureHardwareGen.GEN3;
                                                        break;
                                                    default:
                                                        subCtrlInfo.HardwareGeneration = AzureHardwareGen.UNDEFINED;
                                                        break;
                                                }
                                            }
                                            break;
                                        }
                                    case DevAspect.DaStaticPanelId:
                                        {
                                            var data = Sd.Value;
                                            if (id.SubControllerID != 0 && !String.IsNullOrEmpty(data.Data))
                                            {
                                                // The entry is certain to exist here because it was
                                                // added at the top of this record for any non-zero
                                                // sub-controller.
                                                var subCtrlInfo = SubcontrollerInfo[id.SubControllerID];
                                                if (!string.IsNullOrEmpty(data.Data))
                                                {
                                                    // This parses like the hardware generation: 2, 3 and
                                                    // 4 select the extender output, relay and
                                                    // supervision panel types, and any other number
                                                    // gives UNDEFINED.
                                                    switch (int.Parse(data.Data))
                                                    {
                                                        case 2:
                                                            subCtrlInfo.PanelType = UnityPanelType.UnityExtenderOutput;
                                                            break;
                                                        case 3:
                                                            subCtrlInfo.PanelType = UnityPanelType.UnityExtenderRelay;
                                                            break;
                                                        case 4:
                                                            subCtrlInfo.PanelType = UnityPanelType.UnityExtenderSupervision;
                                                            break;
                                                        default:
                                                            subCtrlInfo.PanelType = UnityPanelType.UNDEFINED;
                                                            break;
                                                    }
                                                }
                                            }
                                            break;
                                        }
                                }
                            }
                            break;
                        case DevType.Input:
                            {
                                // Device ids are zero-based but are raised one-based, so device id
                                // 0 is reported as index 1.
                                var devIndex = id.DeviceID + 1;
                                foreach (var Sd in r.DevState.DevAspectStates)
                                {
                                    var da = Sd.Value;
                                    // Activity counts when it is present and either has no stale
                                    // flag or is flagged as not stale. Activity wins over tamper,
                                    // and tamper wins over supervision. The codes are "0" for
                                    // inactive, "1" for any other activity, and "7" for tamper or
                                    // for a supervision state other than SupOk.
                                    if (da.ActivityStateCase == DevAspectState.ActivityStateOneofCase.DasActivity && (da.ActivityStateStaleCase != DevAspectState.ActivityStateStaleOneofCase.DasActivityStale || !da.ActivityStateStale))
                                    {
                                        Value = da.ActivityState == ActivityState.AsInactive ? "0" : "1";

                                    }
                                    else if (da.TamperStateCase == DevAspectState.TamperStateOneofCase.DasTamper && (da.TamperStateStaleCase != DevAspectState.TamperStateStaleOneofCase.
                                       DasTamperStale || !da.TamperStateStale))
                                    {
                                        Value = "7";
                                    }
                                    else if (da.SupervisionState != SupervisionState.SupOk)
                                    {
                                        Value = "7";
                                    }

                                    // Each aspect that leaves a value raises its own SE200,
                                    // stamped with that aspect's hardware time.
                                    if (!String.IsNullOrEmpty(Value))
                                        RaiseSingleEvent(ControllerID, (uint)id.SubControllerID, (uint)devIndex, EventSource.esInput, "SE200", Value, UConverter.LinuxTimeToSpecificTimezone(Sd.Value.HwTime.Millis, false, PanelTimezone));
                                }
                            }
                            break;
                        case DevType.Output:
                            {
                                // Outputs use the same one-based index as inputs.
                                var devIndex = id.DeviceID + 1;
                                foreach (var Sd in r.DevState.DevAspectStates)
                                {
                                    var da = Sd.Value;
                                    if (da.ActivityStateCase == DevAspectState.ActivityStateOneofCase.DasActivity && (da.ActivityStateStaleCase != DevAspectState.ActivityStateStaleOneofCase.DasActivityStale || !da.ActivityStateStale))
                                    {
                                        Value = da.ActivityState == ActivityState.AsInactive ? "0" : "1";
                                    }

                                    // Unlike the input branch, this is a separate check and not an
                                    // else. When an aspect carries both activity and tamper,
                                    // tamper's "7" replaces the activity value. Supervision is not
                                    // checked for outputs.
                                    if (da.TamperStateCase == DevAspectState.TamperStateOneofCase.DasTamper && (da.TamperStateStaleCase != DevAspectState.TamperStateStaleOneofCase.
                                        DasTamperStale || !da.TamperStateStale))
                                    {
                                        Value = "7";
                                    }

                                    // Output events use the esOutput source and code SE201, one
                                    // event for each aspect that leaves a value.
                                    if (!String.IsNullOrEmpty(Value))
                                        RaiseSingleEvent(ControllerID, (uint)id.SubControllerID, (uint)devIndex, EventSource.esOutput, "SE201", Value, UConverter.LinuxTimeToSpecificTimezone(Sd.Value.HwTime.Millis, false, PanelTimezone));
                                }
                            }
                            break;
                        case DevType.CardReader:
                            {
                                // Everything in this branch, including the strike outputs below,
                                // runs only when the record carries a door mode aspect.
                                var doorState = r.DevState.DevAspectStates.FirstOrDefault(Ds => Ds.Key == DevAspect.DaDoorMode);
                                if (doorState != null)
                                {
                                    // The door mode is reported only for the configured card reader
                                    // that sent the record. The reused id variable now holds that
                                    // reader's id.
                                    foreach (var reader in CurrentConfiguration.FindAll(c => c.DevType == DevType.CardReader &&
                                        DecodeZ9Id(c.Unid).SubControllerID == id.SubControllerID && DecodeZ9Id(c.Unid).DeviceID == id.DeviceID))
                                    {
                                        id = DecodeZ9Id(reader.Unid);

                                        // The reader index is one-based, like input and output
                                        // indexes.
                                        var readerId = id.DeviceID + 1;

                                        var doorMode = doorState.Value.DoorMode;

                                        string t = string.Empty;

                                        // DoorModeToDoorModeType maps the raw door mode to a
                                        // common type, and each type gets its own RI code. Manual,
                                        // an unlisted type and a null result all end in RI908.
                                        var commonMode = CommonDoorModes.DoorModeToDoorModeType(doorMode);
                                        if (commonMode != null)
                                        {
                                            switch (commonMode)
                                            {
                                                case DoorModeType.Locked:
                                                    t = "RI905";
                                                    break;
                                                case DoorModeType.Secure:
                                                    t = "RI907";
                                                    break;
                                                case DoorModeType.ManualSecure:
                                                    t = "RI906";
                                                    break;
                                                case DoorModeType.DayLockUnlock:
                                                    t = "RI901";
                                                    break;
                                                case DoorModeType.Normal:
                                                    t = "RI903";
                                                    break;
                                                case DoorModeType.ManualNormal:
                                                    t = "RI902";
                                                    break;
                                                case DoorModeType.ManualLock:
                                                    t = "RI904";
                                                    break;
                                                case DoorModeType.Manual:
                                                default:
                                                    t = "RI908";
                                                    break;
                                            }
                                        }
                                        else
                                        {
                                            t = "RI908";
                                        }

                                        // The door mode event carries an empty value because the
                                        // code itself names the mode, and the event is stamped
                                        // with the door mode aspect's hardware time.
                                        if (!String.IsNullOrEmpty(t))
                                            RaiseSingleEvent(ControllerID, (uint)id.SubControllerID, (uint)readerId, EventSource.esOutput, t, string.Empty, UConverter.LinuxTimeToSpecificTimezone(doorState.Value.HwTime.Millis, false, PanelTimezone));
                                    }

                                    // Strike states are mapped to configured outputs whose decoded
                                    // sub-controller type is CreaderOut. Device id 0 is used for
                                    // strike-on and device id 1 for strike-off, raised as indexes
                                    // 1 and 2. The first matching configured output is used, and
                                    // nothing is raised for a strike whose output is not
                                    // configured.
                                    var stateStrikeON = r.DevState.DevAspectStates.FirstOrDefault(Ds => Ds.Key == DevAspect.DaStrikeStateOn);
                                    var rStrikeON = CurrentConfiguration.FirstOrDefault(c => c.DevType == DevType.Output &&
                                        DecodeZ9Id(c.Unid).SubControllerType == DevSubControllerTypes.CreaderOut && DecodeZ9Id(c.Unid).DeviceID == 0);
                                    if (stateStrikeON != null && rStrikeON != null)
                                    {
                                        // id is reassigned to the output's decoded id, so the
                                        // event carries that output's sub-controller and index
                                        // rather than the reader's.
                                        id = DecodeZ9Id(rStrikeON.Unid);
                                        var readerId = id.DeviceID + 1;

                                        // Any activity state other than AsInactive is reported as
                                        // "1".
                                        Value = (stateStrikeON.Value.ActivityState == ActivityState.AsInactive ? "0" : "1");

                                        if (!String.IsNullOrEmpty(Value))
                                        {
                                            // The strike-on output is raised with the output code
                                            // SE201, the same as the strike-off output.
                                            RaiseSingleEvent(ControllerID, (uint)id.SubControllerID, (uint)readerId, EventSource.esOutput, "SE201", Value,
                                                UConverter.LinuxTimeToSpecificTimezone(stateStrikeON.Value.HwTime.Millis, false, PanelTimezone));
                                        }
                                    }

                                    var stateStrikeOFF = r.DevState.DevAspectStates.FirstOrDefault(Ds => Ds.Key == DevAspect.DaStrikeStateOff);
                                    var rStrikeOFF = CurrentConfiguration.FirstOrDefault(c => c.DevType == DevType.Output &&
                                        DecodeZ9Id(c.Unid).SubControllerType == DevSubControllerTypes.CreaderOut && DecodeZ9Id(c.Unid).DeviceID == 1);
                                    if (stateStrikeOFF != null && rStrikeOFF != null)
                                    {
                                        // The strike-off state follows the same steps as
                                        // strike-on, with the device id 1 output, and is raised as
                                        // index 2.
                                        id = DecodeZ9Id(rStrikeOFF.Unid);
                                        var readerId = id.DeviceID + 1;

                                        Value = (stateStrikeOFF.Value.ActivityState == ActivityState.AsInactive ? "0" : "1");

                                        if (!String.IsNullOrEmpty(Value))
                                        {
                                            RaiseSingleEvent(ControllerID, (uint)id.SubControllerID, (uint)readerId, EventSource.esOutput, "SE201", Value,
                                                UConverter.LinuxTimeToSpecificTimezone(stateStrikeOFF.Value.HwTime.Millis, false, PanelTimezone));
                                        }
                                    }
                                }
                            }
                            break;
                        default:
                            break;
                    }

                }
                catch (Exception e)
                {
                    // The failure is logged and the loop continues with the next record. Events
                    // raised for aspects handled before the failure stay raised.
                    Logger.Error(e);
                }

                // This runs after the try block, so the record's text is logged even when handling
                // it failed.
                string s = r.ToString();


                ConsoleLogger.Info(String.Format("Controller [{0}] - DevStateRecord:", ControllerID) + s);
            }
        }

        /// <summary>
        /// Events arriving while CurrentConfiguration is empty are appended to EventBuffer instead
        /// of being processed. Once the configuration has entries, each new batch goes straight to
        /// ProcessEvents.
        /// </summary>
        public void OnEvts(ISpCoreControllerState state, List<Z9.Spcore.Proto.Evt> evts)
        {
            if (CurrentConfiguration.Count > 0)
            {
                ProcessEvents(evts);
            }
            else
            {
                EventBuffer.AddRange(evts);
            }
        }
        #endregion methods           


    }

}
