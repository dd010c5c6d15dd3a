/*
 * Turns pipe-delimited text messages from the access control link into state updates, cached
 * credential holders and access control events for the host platform. ParseReceivedEvent is the
 * entry point: it hands every line to the configuration manager while a fetch is in progress, and
 * otherwise handles controller, door, heartbeat and card holder replies itself. Every other type
 * code goes to ParseAccessControlEvent, which resolves the credential and source item,
 * acknowledges the event and raises an ACEvent. Door state changes go through ChangeDoorState or
 * set DoorItem fields directly, then reach the host through the state manager's SetDoorState.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using SyteDex.Objects;
using SyteDex.Plugin;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Managers
{
    /// <summary>
    /// Receives raw event strings and raises them through the ACEventManager base, working only
    /// through the managers reachable from the system object.
    /// </summary>
    public class SyteDexEventManager : ACEventManager
    {
        #region Private fields

        /// <summary>
        /// Shared entry point to the configuration, state, connection, command and credential
        /// holder managers; every handler below reads or updates items through it.
        /// </summary>
        private ISystem _system;

        #endregion //Private fields

        #region Constructor
        /// <summary>
        /// Takes the concrete SyteDexSystem but stores it as ISystem, so the rest of the class sees
        /// only the interface members.
        /// </summary>
        internal SyteDexEventManager(SyteDexSystem system)
        {
            _system = system;
        }

        #endregion //Constructor

        #region Eventing Code

        /// <summary>
        /// Field 0 of the message is the type code and field 1 is a timestamp in "MMM dd, yyyy
        /// HH:mm:ss:fff" form; the meaning of later fields depends on the type. A missing field or
        /// a timestamp in another format throws, and the outer catch logs it, so nothing is
        /// dispatched for that message.
        /// </summary>
        internal void ParseReceivedEvent(string eventString)
        {
            Stopwatch sw = new Stopwatch();
            // The debug line stamps local receive time in the same format the message uses, so it
            // can be compared with the timestamp in field 1.
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "ParseReceivedEvent() - " + DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + eventString);
            sw.Start();

            try
            {
                string[] eventArr = eventString.Split('|');
                string eventType = eventArr[0];

                string uid = string.Empty;
                DateTime eventTime;
                // ParseExact with the invariant culture means month abbreviations must be English
                // and the milliseconds are separated by a colon, not a dot.
                eventTime = DateTime.ParseExact(eventArr[1], "MMM dd, yyyy HH:mm:ss:fff", CultureInfo.InvariantCulture);


                ConfigurationItem tempItem = null;

                //Check to see if config is being fetched
                if (_system.ConfigurationManager.FetchInitiated)
                {
                    _system.ConfigurationManager.ParseConfigString(eventString);
                    // Returning from inside the try also skips the performance log line at the
                    // end, so config messages produce only the debug entry.
                    return;
                }
                else
                {
                    switch (eventType)
                    {
                        case "RR101":
                        case "RR102":
                        case "RR103":

                            if (_system.ConfigurationManager.FetchInitiated)
                            {
                                _system.ConfigurationManager.ParseConfigString(eventString);
                            }

                            break;

                        case "RR001":
                        case "RR002": //Controller Status Event
                            // Controller status messages carry the controller's ID in field 2,
                            // unlike door state messages, which use field 3.
                            uid = eventArr[2];
                            _system.ConfigurationManager._configurationItems.TryGetValue(uid, out tempItem);
                            // The type test is an exact match, so a subclass of ControllerItem
                            // would not be updated here.
                            if (tempItem.GetType() == typeof(ControllerItem))
                            {
                                ControllerItem tempController = (ControllerItem)tempItem;
                                // Field 5 decides the flag: exactly "0" means disconnected and any
                                // other value, empty included, means connected.
                                tempController.Connected = (eventArr[5].Equals("0")) ? false : true;
                                // Pushes the controller's State to the host right away, after
                                // Connected has been set.
                                _system.StateManager.SetControllerState(tempController);
                            }
                            break;

                        case "RR003": //Door State Event
                            // Door state messages identify the door by field 3; an unknown ID
                            // leaves tempItem null and the message is ignored.
                            uid = eventArr[3];
                            _system.ConfigurationManager._configurationItems.TryGetValue(uid, out tempItem);
                            if (tempItem != null)
                            {
                                if (tempItem.GetType() == typeof(DoorItem))
                                {
                                    DoorItem tempDoor = (DoorItem)tempItem;
                                    // Field 5 carries a lock and contact code. "10" marks the door
                                    // open and locked but sets PhysicalState to Unknown, not Open.
                                    // Any unlisted code sets Unknown and leaves DoorOpen and
                                    // DoorLocked as they were.
                                    switch (eventArr[5])
                                    {
                                        case "10": //locked - open
                                            tempDoor.PhysicalState = Enums.DoorPhysicalState.Unknown;
                                            tempDoor.DoorOpen = true;
                                            tempDoor.DoorLocked = true;
                                            break;
                                        case "11": //unlocked - open
                                            tempDoor.PhysicalState = Enums.DoorPhysicalState.Open;
                                            tempDoor.DoorOpen = true;
                                            tempDoor.DoorLocked = false;
                                            break;
                                        case "0": //locked - closed
                                            tempDoor.PhysicalState = Enums.DoorPhysicalState.Closed;
                                            tempDoor.DoorOpen = false;
                                            tempDoor.DoorLocked = true;
                                            break;
                                        case "1": //unlocked - closed
                                            tempDoor.PhysicalState = Enums.DoorPhysicalState.Closed;
                                            tempDoor.DoorOpen = false;
                                            tempDoor.DoorLocked = false;
                                            break;
                                        default:
                                            tempDoor.PhysicalState = Enums.DoorPhysicalState.Unknown;
                                            break;
                                    }
                                    // Called for every door state message that matches a DoorItem,
                                    // even when the code was unknown, so the host also sees
                                    // Unknown states.
                                    _system.StateManager.SetDoorState(tempDoor);
                                }
                            }
                            break;
                        case "RR999"://HEARTBEAT
                            // The whole raw string is passed on, not the split fields, so the
                            // connection manager parses it by itself.
                            _system.ConnectionManager.HeartbeatReceived(eventString);
                            break;
                        //Card Holder Info - response from RR020
                        case "RR020":
                            // Layout of a card holder reply: field 2 first name, 3 last name, 4
                            // Base64 photo (may be empty), 5 the holder's ID, and any fields from
                            // 6 on are card numbers.
                            List<ACProperty> ccProperties = new List<ACProperty>();
                            string cchFirstName = eventArr[2];
                            string cchLastName = eventArr[3];
                            string encodedImage = eventArr[4];
                            string cchAssociatedUID = eventArr[5];
                            Bitmap cchImage = null;

                            ccProperties.Add(new ACProperty("First Name", cchFirstName));
                            ccProperties.Add(new ACProperty("Last Name", cchLastName));

                            // Loops once for each field after the first six. With 9 fields, i runs
                            // 0 to 2 and reads fields 6, 7 and 8 as "Card 0", "Card 1" and "Card
                            // 2". Empty fields and fields holding only a NUL character are
                            // skipped, yet the index still advances, so numbering can have gaps.
                            for (int i = 0; i < eventArr.Length - 6; i++)
                            {
                                if (!String.IsNullOrEmpty(eventArr[i + 6]) && eventArr[i + 6] != "\0")
                                {
                                    ccProperties.Add(new ACProperty("Card " + i, eventArr[i + 6]));
                                }
                            }

                            // A bad photo only costs the image: the exception is logged, and the
                            // holder is still built and cached with a null picture.
                            try
                            {
                                if (encodedImage != String.Empty)
                                {
                                    using (var ms = new MemoryStream())
                                    {
                                        var bytes = Convert.FromBase64String(encodedImage);
                                        ms.Write(bytes, 0, bytes.Length);
                                        // Wrapping the decoded image in a new Bitmap gives a copy
                                        // that does not depend on the MemoryStream, which is
                                        // disposed when the using block ends.
                                        cchImage = new Bitmap(Image.FromStream(ms));
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                Logger.Instance.LogException(e);
                            }

                           

                            // The display name joins first and last name with one space, so a
                            // missing last name leaves a trailing space.
                            ACCredentialHolder cch = new ACCredentialHolder(cchAssociatedUID, cchFirstName + " " + cchLastName, new string[] { }, cchImage, ccProperties);
                            // The holder is cached under the ID from field 5 before
                            // CredentialRetrieved is signalled, so the entry is already there when
                            // that call runs.
                            _system.CredentialHolderManager.AddCredentialCache(cchAssociatedUID, cch);
                            _system.CredentialHolderManager.CredentialRetrieved();
                            break;
                        default:
                            // Any type code not listed above, including all RO, OO and IO codes,
                            // is handled here; that method splits the raw string again rather than
                            // reusing eventArr.
                            ParseAccessControlEvent(eventString);
                            break;
                    }
                }


            }
            catch (Exception e)
            {
                Logger.Instance.LogException(e);
            }
            sw.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "ParseReceivedEvent() - " + sw.ElapsedMilliseconds);
        }

        /// <summary>
        /// Builds one ACEvent from an access, output or input message. Fields: 0 type code, 1
        /// timestamp, 2 source item ID, 4 or 5 credential value, 6 acknowledgement type, and the
        /// last field an input ID used only in log lines. Every message that parses gets an
        /// acknowledgement, but an event is raised only for type codes the switch knows.
        /// </summary>
        internal void ParseAccessControlEvent(string eventString)
        {
            Stopwatch sw = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "ParseAccessControlEvent() - " + DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + eventString);
            sw.Start();

            try
            {

                string[] eventArr = eventString.Split('|');
                string eventType = eventArr[0];

                DateTime eventTime;
                eventTime = DateTime.ParseExact(eventArr[1], "MMM dd, yyyy HH:mm:ss:fff", CultureInfo.InvariantCulture);

                // Field 5 is preferred and field 4 is the fallback: with fields 4 and 5 as "A" and
                // "" the value is "A"; with "A" and "B" it is "B". A message with fewer than six
                // fields throws here and is logged by the outer catch.
                string uid = (String.IsNullOrEmpty(eventArr[5])) ? eventArr[4] : eventArr[5];
                string source = eventArr[2];
                string externalUid = String.Empty;
                string msg = String.Empty;
                string eventHeader = String.Empty;
                // Taken from the last field whatever the length, so in a six-field message it is
                // the same as field 5.
                string inputId = eventArr[eventArr.Length - 1];
                // Messages shorter than seven fields have no acknowledgement type and SendEventAck
                // gets an empty string.
                string inputType = (eventArr.Length >= 7) ? eventArr[6] : String.Empty;
                List<string> triggeringIclList = new List<string>();
                ConfigurationItem tempItem = null;

                // Maps the raw credential value to a known holder ID. When no holder matches, the
                // lookup gives an empty string and the raw value is used instead, so the event
                // still names something.
                if (uid != String.Empty)
                {
                    externalUid = _system.CredentialHolderManager.FindCredentialHolderID(uid);
                    if (externalUid == string.Empty)
                    {
                        externalUid = uid;
                    }
                }

                // Field 2 is looked up as a configuration item; an unknown ID leaves tempItem
                // null, which ChangeDoorState and the source choice below both allow for.
                _system.ConfigurationManager._configurationItems.TryGetValue(source, out tempItem);

                // Each known code sets msg and eventHeader to the same description. Most access
                // denied and granted codes add externalUid to the triggering list, even when it is
                // empty. RO009, RO072, RO073 and all output and input codes add nothing. Codes not
                // listed leave msg empty, so no event is raised.
                switch (eventType)
                {
                    #region Access Denied Events
                    //Access Denied Events
                    case "RO003": //RO003
                        msg = Enums.EventTypeDescription.AccessDeniedLevel;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedLevel;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO005": //RO005
                        msg = Enums.EventTypeDescription.AccessDeniedTime;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedTime;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO007": //RO007
                        msg = Enums.EventTypeDescription.AccessDeniedLocked;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedLocked;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO011": //RO011
                        msg = Enums.EventTypeDescription.AccessDeniedFacilityCode;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedFacilityCode;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO013": //RO013
                        msg = Enums.EventTypeDescription.AccessDeniedPassback;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedPassback;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO015": //RO015
                        msg = Enums.EventTypeDescription.AccessDeniedIssueCode;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedIssueCode;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO017": //RO017
                        msg = Enums.EventTypeDescription.AccessDeniedInvalid;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedInvalid;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO026": //RO026
                        msg = Enums.EventTypeDescription.AccessDeniedDeactivatedCard;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedDeactivatedCard;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO028": //RO028
                        msg = Enums.EventTypeDescription.AccessDeniedBeforeActivationDate;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedBeforeActivationDate;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO030": //RO030
                        msg = Enums.EventTypeDescription.AccessDeniedAfterExpirationDate;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedAfterExpirationDate;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO032": //RO032
                        msg = Enums.EventTypeDescription.AccessDenied2ndCardNotPresented;
                        eventHeader = Enums.EventTypeDescription.AccessDenied2ndCardNotPresented;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO034": //RO034
                        msg = Enums.EventTypeDescription.AccessDeniedOccupancy;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedOccupancy;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO036": //RO036
                        msg = Enums.EventTypeDescription.AccessDeniedAreaNotEnabled;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedAreaNotEnabled;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO038": //RO038
                        msg = Enums.EventTypeDescription.AccessDeniedUserLimit;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedUserLimit;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO040": //RO040
                        msg = Enums.EventTypeDescription.AccessDeniedPIN;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedPIN;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO042": //RO042
                        msg = Enums.EventTypeDescription.AccessDeniedDuress;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedDuress;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO048": //RO048
                        msg = Enums.EventTypeDescription.AccessDeniedPunchLevel;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedPunchLevel;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO009":
                        msg = Enums.EventTypeDescription.AccessDeniedCard;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedCard;
                        break;
                    case "RO060":
                        msg = Enums.EventTypeDescription.AccessDeniedUnauthorized;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedUnauthorized;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO070":
                        msg = Enums.EventTypeDescription.AccessDeniedBiometricVerificationError;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedBiometricVerificationError;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO072":
                        msg = Enums.EventTypeDescription.AcsessDeniedNoBiometricRecord;
                        eventHeader = Enums.EventTypeDescription.AcsessDeniedNoBiometricRecord;
                        break;
                    case "RO073":
                        msg = Enums.EventTypeDescription.AccessDeniedNoBiometricDevice;
                        eventHeader = Enums.EventTypeDescription.AccessDeniedNoBiometricDevice;
                        break;
                    #endregion
                    #region Access Granted Events
                    case "RO001":
                        msg = Enums.EventTypeDescription.AccessGranted;
                        eventHeader = Enums.EventTypeDescription.AccessGranted;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO020":
                        msg = Enums.EventTypeDescription.AccessGrantedUnlocked;
                        eventHeader = Enums.EventTypeDescription.AccessGrantedUnlocked;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO022":
                        msg = Enums.EventTypeDescription.AccessGrantedDoorNotUsed;
                        eventHeader = Enums.EventTypeDescription.AccessGrantedDoorNotUsed;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO024":
                        msg = Enums.EventTypeDescription.AccessGrantedDoorUsed;
                        eventHeader = Enums.EventTypeDescription.AccessGrantedDoorUsed;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO044":
                        msg = Enums.EventTypeDescription.AccessGrantedDuressDoorUsed;
                        eventHeader = Enums.EventTypeDescription.AccessGrantedDuressDoorUsed;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO046":
                        msg = Enums.EventTypeDescription.AccessGrantedDuressDoorNotUsed;
                        eventHeader = Enums.EventTypeDescription.AccessGrantedDuressDoorNotUsed;
                        triggeringIclList.Add(externalUid);
                        break;
                    case "RO071":
                        msg = Enums.EventTypeDescription.AccessGrantedVerificationConfirmed;
                        eventHeader = Enums.EventTypeDescription.AccessGrantedVerificationConfirmed;
                        triggeringIclList.Add(externalUid);
                        break;
                    #endregion
                    #region Output Side Events
                    //Output Side Events
                    case "OO001": //OO001
                        msg = Enums.EventTypeDescription.ControlPointDeactivated;
                        eventHeader = Enums.EventTypeDescription.ControlPointDeactivated;
                        break;
                    case "OO002": //OO002
                        msg = Enums.EventTypeDescription.ControlPointActivated;
                        eventHeader = Enums.EventTypeDescription.ControlPointActivated;
                        break;
                    case "OO003": //OO003
                        msg = Enums.EventTypeDescription.DoorIsLocked;
                        eventHeader = Enums.EventTypeDescription.DoorIsLocked;
                        // Door-related output and input codes also update the cached door through
                        // ChangeDoorState before the event is built.
                        ChangeDoorState(tempItem, "OO003");
                        break;
                    case "OO004": //OO004
                        msg = Enums.EventTypeDescription.DoorIsUnlocked;
                        eventHeader = Enums.EventTypeDescription.DoorIsUnlocked;
                        ChangeDoorState(tempItem, "OO004");
                        break;
                    case "OO005": //OO005
                        msg = Enums.EventTypeDescription.ControlPointPulsed;
                        eventHeader = Enums.EventTypeDescription.ControlPointPulsed;
                        break;
                    case "OO007": //OO007
                        msg = Enums.EventTypeDescription.DeadboltDisengaged;
                        eventHeader = Enums.EventTypeDescription.DeadboltDisengaged;
                        break;
                    case "OO008": //OO008
                        msg = Enums.EventTypeDescription.DeadboltEngaged;
                        eventHeader = Enums.EventTypeDescription.DeadboltEngaged;
                        break;
                    case "OO009": //OO009
                        msg = Enums.EventTypeDescription.DoubleLocked;
                        eventHeader = Enums.EventTypeDescription.DoubleLocked;
                        break;
                    case "OO010": //OO010
                        msg = Enums.EventTypeDescription.DoorScheduleDisabled;
                        eventHeader = Enums.EventTypeDescription.DoorScheduleDisabled;
                        break;
                    case "OO011": //OO011
                        msg = Enums.EventTypeDescription.DoorScheduleEnabled;
                        eventHeader = Enums.EventTypeDescription.DoorScheduleEnabled;
                        break;
                    case "OO012": //OO012
                        msg = Enums.EventTypeDescription.LockedDown;
                        eventHeader = Enums.EventTypeDescription.LockedDown;
                        break;
                    case "OO013": //OO013
                        msg = Enums.EventTypeDescription.LockedOpen;
                        eventHeader = Enums.EventTypeDescription.LockedOpen;
                        break;
                    #endregion
                    #region Input Side Events
                    //Input Side Events
                    case "IO001": //IO001
                        msg = Enums.EventTypeDescription.MonitorPointInactive;
                        eventHeader = Enums.EventTypeDescription.MonitorPointInactive;
                        break;
                    case "IO002": //IO002
                        msg = Enums.EventTypeDescription.MonitorPointActive;
                        eventHeader = Enums.EventTypeDescription.MonitorPointActive;
                        break;
                    case "IO003": //IO003
                        msg = Enums.EventTypeDescription.MonitorPointGrounded;
                        eventHeader = Enums.EventTypeDescription.MonitorPointGrounded;
                        break;
                    case "IO004": //IO004
                        msg = Enums.EventTypeDescription.MonitorPointShorted;
                        eventHeader = Enums.EventTypeDescription.MonitorPointShorted;
                        break;
                    case "IO005": //IO005
                        msg = Enums.EventTypeDescription.MonitorPointOpen;
                        eventHeader = Enums.EventTypeDescription.MonitorPointOpen;
                        break;
                    case "IO006": //IO006
                        msg = Enums.EventTypeDescription.MonitorPointForeign;
                        eventHeader = Enums.EventTypeDescription.MonitorPointForeign;
                        break;
                    case "IO007": //IO007
                        msg = Enums.EventTypeDescription.MonitorPointOscillating;
                        eventHeader = Enums.EventTypeDescription.MonitorPointOscillating;
                        break;
                    case "IO008": //IO008
                        msg = Enums.EventTypeDescription.DoorHeldOpen;
                        eventHeader = Enums.EventTypeDescription.DoorHeldOpen;
                        ChangeDoorState(tempItem, "IO008");
                        break;
                    case "OO006": //OO006
                        msg = Enums.EventTypeDescription.DoorAccessed;
                        eventHeader = Enums.EventTypeDescription.DoorAccessed;
                        // OO006 sits among the input events but is handled by ChangeDoorState as
                        // an unlock, the same way as OO004.
                        ChangeDoorState(tempItem, "OO006");
                        break;
                    case "IO009": //IO009
                        msg = Enums.EventTypeDescription.DoorForcedOpen;
                        eventHeader = Enums.EventTypeDescription.DoorForcedOpen;
                        ChangeDoorState(tempItem, "IO009");
                        break;
                    case "IO011": //IO011
                        msg = Enums.EventTypeDescription.DoorClosed;
                        eventHeader = Enums.EventTypeDescription.DoorClosed;
                        ChangeDoorState(tempItem, "IO011");
                        break;
                    case "IO012": //IO012
                        msg = Enums.EventTypeDescription.DoorOpen;
                        eventHeader = Enums.EventTypeDescription.DoorOpen;
                        ChangeDoorState(tempItem, "IO012");
                        break;
                    case "IO010": //IO010
                        msg = Enums.EventTypeDescription.REX;
                        eventHeader = Enums.EventTypeDescription.REX;
                        break;
                    case "IO013": //IO013
                        msg = Enums.EventTypeDescription.REXDoorUsed;
                        eventHeader = Enums.EventTypeDescription.REXDoorUsed;
                        break;
                    case "IO014": //IO014
                        msg = Enums.EventTypeDescription.REXDoorUnused;
                        eventHeader = Enums.EventTypeDescription.REXDoorUnused;
                        break;
                    #endregion
                }

                // The acknowledgement goes out before the event is built and whether or not the
                // type code was recognised. If it throws, the outer catch skips raising the event.
                _system.CommandManager.SendEventAck(inputType);
                

                ACEvent acEvent;

                // When the source is an access point tied to a door, the event is reported against
                // the parent item's ID. Otherwise it is reported against the raw field 2 value,
                // even when that ID matched no configuration item.
                if (tempItem != null && tempItem.GetType() == typeof(AccessPointItem) && ((AccessPointItem)tempItem).IsRelatedToDoor)
                {
                    // A fresh GUID gives each event its own ID. The parsed time has no time zone,
                    // so ToUniversalTime treats it as local time before converting.
                    acEvent = (msg != string.Empty) ? new ACEvent(Guid.NewGuid().ToString(), eventType, ((AccessPointItem)tempItem).Parent.ID, eventTime.ToUniversalTime(), eventHeader, msg, triggeringIclList, null, null) : null;
                }
                else
                {
                    acEvent = (msg != string.Empty) ? new ACEvent(Guid.NewGuid().ToString(), eventType, eventArr[2], eventTime.ToUniversalTime(), eventHeader, msg, triggeringIclList, null, null) : null;

                }

                if (acEvent != null)
                {
                    // Inner handler so a failure while raising the event is logged at debug level
                    // with the input ID and stack trace, rather than through LogException.
                    try
                    {
                        FireEventsOccurred(new[] { acEvent });
                        Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "FireEventsOccurred() - " + DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + inputId);
                       
                    }
                    catch (Exception e)
                    {
                        Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "EventError - " + DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + inputId + "\r\n" + e.StackTrace);
                    }
                }
                
            }
            catch(Exception e)
            {
                Logger.Instance.LogException(e);
            }
            sw.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "ParseAccessControlEvent() - " + sw.ElapsedMilliseconds);
        }

        /// <summary>
        /// Finds the door behind an item and applies a state change: a DoorItem is used as it is;
        /// any other item with a Parent is resolved to a DoorItem through LookupItem. A null item,
        /// or one with no resolvable door, changes nothing.
        /// </summary>
        private void ChangeDoorState(ConfigurationItem tempItem, string doorState)
        {
            DoorItem tempDoor = null;

            if (tempItem != null && tempItem.GetType() == typeof(DoorItem))
            {
                tempDoor = (DoorItem)tempItem;
            }
            else if (tempItem != null && tempItem.Parent != null)
            {
                tempDoor = _system.ConfigurationManager.LookupItem<DoorItem>(tempItem.Parent);
            }

            if (tempDoor != null)
            {
                // Each case that matches updates only the flags it names and then pushes the
                // state. Unknown codes push nothing.
                switch (doorState)
                {
                    case "OO003": //Door is locked
                        // Lock and unlock codes set the lock flag and PhysicalState but leave
                        // DoorOpen unchanged.
                        tempDoor.PhysicalState = Enums.DoorPhysicalState.Locked;
                        tempDoor.DoorLocked = true;
                        _system.StateManager.SetDoorState(tempDoor);
                        break;
                    case "OO004":
                    case "OO006": //Door is unlocked
                        tempDoor.PhysicalState = Enums.DoorPhysicalState.Unlocked;
                        tempDoor.DoorLocked = false;
                        _system.StateManager.SetDoorState(tempDoor);
                        break;
                    case "IO008": //Door is held
                        tempDoor.PhysicalState = Enums.DoorPhysicalState.Held;
                        tempDoor.DoorOpen = true;
                        // Held and forced both mark the door open and locked; only PhysicalState
                        // tells them apart.
                        tempDoor.DoorLocked = true;
                        _system.StateManager.SetDoorState(tempDoor);
                        break;
                    case "IO009": //Door is forced
                        tempDoor.PhysicalState = Enums.DoorPhysicalState.Forced;
                        tempDoor.DoorOpen = true;
                        tempDoor.DoorLocked = true;
                        _system.StateManager.SetDoorState(tempDoor);
                        break;
                    case "IO011": //Door is closed
                        // Closed clears DoorOpen but leaves DoorLocked as it was.
                        tempDoor.PhysicalState = Enums.DoorPhysicalState.Closed;
                        tempDoor.DoorOpen = false;
                        _system.StateManager.SetDoorState(tempDoor);
                        break;
                    case "IO012": //Door is open
                        // Open sets only DoorOpen and keeps the previous PhysicalState, so a door
                        // last seen as Locked stays Locked while open.
                        tempDoor.DoorOpen = true;
                        _system.StateManager.SetDoorState(tempDoor);
                        break;
                }
            }
        }
        #endregion //EventingCode
    }
}
