/*
 * Turns batches of protobuf events from a Z9 controller into UEventArgs notifications for the
 * access-control layer above it. ProcessEvents walks the list in order and gives each event one
 * UEventArgs with controller-level defaults. A switch on EvtCode then fills in the source,
 * sub-controller, device and a five-character event code. For many codes it finds the event's
 * device through a child in CurrentConfiguration, matched on LogicalParentUnid and DevUse, and
 * decodes that child's address with DecodeZ9Id. Events that end with a non-empty code go to
 * RaiseEvent, along with any extra events queued for them; the rest go to ConsumeEvent.
 * LastDevStateControllerOnline is read to add a second event when a sub-controller reports coming
 * online.
 */
using UCommon.Base;
using UCommon.Enum;
using Z9.Protobuf;
using Z9.Protobuf.Spec;
using Z9.Spcore.Proto;
using System;
using System.Collections.Generic;
using System.Linq;
using UCommon;
using UCommon.GlobalClasses;

namespace DalleMex.Z9SDK
{
    public abstract partial class Z9Controller : UBaseAccessController, ISpCoreControllerStateObserver
    {
        /// <summary>
        /// Each event is processed inside its own try/catch, so an event that throws is logged and
        /// the loop moves on to the next one. The empty-list check returns before anything is
        /// logged. A null list is not checked, and the exception it causes is thrown outside the
        /// per-event try. Events are raised in the order they appear in the list.
        /// </summary>
        public virtual void ProcessEvents(List<Evt> evts)
        {
            // Holds extra events that must be raised right after the current one. It is declared
            // outside the loop and emptied only after a successful raise at the end of an
            // iteration, so its contents persist across iterations until a raise clears them.
            List<UEventArgs> lstUEvents = new List<UEventArgs>();
            #region empty evtlist check
            if (evts.Count == 0)
            {
                return;
            }
            #endregion

            #region process loop

            foreach (var evt in evts)
            {
                try
                {
                    // Every event is logged in full before mapping, including events that are
                    // later skipped, so the console log shows the raw input even when nothing is
                    // raised.
                    ConsoleLogger.Info($"Controller [{ControllerID}] - Z9Evt: " + Logging.EvtToString(evt));
                    #region predefine eventargs
                    // These are the defaults every branch starts from. The ID and time come from
                    // the event, SubControllerID and DeviceID start at 0, and EventCode is left
                    // unset. A branch that never assigns EventCode leaves it empty, and the empty
                    // code sends the event to ConsumeEvent at the end instead of RaiseEvent.
                    // EventTime takes the hardware millisecond timestamp as Linux time and
                    // converts it using PanelTimezone.
                    UEventArgs predefinedEventArgs = new UEventArgs()
                    {
                        ControllerID = ControllerID,
                        EventID = evt.Unid.ToString(),
                        EventTime = UConverter.LinuxTimeToSpecificTimezone((double)evt.HwTime.Millis, false, PanelTimezone),
                        SubControllerID = 0,
                        DeviceID = 0
                    };
                    var eventTimezone = evt.HwTimeZone;
                    #endregion

                    // Each case sets Source and EventCode and, where a device can be found,
                    // SubControllerID and DeviceID. Device IDs from decoded addresses are reported
                    // one higher: a decoded DeviceID of 0 becomes 1, and 3 becomes 4. Reader and
                    // door cases look up a child device with FirstOrDefault on LogicalParentUnid
                    // and DevUse. When no child matches, both IDs stay at their default of 0.
                    switch (evt.EvtCode)
                    {
                        case EvtCode.EvcControllerStateChange:
                            // GetTimeReq is called for every state-change event before the subtype
                            // check, so it runs even when the event itself is not raised.
                            Controller.GetTimeReq();
                            // Only the Inet controller subtype yields DO199. Any other subtype
                            // leaves EventCode empty, and the event is consumed without being
                            // raised.
                            if (evt.EvtDevRef.DevSubType == DevSubType.DstControllerInet)
                            {
                                // Only the SubControllerID part of the decoded address is used
                                // here.
                                Z9AddressUnid sCAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                                UnityPanelType uPanelType = DevModToUnityPanelType(evt.EvtDevRef.DevMod);
                                predefinedEventArgs.ControllerID = ControllerID;
                                predefinedEventArgs.SubControllerID = (uint)sCAddress.SubControllerID;
                                predefinedEventArgs.IPAddress = Address;
                                // Here DeviceID carries the panel type derived from DevMod, as its
                                // numeric enum value, not a device address.
                                predefinedEventArgs.DeviceID = (uint)uPanelType;
                                predefinedEventArgs.Source = EventSource.SubController;
                                predefinedEventArgs.EventCode = "DO199";
                            }
                            break;
                        // This case has the same shape as the state-change case, but DeviceID
                        // stays 0, the code is DO099, and GetTimeReq is not called.
                        case EvtCode.EvcControllerStateOk:
                            if (evt.EvtDevRef.DevSubType == DevSubType.DstControllerInet)
                            {
                                Z9AddressUnid sCAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                                UnityPanelType uPanelType = DevModToUnityPanelType(evt.EvtDevRef.DevMod);
                                predefinedEventArgs.ControllerID = ControllerID;
                                predefinedEventArgs.SubControllerID = (uint)sCAddress.SubControllerID;
                                predefinedEventArgs.IPAddress = Address;
                                predefinedEventArgs.DeviceID = 0;
                                predefinedEventArgs.Source = EventSource.SubController;
                                predefinedEventArgs.EventCode = "DO099";
                                // LastDevStateControllerOnline maps a sub-controller ID to a
                                // stored time. If this online event is earlier than the stored
                                // time, a copy stamped with the stored time and code SE300 is
                                // queued and raised right after DO099. For example, an event at
                                // 10:00:00 with a stored 10:00:05 gives DO099 at 10:00:00, then
                                // SE300 at 10:00:05. If the stored time is equal or earlier, or
                                // the key is missing, only DO099 is raised.
                                if (LastDevStateControllerOnline.ContainsKey(sCAddress.SubControllerID))
                                {
                                    if (predefinedEventArgs.EventTime < LastDevStateControllerOnline[sCAddress.SubControllerID])
                                    {
                                        // The copy is built from the DO099 args with the
                                        // UEventArgs copy constructor, and only its time and code
                                        // are changed here.
                                        UEventArgs predefinedEventArgs2 = new UEventArgs(predefinedEventArgs);
                                        predefinedEventArgs2.EventTime = LastDevStateControllerOnline[sCAddress.SubControllerID];
                                        predefinedEventArgs2.EventCode = "SE300";
                                        lstUEvents.Add(predefinedEventArgs2);
                                    }
                                }
                            }
                            break;
                        // The reader is found as the DucCredReader child of the event's device.
                        // Its decoded address supplies the sub-controller and the one-based device
                        // ID. If no reader is found, the event is still mapped, with both IDs left
                        // at 0.
                        case EvtCode.EvcAccessGranted:
                            var evtReaderAccessGrantedCredDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderAccessGrantedCredDev != null)
                            {
                                Z9AddressUnid z9AddressAccessGranted = DecodeZ9Id(evtReaderAccessGrantedCredDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9AddressAccessGranted.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9AddressAccessGranted.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            // Data2 gets the credential number as a decimal string only when both
                            // the reference and the number are present. Otherwise Data2 stays
                            // unset, and the expiry sub-codes below test for that.
                            if (evt.EvtCredRef != null && evt.EvtCredRef.CredNum != null)
                            {

                                predefinedEventArgs.Data2 = evt.EvtCredRef.CredNum.ToBigInteger().ToString();
                            }
                            // For Secured, SecuredWithDualAuthentication, Disabled and CardAndPin
                            // modes with a door mode actually present, the result is RO007. The
                            // break inside the if leaves the outer switch section at once, so the
                            // sub-code mapping below is skipped. The DoorModeTypeCase check
                            // matters because a oneof field that is not set reads as its default
                            // value.
                            if (evt.DoorModeType == DoorModeType.DmtSecured ||
                                evt.DoorModeType == DoorModeType.DmtSecuredWithDualAuthentication ||
                                evt.DoorModeType == DoorModeType.DmtDisabled
                                || evt.DoorModeType == DoorModeType.DmtCardAndPin)
                            {
                                if (evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None)
                                {
                                    predefinedEventArgs.EventCode = "RO007"; //INCOMPLETE PIN
                                    break;
                                }
                            }
                            #region AccessDenied
                            // Sub-codes are read only when the oneof holds one. An event without a
                            // sub-code gets RO017 and a warning, and is still raised.
                            if (evt.EvtSubCodeCase == Evt.EvtSubCodeOneofCase.EvtSubCode)
                            {
                                // Most sub-codes share one rule. If the event carries a Card or
                                // Neutral door mode, the code becomes RO020; otherwise it becomes
                                // the code specific to the sub-code. For example,
                                // EscAccessDeniedCredNotActivatedYet with DmtCard set gives RO020,
                                // and the same sub-code with no door mode gives RO003. The
                                // late-arrival-expired, service-sensor and expiry sub-codes ignore
                                // the door mode.
                                switch (evt.EvtSubCode)
                                {
                                    // This sub-code assigns no EventCode in this branch, so the
                                    // event ends with an empty code and is consumed rather than
                                    // raised.
                                    case EvtSubCode.EscAccessDeniedDoorNotInUnlockScheduleMode:
                                        break;
                                    case EvtSubCode.EscAccessDeniedDoorModeRestricted:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO005";
                                        break;
                                    case EvtSubCode.EscAccessDeniedTransactionRestricted:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO013";
                                        break;
                                    // Exit-only and entry-only denials share RO030.
                                    case EvtSubCode.EscAccessDeniedExitOnly:
                                    case EvtSubCode.EscAccessDeniedEntryOnly:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO030";
                                        break;
                                    // The inactive-credential and local/central schedule mismatch
                                    // sub-codes share RO026.
                                    case EvtSubCode.EscAccessDeniedCredInactive:
                                    case EvtSubCode.EscAccessDeniedDifferentTimeScheduleForLocalAndCentralSmartIO:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO026";
                                        break;
                                    case EvtSubCode.EscAccessDeniedCredNotActivatedYet:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO003";
                                        break;
                                    case EvtSubCode.EscAccessDeniedCredExpired:
                                    case EvtSubCode.EscAccessDeniedCredNotWithinValidityPeriod:
                                        // Without a credential number, the code is RO017 and Data2
                                        // instead holds the length of evt.Data followed by "
                                        // Bits"; a length of 26 gives "26 Bits". With a credential
                                        // number, the code is RO009 and Data2 keeps that number.
                                        if (string.IsNullOrEmpty(predefinedEventArgs.Data2))
                                        {
                                            predefinedEventArgs.EventCode = "RO017";
                                            predefinedEventArgs.Data2 = evt.Data.Length.ToString() + " Bits";
                                            break;
                                        }
                                        predefinedEventArgs.EventCode = "RO009";
                                        break;
                                    // All five dual-authorisation sub-codes map to RO040, or to
                                    // RO020 under the Card or Neutral door-mode rule.
                                    case EvtSubCode.EscAccessDeniedAbortDualAuthorisation:
                                    case EvtSubCode.EscAccessDeniedInvalidcredAuthorisedtobeapprover:
                                    case EvtSubCode.EscAccessDeniedInvalidcredNotAuthorisedtobeapprover:
                                    case EvtSubCode.EscAccessDeniedInvalidcredAuthorisedtobeinitiator:
                                    case EvtSubCode.EscAccessDeniedInvalidcredNotAuthorisedtobeinitiator:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO040";
                                        break;
                                    case EvtSubCode.EscAccessDeniedLateArrivalNotSeen:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO038";
                                        break;
                                    case EvtSubCode.EscAccessDeniedlateArrivalExpired:
                                        predefinedEventArgs.EventCode = "RO036";
                                        break;
                                    case EvtSubCode.EscAccessDeniedInvalidcredFacility:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO011";
                                        // Only an RO011 result replaces Data2, with the facility
                                        // code from the credential reference, or an empty string
                                        // when there is no reference. An RO020 result keeps the
                                        // credential number.
                                        if (predefinedEventArgs.EventCode == "RO011")
                                        {
                                            predefinedEventArgs.Data2 = evt.EvtCredRef == null ? String.Empty : evt.EvtCredRef.FacilityCode.ToString();
                                        }
                                        break;
                                    case EvtSubCode.EscAccessDeniedServiceSensorActivated:
                                        predefinedEventArgs.EventCode = "RO007";
                                        break;
                                    // A wrong PIN and a PIN timeout share RO028.
                                    case EvtSubCode.EscAccessDeniedInvalidPin:
                                    case EvtSubCode.EscAccessDeniedPinTimeout:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO028";
                                        break;
                                    // Any sub-code not listed falls back to RO017 and is logged as
                                    // a warning with the full event, so it is still raised.
                                    default:
                                        predefinedEventArgs.EventCode = "RO017";
                                        Logger.Warn("Unhandled Access Denied : {0} ", evt.ToString());
                                        break;
                                }
                            }
                            else
                            {
                                predefinedEventArgs.EventCode = "RO017";
                                Logger.Warn("Unhandled Access Denied : {0} ", evt.ToString());
                            }
                            #endregion
                            break;
                        // The reader lookup and the Data2 handling mirror the access-granted case.
                        // The sub-code table is different, and its fallback is RO001.
                        case EvtCode.EvcAccessDenied:
                            var evtReaderAccessDeniedCredDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderAccessDeniedCredDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderAccessDeniedCredDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            // Both the reference and CredNum are checked here, as in the
                            // access-granted branch.
                            if (evt.EvtCredRef != null && evt.EvtCredRef.CredNum != null)
                            {

                                predefinedEventArgs.Data2 = evt.EvtCredRef.CredNum.ToBigInteger().ToString();
                            }
                            if (evt.EvtSubCodeCase == Evt.EvtSubCodeOneofCase.EvtSubCode)
                            {
                                switch (evt.EvtSubCode)
                                {
                                    // In this case the unlock-schedule sub-code always gives
                                    // RO020, with no door-mode test.
                                    case EvtSubCode.EscAccessDeniedDoorNotInUnlockScheduleMode:
                                        predefinedEventArgs.EventCode = "RO020";
                                        break;
                                    case EvtSubCode.EscAccessDeniedNotPermittedInTimesched:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO022";
                                        break;
                                    case EvtSubCode.EscAccessDeniedNoAccessMap:
                                        predefinedEventArgs.EventCode = (evt.DoorModeType == DoorModeType.DmtCard || evt.DoorModeType == DoorModeType.DmtNeutral) && evt.DoorModeTypeCase != Evt.DoorModeTypeOneofCase.None ? "RO020" : "RO024";
                                        break;
                                    // RO001 is set only when the event carries no door mode. With
                                    // a door mode present, no code is assigned, and the event is
                                    // consumed without being raised.
                                    case EvtSubCode.EscAccessDeniedInvalidCred:
                                        if (evt.DoorModeTypeCase == Evt.DoorModeTypeOneofCase.None)
                                        {
                                            predefinedEventArgs.EventCode = "RO001";
                                        }
                                        break;
                                    // Unlisted sub-codes and events with no sub-code at all both
                                    // give RO001, without a warning.
                                    default:
                                        predefinedEventArgs.EventCode = "RO001";
                                        break;
                                }
                            }
                            else
                            {
                                predefinedEventArgs.EventCode = "RO001";
                            }

                            break;
                        // The entry, rest and sabotage cases look for a DucRex child. Unlike the
                        // reader cases, EventCode is set only inside the found branch. When no
                        // such child exists, the event is consumed without being raised.
                        case EvtCode.EvcEntryRequest:
                            var evtReaderEntryReqDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucRex);
                            predefinedEventArgs.Source = EventSource.IO;
                            if (evtReaderEntryReqDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderEntryReqDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                                predefinedEventArgs.EventCode = "IO011";
                            }

                            break;
                        // This uses the same DucRex lookup and rule as the entry request, with
                        // code IO012.
                        case EvtCode.EvcRestRequest:
                            var evtReaderRestReqDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucRex);
                            predefinedEventArgs.Source = EventSource.IO;
                            if (evtReaderRestReqDev != null)
                            {

                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderRestReqDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                                predefinedEventArgs.EventCode = "IO012";
                            }
                            break;
                        // Sabotage open and close use the same DucRex lookup and give IO009 and
                        // IO008, but only when the child is found.
                        case EvtCode.EvcReaderSabotageOpen:
                            var evtReaderReaderSabOpDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucRex);
                            predefinedEventArgs.Source = EventSource.IO;
                            if (evtReaderReaderSabOpDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderReaderSabOpDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                                predefinedEventArgs.EventCode = "IO009";
                            }
                            break;
                        case EvtCode.EvcReaderSabotageClose:
                            var evtReaderReaderSabCloseDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucRex);
                            predefinedEventArgs.Source = EventSource.IO;
                            if (evtReaderReaderSabCloseDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderReaderSabCloseDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                                predefinedEventArgs.EventCode = "IO008";
                            }
                            break;
                        // The door-mode, override, lock, unlock and no-delay schedule cases share
                        // one pattern. They look up the DucCredReader child for addressing, then
                        // set Source to Reader and a fixed RI code whether or not the child was
                        // found, so these events are always raised.
                        case EvtCode.EvcDoorModeChange:
                            var evtReaderDoorModeChangeDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderDoorModeChangeDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderDoorModeChangeDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            predefinedEventArgs.EventCode = "RI005";
                            break;
                        case EvtCode.EvcDoorModeRestore:
                            var evtReaderDoorModeRestoreDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderDoorModeRestoreDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderDoorModeRestoreDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            predefinedEventArgs.EventCode = "RI008";
                            break;
                        case EvtCode.EvcDoorOverrideActivated:
                            var evtReaderDoorOverrideActDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderDoorOverrideActDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderDoorOverrideActDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            predefinedEventArgs.EventCode = "RI007";
                            break;
                        case EvtCode.EvcDoorOverrideDeactivated:
                            var evtReaderDoorOverrideDeActDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderDoorOverrideDeActDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderDoorOverrideDeActDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            predefinedEventArgs.EventCode = "RI002";
                            break;
                        case EvtCode.EvcDoorLocked:
                            var evtReaderDoorLockedDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderDoorLockedDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderDoorLockedDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            predefinedEventArgs.EventCode = "RI001";
                            break;
                        case EvtCode.EvcDoorUnlocked:
                            var evtReaderDoorUnlockedDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderDoorUnlockedDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderDoorUnlockedDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            predefinedEventArgs.EventCode = "RI003";
                            break;
                        case EvtCode.EvcNoDelayUnlockScheduleActivated:
                            var evtReaderNoDelayUnlockScheduleActivatedDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucCredReader);
                            if (evtReaderNoDelayUnlockScheduleActivatedDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtReaderNoDelayUnlockScheduleActivatedDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.Reader;
                            predefinedEventArgs.EventCode = "RI004";
                            break;
                        #region Magnetic Sensor
                        // The DucMagSensor child of the event's device is used for addressing.
                        // Source is assigned twice in this case, and the raised event carries the
                        // later value, IO.
                        case EvtCode.EvcMagSensorChangedToActive:
                            var evtMagSensorActivateDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucMagSensor);
                            predefinedEventArgs.Source = EventSource.MOS;
                            if (evtMagSensorActivateDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtMagSensorActivateDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.IO;
                            // NoAccessMap gives IO013 and NotPermittedInTimesched gives IO014. Any
                            // other sub-code, or none, gives IO010, so every activation of this
                            // kind is raised.
                            if (evt.EvtSubCodeCase == Evt.EvtSubCodeOneofCase.EvtSubCode)
                            {
                                switch (evt.EvtSubCode)
                                {
                                    case EvtSubCode.EscAccessDeniedNoAccessMap:
                                        predefinedEventArgs.EventCode = "IO013";
                                        break;
                                    case EvtSubCode.EscAccessDeniedNotPermittedInTimesched:
                                        predefinedEventArgs.EventCode = "IO014";
                                        break;
                                    default:
                                        predefinedEventArgs.EventCode = "IO010";
                                        break;
                                }
                            }
                            else
                            {
                                predefinedEventArgs.EventCode = "IO010";
                            }
                            break;
                        // The inactive case looks up a DucAux child, not the magnetic sensor, and
                        // always raises OO006 with Source MOS.
                        case EvtCode.EvcMagSensorChangedToInactive:
                            var evtMagSensorInActivateDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucAux);
                            if (evtMagSensorInActivateDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtMagSensorInActivateDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.MOS;
                            predefinedEventArgs.EventCode = "OO006";
                            break;
                        #endregion
                        // Only controller-type devices give DO299. A comm loss reported for any
                        // other device type leaves the code empty, and the event is consumed.
                        // Source tells an Inet sub-controller apart from the main controller by
                        // DevSubType, and DeviceID stays 0.
                        case EvtCode.EvcCommLost:
                            if (evt.EvtDevRef.DevType == DevType.DtController)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evt.EvtDevRef.Unid);
                                predefinedEventArgs.Source = evt.EvtDevRef.DevSubType == DevSubType.DstControllerInet ? EventSource.SubController : EventSource.Controller;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                                predefinedEventArgs.EventCode = "DO299";
                            }
                            break;
                        case EvtCode.EvcCommRestored:
                            // Unlike comm loss, there is no device-type check here. Every
                            // comm-restored event is raised as DO298, with the sub-controller
                            // decoded from the device reference.
                            Z9AddressUnid commRestoredAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.Source = evt.EvtDevRef.DevSubType == DevSubType.DstControllerInet ? EventSource.SubController : EventSource.Controller;
                            predefinedEventArgs.SubControllerID = (uint)commRestoredAddress.SubControllerID;
                            predefinedEventArgs.EventCode = "DO298";
                            break;
                        #region IO Input
                        // The input and output cases decode the event's own device reference
                        // rather than a child device. The reported device is therefore the input
                        // or output itself, with the same one-higher device ID.
                        case EvtCode.EvcLogicalInputActivated:
                            Z9AddressUnid logicalInputActivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)logicalInputActivatedAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)logicalInputActivatedAddress.SubControllerID;
                            predefinedEventArgs.Source = EventSource.IO;
                            predefinedEventArgs.EventCode = "II001";
                            break;
                        case EvtCode.EvcLogicalInputDeactivated:
                            Z9AddressUnid logicalInputDeactivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)logicalInputDeactivatedAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)logicalInputDeactivatedAddress.SubControllerID;
                            predefinedEventArgs.Source = EventSource.IO;
                            predefinedEventArgs.EventCode = "II002";
                            break;
                        case EvtCode.EvcInputActivated:
                            Z9AddressUnid inputActivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)inputActivatedAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)inputActivatedAddress.SubControllerID;
                            predefinedEventArgs.Source = EventSource.IO;
                            predefinedEventArgs.EventCode = "IO001";
                            break;
                        case EvtCode.EvcInputDeactivated:
                            Z9AddressUnid inputDeactivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)inputDeactivatedAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)inputDeactivatedAddress.SubControllerID;
                            predefinedEventArgs.Source = EventSource.IO;
                            predefinedEventArgs.EventCode = "IO002";
                            break;
                        // Physical outputs report Source MOS, while physical and logical inputs
                        // report IO.
                        case EvtCode.EvcOutputActivated:
                            Z9AddressUnid outputActivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)outputActivatedAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)outputActivatedAddress.SubControllerID;
                            predefinedEventArgs.Source = EventSource.MOS;
                            predefinedEventArgs.EventCode = "OO001";
                            break;
                        case EvtCode.EvcOutputDeactivated:
                            Z9AddressUnid outputDeactivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)outputDeactivatedAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)outputDeactivatedAddress.SubControllerID;
                            predefinedEventArgs.Source = EventSource.MOS;
                            predefinedEventArgs.EventCode = "OO002";
                            break;
                        // Addressing and Source are filled in, but no EventCode is set, so a
                        // logical output activation is consumed and never raised.
                        case EvtCode.EvcLogicalOutputActivated:
                            Z9AddressUnid logicalOutputAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)logicalOutputAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)logicalOutputAddress.SubControllerID;
                            predefinedEventArgs.Source = EventSource.MOS;
                            break;
                        #endregion

                        #region AUX & ALARM INPUT
                        // Normal activation gives IO004, tamper activation gives IO005, and any
                        // other sub-code or a missing one gives IO999, so alarm-input activations
                        // are always raised.
                        case EvtCode.EvcAlarmInputActivated:
                            Z9AddressUnid alarmInputActivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)alarmInputActivatedAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)alarmInputActivatedAddress.SubControllerID;
                            predefinedEventArgs.Source = EventSource.IO;
                            if (evt.EvtSubCodeCase == Evt.EvtSubCodeOneofCase.EvtSubCode)
                            {
                                switch (evt.EvtSubCode)
                                {
                                    case EvtSubCode.EscInputNormalactivation:
                                        predefinedEventArgs.EventCode = "IO004";
                                        break;
                                    case EvtSubCode.EscInputTamperactivation:
                                        predefinedEventArgs.EventCode = "IO005";
                                        break;
                                    default:
                                        predefinedEventArgs.EventCode = "IO999";
                                        break;
                                }

                            }
                            else
                            {
                                predefinedEventArgs.EventCode = "IO999";
                            }

                            break;
                        // Deactivation is always IO003, with no sub-code distinction.
                        case EvtCode.EvcAlarmInputDeactivated:
                            predefinedEventArgs.Source = EventSource.IO;
                            Z9AddressUnid alarmInputDeactivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.DeviceID = (uint)alarmInputDeactivatedAddress.DeviceID + 1;
                            predefinedEventArgs.SubControllerID = (uint)alarmInputDeactivatedAddress.SubControllerID;
                            predefinedEventArgs.EventCode = "IO003";

                            break;
                        #endregion

                        #region SCC/LCT Related
                        // Aux and LCT relay activations share PO021, and only the LCT deactivation
                        // is mapped, as PO020. DeviceID stays 0, and the source and sub-controller
                        // come from the decoded device reference.
                        case EvtCode.EvcAuxRelayActivated:
                        case EvtCode.EvcLctRelayActivated:
                            Z9AddressUnid relayActivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.Source = evt.EvtDevRef.DevSubType == DevSubType.DstControllerInet ? EventSource.SubController : EventSource.Controller;
                            predefinedEventArgs.SubControllerID = (uint)relayActivatedAddress.SubControllerID;
                            predefinedEventArgs.EventCode = "PO021";
                            break;
                        case EvtCode.EvcLctRelayDeactivated:
                            Z9AddressUnid relayDeactivatedAddress = DecodeZ9Id(evt.EvtDevRef.Unid);
                            predefinedEventArgs.Source = evt.EvtDevRef.DevSubType == DevSubType.DstControllerInet ? EventSource.SubController : EventSource.Controller;
                            predefinedEventArgs.SubControllerID = (uint)relayDeactivatedAddress.SubControllerID;
                            predefinedEventArgs.EventCode = "PO020";
                            break;
                        #endregion
                        #region External (SYSEVT)
                        case EvtCode.EvcExternalEvent:
                            predefinedEventArgs.Source = EventSource.Controller;
                            // The event's external code becomes EventCode unchanged, so whether
                            // the event is raised depends only on that code being non-empty at the
                            // final check. TC001 takes DeviceID straight from the policy
                            // reference's Unid, and MC001 runs that Unid through DecodeMacroId.
                            // Other codes are logged as unhandled but are still raised with their
                            // own code.
                            predefinedEventArgs.EventCode = evt.ExternalEvtCodeId;
                            if (evt.ExternalEvtCodeIdCase == Evt.ExternalEvtCodeIdOneofCase.ExternalEvtCodeId)
                            {
                                switch (evt.ExternalEvtCodeId)
                                {
                                    case "TC001":
                                        predefinedEventArgs.DeviceID = (uint)evt.EvtPolicyRef.Unid;
                                        break;
                                    case "MC001":
                                        predefinedEventArgs.DeviceID = (uint)DecodeMacroId(evt.EvtPolicyRef.Unid);
                                        break;
                                    default:
                                        Logger.Warn("Unhandled Event : {0}", evt.ToString());
                                        break;
                                }
                            }
                            else
                            {
                                Logger.Warn("Unhandled Event : {0}", evt.ToString());
                            }

                            break;
                        // System log events get no code and are consumed without a warning.
                        case EvtCode.EvcSysLog:
                            break;
                        #endregion

                        #region Time Schedule and Macro
                        // Schedule-list events carry the schedule reference's Unid as DeviceID,
                        // cast to uint without the one-higher shift used for decoded addresses.
                        // Activation is TS002 and deactivation is TS001.
                        case EvtCode.EvcTimeScheduleListActivated:
                            predefinedEventArgs.Source = EventSource.Controller;
                            predefinedEventArgs.EventCode = "TS002";
                            predefinedEventArgs.DeviceID = (uint)evt.EvtSchedRef.Unid;
                            break;
                        case EvtCode.EvcTimeScheduleListDeactivated:
                            predefinedEventArgs.Source = EventSource.Controller;
                            predefinedEventArgs.EventCode = "TS001";
                            predefinedEventArgs.DeviceID = (uint)evt.EvtSchedRef.Unid;
                            break;
                        // Macro events are addressed through the DucAux child of the event's
                        // device and are always raised, as OO004 on activation and OO003 on
                        // deactivation.
                        case EvtCode.EvcMacroActivated:
                            var evtMacroActivatedAuxDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucAux);
                            if (evtMacroActivatedAuxDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtMacroActivatedAuxDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.MOS;
                            predefinedEventArgs.EventCode = "OO004";
                            break;
                        case EvtCode.EvcMacroDeactivated:
                            var evtMacroDeActivatedAuxDev = CurrentConfiguration.FirstOrDefault(x => x.LogicalParentUnid == evt.EvtDevRef.Unid
                                && x.DevUse == DevUse.DucAux);
                            if (evtMacroDeActivatedAuxDev != null)
                            {
                                Z9AddressUnid z9Address = DecodeZ9Id(evtMacroDeActivatedAuxDev.Unid);
                                predefinedEventArgs.DeviceID = (uint)z9Address.DeviceID + 1;
                                predefinedEventArgs.SubControllerID = (uint)z9Address.SubControllerID;
                            }
                            predefinedEventArgs.Source = EventSource.MOS;
                            predefinedEventArgs.EventCode = "OO003";
                            break;
                        #endregion
                        // Any other event code is logged as unhandled. With no code set, it
                        // reaches ConsumeEvent below.
                        default:
                            Logger.Warn("Unhandled Event : {0}", evt.ToString());

                            break;
                    }


                    #region add event to list
                    // An empty EventCode is the only signal that a case produced nothing to
                    // report. A reported event is raised first, then any queued extras in queue
                    // order, and then the queue is cleared. An unreported event is passed to
                    // ConsumeEvent by its Unid, with a log line before and after.
                    if (!string.IsNullOrEmpty(predefinedEventArgs.EventCode))
                    {
                        RaiseEvent(predefinedEventArgs);
                        foreach (var item in lstUEvents)
                        {
                            RaiseEvent(item);
                        }
                        lstUEvents.Clear();
                    }
                    else
                    {

                        Logger.Info($"Controller {ControllerID} - Skipped evt - {evt}");
                        ConsumeEvent(evt.Unid);
                        Logger.Info($"Controller {ControllerID} - Consumed Skipped evt with id {evt.Unid}");

                    }

                    #endregion
                }
                catch (Exception ex)
                {
                    // Exceptions from mapping, lookups or RaiseEvent are logged with the event
                    // text and the exception, and the loop continues. An event that fails this way
                    // is neither raised nor consumed on this path.
                    Logger.Error("Failed to process event : {0}", Logging.EvtToString(evt));
                    Logger.Error(ex);
                }
            }
            #endregion
        }
    }
}
