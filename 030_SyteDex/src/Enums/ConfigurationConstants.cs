/*
 * Defines the access control catalogue as static fields built from the VideoOS.Platform access
 * control types: event types, command types, state types, one server type and the unit types. Each
 * definition takes an id, display text, an icon key, empty properties and a set of categories. The
 * unit types link the catalogue together by naming the state, command and event ids they support,
 * mostly as string literals. Each of those literals must equal the first argument of a definition
 * above it. The four lists at the end collect the definitions by kind.
 */
using System.Collections.Generic;
using VideoOS.Platform.AccessControl;
using VideoOS.Platform.AccessControl.Elements;
using VideoOS.Platform.AccessControl.TypeCategories;

namespace SyteDex.Enums
{
    /// <summary>
    /// Every member is a static field initializer, and C# runs these in textual order when the
    /// class is first used. Any field that reads another field must stay below it, or it reads
    /// null. This applies to serverType reading state Ids and to the four lists reading every
    /// definition. Moving serverType above the server states would throw inside the type
    /// initializer and make the whole class unusable.
    /// </summary>
    internal static class ConfigurationConstants
    {


        #region
        /// <summary>
        /// Offline carries the Warning state category, while the matching online event below has no
        /// categories. Neither panel id appears in any unit type's event list. They appear only in
        /// IS2000Events.
        /// </summary>
        internal static ACEventType ControllerOffline = new ACEventType("PO003", EventTypeDescription.ControllerOffline, ACBuiltInIconKeys.ControllerDisconnected, Properties.Empty, new[] { ACBuiltInStateTypeCategories.Warning });

        /// <summary>
        /// Categories.Empty is passed here rather than an array, so this event belongs to no
        /// category.
        /// </summary>
        internal static ACEventType ControllerOnline = new ACEventType("PO001", EventTypeDescription.ControllerOnline, ACBuiltInIconKeys.ControllerConnected, Properties.Empty, Categories.Empty);
        #endregion


        #region

        /// <summary>
        /// Every access denied event from here to AccessDeniedNoBiometricDevice carries both
        /// CredentialHolderAccessDenied and AccessRequest. Every one of these ids also appears in
        /// the event list of each door type and of the reader type. Renaming an id here without
        /// changing those literal arrays leaves the unit types pointing at an id that nothing
        /// defines.
        /// </summary>
        internal static ACEventType AccessDeniedLevel = new ACEventType("RO003", EventTypeDescription.AccessDeniedLevel, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedTime = new ACEventType("RO005", EventTypeDescription.AccessDeniedTime, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedLocked = new ACEventType("RO007", EventTypeDescription.AccessDeniedLocked, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedCard = new ACEventType("RO009", EventTypeDescription.AccessDeniedCard, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedFacilityCode = new ACEventType("RO011", EventTypeDescription.AccessDeniedFacilityCode, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedPassback = new ACEventType("RO013", EventTypeDescription.AccessDeniedPassback, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedIssueCode = new ACEventType("RO015", EventTypeDescription.AccessDeniedIssueCode, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedInvalid = new ACEventType("RO017", EventTypeDescription.AccessDeniedInvalid, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        /// <summary>
        /// The ids skip from RO017 to RO026 here. The door and reader event lists name RO026
        /// through RO032 before RO017, so those arrays do not follow the order of these fields.
        /// </summary>
        internal static ACEventType AccessDeniedDeactivatedCard = new ACEventType("RO026", EventTypeDescription.AccessDeniedDeactivatedCard, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedBeforeActivationDate = new ACEventType("RO028", EventTypeDescription.AccessDeniedBeforeActivationDate, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedAfterExpirationDate = new ACEventType("RO030", EventTypeDescription.AccessDeniedAfterExpirationDate, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDenied2ndCardNotPresented = new ACEventType("RO032", EventTypeDescription.AccessDenied2ndCardNotPresented, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedOccupancy = new ACEventType("RO034", EventTypeDescription.AccessDeniedOccupancy, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedAreaNotEnabled = new ACEventType("RO036", EventTypeDescription.AccessDeniedAreaNotEnabled, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedUserLimit = new ACEventType("RO038", EventTypeDescription.AccessDeniedUserLimit, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedPIN = new ACEventType("RO040", EventTypeDescription.AccessDeniedPIN, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedDuress = new ACEventType("RO042", EventTypeDescription.AccessDeniedDuress, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedPunchLevel = new ACEventType("RO048", EventTypeDescription.AccessDeniedPunchLevel, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedUnauthorized = new ACEventType("RO060", EventTypeDescription.AccessDeniedUnauthorized, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedBiometricVerificationError = new ACEventType("RO070", EventTypeDescription.AccessDeniedBiometricVerificationError, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        /// <summary>
        /// The field and the EventTypeDescription member it reads share this spelling. IS2000Events
        /// refers to the field by this exact name, so a rename must change all three places.
        /// </summary>
        internal static ACEventType AcsessDeniedNoBiometricRecord = new ACEventType("RO072", EventTypeDescription.AcsessDeniedNoBiometricRecord, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType AccessDeniedNoBiometricDevice = new ACEventType("RO073", EventTypeDescription.AccessDeniedNoBiometricDevice, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessDenied, ACBuiltInEventTypeCategories.AccessRequest });
        #endregion


        #region
        /// <summary>
        /// Access granted events carry only CredentialHolderAccessGranted. Unlike the denied events
        /// above, they do not also carry AccessRequest.
        /// </summary>
        internal static ACEventType AccessGranted = new ACEventType("RO001", EventTypeDescription.AccessGranted, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessGranted });

        internal static ACEventType AccessGrantedUnlocked = new ACEventType("RO020", EventTypeDescription.AccessGrantedUnlocked, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessGranted });

        internal static ACEventType AccessGrantedDoorNotUsed = new ACEventType("RO022", EventTypeDescription.AccessGrantedDoorNotUsed, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessGranted });

        internal static ACEventType AccessGrantedDoorUsed = new ACEventType("RO024", EventTypeDescription.AccessGrantedDoorUsed, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessGranted });

        internal static ACEventType AccessGrantedDuressDoorUsed = new ACEventType("RO044", EventTypeDescription.AccessGrantedDuressDoorUsed, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessGranted });

        internal static ACEventType AccessGrantedDuressDoorNotUsed = new ACEventType("RO046", EventTypeDescription.AccessGrantedDuressDoorNotUsed, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessGranted });

        internal static ACEventType AccessGrantedVerificationConfirmed = new ACEventType("RO071", EventTypeDescription.AccessGrantedVerificationConfirmed, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.CredentialHolderAccessGranted });


        #endregion

        #region
        /// <summary>
        /// The seven monitor point events from IO001 to IO007 have no categories. They appear only
        /// in the input, doorInput and programmable unit types, not in the door or reader lists.
        /// </summary>
        internal static ACEventType MonitorPointInactive = new ACEventType("IO001", EventTypeDescription.MonitorPointInactive, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType MonitorPointActive = new ACEventType("IO002", EventTypeDescription.MonitorPointActive, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType MonitorPointGrounded = new ACEventType("IO003", EventTypeDescription.MonitorPointGrounded, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType MonitorPointShorted = new ACEventType("IO004", EventTypeDescription.MonitorPointShorted, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType MonitorPointOpen = new ACEventType("IO005", EventTypeDescription.MonitorPointOpen, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType MonitorPointForeign = new ACEventType("IO006", EventTypeDescription.MonitorPointForeign, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType MonitorPointOscillating = new ACEventType("IO007", EventTypeDescription.MonitorPointOscillating, "Missing", Properties.Empty, Categories.Empty);

        /// <summary>
        /// Held open and forced open are the only input events that use a built-in icon and the
        /// Alarm category. They share the DoorOpenLocked icon with the DoorStateForced and
        /// DoorStateHeld states further down.
        /// </summary>
        internal static ACEventType DoorHeldOpen = new ACEventType("IO008", EventTypeDescription.DoorHeldOpen, ACBuiltInIconKeys.DoorOpenLocked, Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen, ACBuiltInEventTypeCategories.Alarm });

        internal static ACEventType DoorForcedOpen = new ACEventType("IO009", EventTypeDescription.DoorForcedOpen, ACBuiltInIconKeys.DoorOpenLocked, Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen, ACBuiltInEventTypeCategories.Alarm });

        /// <summary>
        /// REX and the two REX door events that follow are all tagged AccessRequest. This is the
        /// category the access denied events also carry.
        /// </summary>
        internal static ACEventType REX = new ACEventType("IO010", EventTypeDescription.REX, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.AccessRequest });

        /// <summary>
        /// DoorClosed and DoorOpen carry the closed and open door state categories respectively.
        /// These are the same categories used by the DoorStateClosed and DoorStateOpen state types.
        /// </summary>
        internal static ACEventType DoorClosed = new ACEventType("IO011", EventTypeDescription.DoorClosed, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateClosed });

        internal static ACEventType DoorOpen = new ACEventType("IO012", EventTypeDescription.DoorOpen, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACEventType RexDoorUsed = new ACEventType("IO013", EventTypeDescription.REXDoorUsed, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.AccessRequest });

        internal static ACEventType RexDoorUnused = new ACEventType("IO014", EventTypeDescription.REXDoorUnused, "Missing", Properties.Empty, new[] { ACBuiltInEventTypeCategories.AccessRequest });
        #endregion

        #region
        /// <summary>
        /// The first five control point events, OO001 to OO005, carry no categories. Of these, the
        /// door and reader lists include only OO001 and OO002, and the door lists add OO003 and
        /// OO004.
        /// </summary>
        internal static ACEventType ControlPointDeactivated = new ACEventType("OO001", EventTypeDescription.ControlPointDeactivated, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType ControlPointActivated = new ACEventType("OO002", EventTypeDescription.ControlPointActivated, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType DoorIsLocked = new ACEventType("OO003", EventTypeDescription.DoorIsLocked, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType DoorIsUnlocked = new ACEventType("OO004", EventTypeDescription.DoorIsUnlocked, "Missing", Properties.Empty, Categories.Empty);

        internal static ACEventType ControlPointPulsed = new ACEventType("OO005", EventTypeDescription.ControlPointPulsed, "Missing", Properties.Empty, Categories.Empty);

        /// <summary>
        /// From DoorAccessed through LockedOpen, each output event passes the DoorStateOpen state
        /// category. Of these, only OO006 is listed by the door and reader unit types.
        /// </summary>
        internal static ACEventType DoorAccessed = new ACEventType("OO006", EventTypeDescription.DoorAccessed, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACEventType DeadboltDisengaged = new ACEventType("OO008", EventTypeDescription.DeadboltEngaged, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACEventType DeadboltEngaged = new ACEventType("OO007", EventTypeDescription.DeadboltDisengaged, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACEventType DoubleLocked = new ACEventType("OO009", EventTypeDescription.DoubleLocked, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACEventType DoorScheduleDisabled = new ACEventType("OO010", EventTypeDescription.DoorScheduleDisabled, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACEventType DoorScheduleEnabled = new ACEventType("OO011", EventTypeDescription.DoorScheduleEnabled, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACEventType LockedDown = new ACEventType("OO012", EventTypeDescription.LockedDown, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACEventType LockedOpen = new ACEventType("OO013", EventTypeDescription.LockedOpen, "Missing", Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        #endregion

        #region
        /// <summary>
        /// The first argument is the command id that unit types list by literal string. For
        /// example, the door types name "DisableReader", which resolves to this field. The second
        /// argument is the display text.
        /// </summary>
        internal static ACCommandType ReaderDisabled = new ACCommandType("DisableReader", "Disable Reader", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);

        internal static ACCommandType ReaderCardOnly = new ACCommandType("CardOnly", "Card Only", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);

        internal static ACCommandType ReaderPINOnly = new ACCommandType("PINOnly", "PIN Only", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);

        internal static ACCommandType ReaderCardOrPin = new ACCommandType("CardOrPIN", "Card or PIN", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);

        internal static ACCommandType ReaderCardAndPin = new ACCommandType("CardAndPIN", "Card and PIN", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);

        /// <summary>
        /// MomentaryUnlock, UnlockDoor and LockDoor are the only commands listed by every door
        /// type, including the one whose command list leaves out the reader mode commands.
        /// </summary>
        internal static ACCommandType MomentaryUnlock = new ACCommandType("MomentaryUnlock", "Momentary Unlock", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);

        internal static ACCommandType UnlockDoor = new ACCommandType("UnlockDoor", "Unlock Door", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);

        internal static ACCommandType LockDoor = new ACCommandType("LockDoor", "Lock Door", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);
        #endregion

        #region 
        /// <summary>
        /// The two panic mode commands are listed by one door type only. It lists "PanicModeOff"
        /// before "PanicModeOn", the same order used in Commands.
        /// </summary>
        internal static ACCommandType PanicModeOn = new ACCommandType("PanicModeOn", "Panic Mode : On", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);
        internal static ACCommandType PanicModeOff = new ACCommandType("PanicModeOff", "Panic Mode : Off", ACBuiltInIconKeys.Command, Properties.Empty, Categories.Empty);
        #endregion



        #region
        /// <summary>
        /// The five server states are referenced by their Id property from serverType rather than
        /// by literal strings. Renaming one of these ids therefore does not break serverType, but
        /// the fields must still be initialized before serverType.
        /// </summary>
        internal static ACStateType StateServerConnecting = new ACStateType("ServerConnecting", "Server Connecting", ACBuiltInIconKeys.ServerDisconnected, Properties.Empty, new[] { ACBuiltInStateTypeCategories.ServerStatusConnectionConnected });

        internal static ACStateType StateServerConnected = new ACStateType("ServerConnected", "Server Connected", ACBuiltInIconKeys.ServerConnected, Properties.Empty, new[] { ACBuiltInStateTypeCategories.ServerStatusConnectionConnected });

        /// <summary>
        /// Disconnecting is the only server state that adds the Warning category on top of
        /// ServerStatusConnectionNotConnected.
        /// </summary>
        internal static ACStateType StateServerDisconnecting = new ACStateType("ServerDisconnecting", "Server Disconnecting", ACBuiltInIconKeys.ServerDisconnected, Properties.Empty, new[] { ACBuiltInStateTypeCategories.ServerStatusConnectionNotConnected, ACBuiltInStateTypeCategories.Warning });

        internal static ACStateType StateServerDisconnected = new ACStateType("ServerDisconnected", "Server Disconnected", ACBuiltInIconKeys.ServerDisconnected, Properties.Empty, new[] { ACBuiltInStateTypeCategories.ServerStatusConnectionNotConnected });

        internal static ACStateType StateServerReconnecting = new ACStateType("ServerReconnecting", "Server Reconnecting", ACBuiltInIconKeys.ServerDisconnected, Properties.Empty, new[] { ACBuiltInStateTypeCategories.ServerStatusConnectionNotConnected });

        #endregion

        #region
        /// <summary>
        /// Both controller states pass null for categories, while every other definition passes
        /// Categories.Empty or an array. Their ids are referenced as literals by controller and
        /// subController.
        /// </summary>
        internal static ACStateType ControllerConnected = new ACStateType("ControllerConnected", "Connected", ACBuiltInIconKeys.ControllerConnected, Properties.Empty, null);

        internal static ACStateType ControllerDisconnected = new ACStateType("ControllerDisconnected", "Disconnected", ACBuiltInIconKeys.ControllerDisconnected, Properties.Empty, null);

        /// <summary>
        /// Door physical states take their display text from DoorPhysicalStateDescription rather
        /// than EventTypeDescription. Their ids are the first six literals in each door type's
        /// state list.
        /// </summary>
        internal static ACStateType DoorStateOpen = new ACStateType("DoorStateOpen", DoorPhysicalStateDescription.Open, ACBuiltInIconKeys.DoorOpen, Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACStateType DoorStateClosed = new ACStateType("DoorStateClosed", DoorPhysicalStateDescription.Closed, ACBuiltInIconKeys.DoorClosed, Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateClosed });

        /// <summary>
        /// Forced and held both combine Warning with DoorStateOpen and use the DoorOpenLocked icon.
        /// Only their ids and display text tell them apart.
        /// </summary>
        internal static ACStateType DoorStateForced = new ACStateType("DoorStateForced", DoorPhysicalStateDescription.Forced, ACBuiltInIconKeys.DoorOpenLocked, Properties.Empty, new[] { ACBuiltInStateTypeCategories.Warning, ACBuiltInStateTypeCategories.DoorStateOpen });

        internal static ACStateType DoorStateHeld = new ACStateType("DoorStateHeld", DoorPhysicalStateDescription.Held, ACBuiltInIconKeys.DoorOpenLocked, Properties.Empty, new[] { ACBuiltInStateTypeCategories.Warning, ACBuiltInStateTypeCategories.DoorStateOpen });

        /// <summary>
        /// The locked state uses the DoorStateLocked category and the unlocked state uses the
        /// DoorStateUnlocked category. They also differ in id and icon.
        /// </summary>
        internal static ACStateType LockStateLocked = new ACStateType("LockStateLocked", DoorPhysicalStateDescription.DoorLocked, ACBuiltInIconKeys.DoorClosedLocked, Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateLocked });

        internal static ACStateType LockStateUnlocked = new ACStateType("LockStateUnlocked", DoorPhysicalStateDescription.DoorUnlocked, ACBuiltInIconKeys.DoorClosedUnlocked, Properties.Empty, new[] { ACBuiltInStateTypeCategories.DoorStateUnlocked });
        #endregion

        #region
        /// <summary>
        /// The state ids here are read through the Id property of the server state fields. This is
        /// why the server states must be declared above. The ids are listed in a different order
        /// from the fields.
        /// </summary>
        internal static ACServerType serverType = new ACServerType(
                "Server",
                "Jalbelix Corporation Access Control System",
                ACBuiltInIconKeys.Server,
                Properties.Empty,
                Categories.Empty,
                new[] { StateServerConnected.Id, StateServerConnecting.Id, StateServerDisconnecting.Id, StateServerDisconnected.Id, StateServerReconnecting.Id });

        /// <summary>
        /// This uses the six argument constructor: id, display text, icon, properties, categories
        /// and state ids. So no command or event ids are given for the controller. The state ids
        /// are literal copies of the ids of ControllerConnected and ControllerDisconnected.
        /// </summary>
        internal static ACUnitType controller = new ACUnitType(
            "Controller",
            "Controller",
            ACBuiltInIconKeys.Controller,
            Properties.Empty,
            Categories.Empty,
            new[] { "ControllerConnected", "ControllerDisconnected" });

        /// <summary>
        /// This has the same icon, categories and state ids as controller; only the id and display
        /// text differ.
        /// </summary>
        internal static ACUnitType subController = new ACUnitType(
           "SubController",
           "Sub Controller",
           ACBuiltInIconKeys.Controller,
           Properties.Empty,
           Categories.Empty,
           new[] { "ControllerConnected", "ControllerDisconnected" });

        /// <summary>
        /// This is the base door definition. It supports the six door and lock states, the eight
        /// non-panic commands and an event list. That list is made of every access denied and
        /// access granted event, IO008 to IO014, and OO001 to OO004 plus OO006. For example,
        /// "IO009" resolves to DoorForcedOpen and "OO006" to DoorAccessed. An id typed here that
        /// matches no definition above is not caught by the compiler.
        /// </summary>
        internal static ACUnitType door = new ACUnitType(
            "Door",
            "Door",
            ACBuiltInIconKeys.Door,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.Door },
            new[] { "DoorStateOpen", "DoorStateClosed", "DoorStateHeld", "DoorStateForced", "LockStateLocked", "LockStateUnlocked" },
            new[] { "DisableReader", "CardOnly", "PINOnly", "CardOrPIN", "CardAndPIN", "MomentaryUnlock", "UnlockDoor", "LockDoor" },
            new[] { "IO008", "IO009", "IO010", "IO011", "IO012", "OO006", "IO013", "IO014", "RO003", "RO005", "RO007", "RO009", "RO011", "RO013", "RO015", "RO026", "RO028", "RO030", "RO032", "RO017", "RO034", "RO036", "RO038", "RO040", "RO042", "RO048", "RO060", "RO070", "RO072", "RO073", "RO001", "RO020", "RO022", "RO024", "RO044", "RO046", "RO071", "OO003", "OO004", "OO002", "OO001" });

        /// <summary>
        /// This has the same display text, icon, categories and state, command and event lists as
        /// door; only the type id differs. Changes to the door lists need repeating in each such
        /// copy.
        /// </summary>
        internal static ACUnitType axisDoor = new ACUnitType(
            "Axis Door",
            "Door",
            ACBuiltInIconKeys.Door,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.Door },
            new[] { "DoorStateOpen", "DoorStateClosed", "DoorStateHeld", "DoorStateForced", "LockStateLocked", "LockStateUnlocked" },
            new[] { "DisableReader", "CardOnly", "PINOnly", "CardOrPIN", "CardAndPIN", "MomentaryUnlock", "UnlockDoor", "LockDoor" },
             new[] { "IO008", "IO009", "IO010", "IO011", "IO012", "OO006", "IO013", "IO014", "RO003", "RO005", "RO007", "RO009", "RO011", "RO013", "RO015", "RO026", "RO028", "RO030", "RO032", "RO017", "RO034", "RO036", "RO038", "RO040", "RO042", "RO048", "RO060", "RO070", "RO072", "RO073", "RO001", "RO020", "RO022", "RO024", "RO044", "RO046", "RO071", "OO003", "OO004", "OO002", "OO001" });

        /// <summary>
        /// This is another copy of door's lists under a different type id, shown with the same
        /// "Door" display text.
        /// </summary>
        internal static ACUnitType dorveviaDoor = new ACUnitType(
            "Dorvevia Door",
            "Door",
            ACBuiltInIconKeys.Door,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.Door },
            new[] { "DoorStateOpen", "DoorStateClosed", "DoorStateHeld", "DoorStateForced", "LockStateLocked", "LockStateUnlocked" },
            new[] { "DisableReader", "CardOnly", "PINOnly", "CardOrPIN", "CardAndPIN", "MomentaryUnlock", "UnlockDoor", "LockDoor" },
             new[] { "IO008", "IO009", "IO010", "IO011", "IO012", "OO006", "IO013", "IO014", "RO003", "RO005", "RO007", "RO009", "RO011", "RO013", "RO015", "RO026", "RO028", "RO030", "RO032", "RO017", "RO034", "RO036", "RO038", "RO040", "RO042", "RO048", "RO060", "RO070", "RO072", "RO073", "RO001", "RO020", "RO022", "RO024", "RO044", "RO046", "RO071", "OO003", "OO004", "OO002", "OO001" });

        /// <summary>
        /// This has the same lists and "Door" display text as door. Its type id is distinct from
        /// the field name.
        /// </summary>
        internal static ACUnitType vertxDoor = new ACUnitType(
            "HID Door",
            "Door",
            ACBuiltInIconKeys.Door,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.Door },
            new[] { "DoorStateOpen", "DoorStateClosed", "DoorStateHeld", "DoorStateForced", "LockStateLocked", "LockStateUnlocked" },
            new[] { "DisableReader", "CardOnly", "PINOnly", "CardOrPIN", "CardAndPIN", "MomentaryUnlock", "UnlockDoor", "LockDoor" },
             new[] { "IO008", "IO009", "IO010", "IO011", "IO012", "OO006", "IO013", "IO014", "RO003", "RO005", "RO007", "RO009", "RO011", "RO013", "RO015", "RO026", "RO028", "RO030", "RO032", "RO017", "RO034", "RO036", "RO038", "RO040", "RO042", "RO048", "RO060", "RO070", "RO072", "RO073", "RO001", "RO020", "RO022", "RO024", "RO044", "RO046", "RO071", "OO003", "OO004", "OO002", "OO001" });

        /// <summary>
        /// This has the same lists and "Door" display text as door. Its type id is distinct from
        /// the field name.
        /// </summary>
        internal static ACUnitType z9Door = new ACUnitType(
            "Azure Door",
            "Door",
            ACBuiltInIconKeys.Door,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.Door },
            new[] { "DoorStateOpen", "DoorStateClosed", "DoorStateHeld", "DoorStateForced", "LockStateLocked", "LockStateUnlocked" },
            new[] { "DisableReader", "CardOnly", "PINOnly", "CardOrPIN", "CardAndPIN", "MomentaryUnlock", "UnlockDoor", "LockDoor" },
           new[] { "IO008", "IO009", "IO010", "IO011", "IO012", "OO006", "IO013", "IO014", "RO003", "RO005", "RO007", "RO009", "RO011", "RO013", "RO015", "RO026", "RO028", "RO030", "RO032", "RO017", "RO034", "RO036", "RO038", "RO040", "RO042", "RO048", "RO060", "RO070", "RO072", "RO073", "RO001", "RO020", "RO022", "RO024", "RO044", "RO046", "RO071", "OO003", "OO004", "OO002", "OO001" });

        /// <summary>
        /// This door type has its own display text and a different command set. It offers
        /// UnlockDoor, LockDoor, MomentaryUnlock and the two panic mode commands, but none of the
        /// reader mode commands. Its states and events match door.
        /// </summary>
        internal static ACUnitType assaDoor = new ACUnitType(
            "Assa Door",
            "Assa Door",
            ACBuiltInIconKeys.Door,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.Door },
            new[] { "DoorStateOpen", "DoorStateClosed", "DoorStateHeld", "DoorStateForced", "LockStateLocked", "LockStateUnlocked" },
            new[] { "UnlockDoor", "LockDoor", "MomentaryUnlock", "PanicModeOff", "PanicModeOn" },
             new[] { "IO008", "IO009", "IO010", "IO011", "IO012", "OO006", "IO013", "IO014", "RO003", "RO005", "RO007", "RO009", "RO011", "RO013", "RO015", "RO026", "RO028", "RO030", "RO032", "RO017", "RO034", "RO036", "RO038", "RO040", "RO042", "RO048", "RO060", "RO070", "RO072", "RO073", "RO001", "RO020", "RO022", "RO024", "RO044", "RO046", "RO071", "OO003", "OO004", "OO002", "OO001" });

        /// <summary>
        /// A reader supports no states and no commands, so empty arrays are passed. Its event list
        /// is door's list without OO003 and OO004. It uses the AccessPoint category and icon.
        /// </summary>
        internal static ACUnitType reader = new ACUnitType(
            "Reader",
            "Reader",
            ACBuiltInIconKeys.AccessPoint,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.AccessPoint },
            new string[] { },
            new string[] { },
            new[] { "IO008", "IO009", "IO010", "IO011", "IO012", "OO006", "IO013", "IO014", "RO003", "RO005", "RO007", "RO009", "RO011", "RO013", "RO015", "RO026", "RO028", "RO030", "RO032", "RO017", "RO034", "RO036", "RO038", "RO040", "RO042", "RO048", "RO060", "RO070", "RO072", "RO073", "RO001", "RO020", "RO022", "RO024", "RO044", "RO046", "RO071", "OO002", "OO001" });

        /// <summary>
        /// This has the same type id "Output", display text and event list as output below. It
        /// differs only in carrying the AccessPoint unit category.
        /// </summary>
        internal static ACUnitType doorOutput = new ACUnitType(
            "Output",
            "Output",
            ACBuiltInIconKeys.AccessPoint,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.AccessPoint },
            new string[] { },
            new string[] { },
            new[] { "OO001", "OO002", "OO003", "OO004", "OO005", "OO006", "OO007", "OO008", "OO009", "OO010", "OO011", "OO012", "OO013" });

        /// <summary>
        /// This has the same type id "Input" and event list as input below. It differs only in
        /// carrying the AccessPoint unit category.
        /// </summary>
        internal static ACUnitType doorInput = new ACUnitType(
            "Input",
            "Input",
            ACBuiltInIconKeys.AccessPoint,
            Properties.Empty,
            new[] { ACBuiltInUnitTypeCategories.AccessPoint },
            new string[] { },
            new string[] { },
            new[] { "IO001", "IO002", "IO003", "IO004", "IO005", "IO006", "IO007", "IO008", "IO009", "IO010", "IO011", "IO012", "IO013", "IO014" });

        /// <summary>
        /// This lists every input event, IO001 to IO014, including the door and REX events that the
        /// door types also list. It has no categories, states or commands.
        /// </summary>
        internal static ACUnitType input = new ACUnitType(
            "Input",
            "Input",
            ACBuiltInIconKeys.AccessPoint,
            Properties.Empty,
            Categories.Empty,
             new string[] { },
            new string[] { },
            new[] { "IO001", "IO002", "IO003", "IO004", "IO005", "IO006", "IO007", "IO008", "IO009", "IO010", "IO011", "IO012", "IO013", "IO014" });

        /// <summary>
        /// This lists every output event, OO001 to OO013. It has no categories, states or commands.
        /// </summary>
        internal static ACUnitType output = new ACUnitType(
            "Output",
            "Output",
            ACBuiltInIconKeys.AccessPoint,
            Properties.Empty,
            Categories.Empty,
            new string[] { },
            new string[] { },
            new[] { "OO001", "OO002", "OO003", "OO004", "OO005", "OO006", "OO007", "OO008", "OO009", "OO010", "OO011", "OO012", "OO013" });

        /// <summary>
        /// Its event list is the union of output's and input's, with the OO ids first and then the
        /// IO ids, for 27 ids in all.
        /// </summary>
        internal static ACUnitType programmable = new ACUnitType(
            "Programmable",
            "Programmable",
            ACBuiltInIconKeys.AccessPoint,
            Properties.Empty,
            Categories.Empty,
        new string[] { },
            new string[] { },
            new[] { "OO001", "OO002", "OO003", "OO004", "OO005", "OO006", "OO007", "OO008", "OO009", "OO010", "OO011", "OO012", "OO013", "IO001", "IO002", "IO003", "IO004", "IO005", "IO006", "IO007", "IO008", "IO009", "IO010", "IO011", "IO012", "IO013", "IO014" });
        #endregion


        #region
        /// <summary>
        /// This holds every event type defined above exactly once, 58 in all, grouped as in the
        /// field declarations. The #region lines inside the initializer are preprocessor markers
        /// and add no entries. A new event field must be added here as well as to the relevant unit
        /// type event lists.
        /// </summary>
        internal static List<ACEventType> IS2000Events = new List<ACEventType>
        {
            #region   Panel Events
              ControllerOnline,
              ControllerOffline ,
            #endregion 

            #region   Access Denied Events
              AccessDeniedLevel,
              AccessDeniedTime,
              AccessDeniedLocked,
              AccessDeniedCard,
              AccessDeniedFacilityCode,
              AccessDeniedPassback,
              AccessDeniedIssueCode,
              AccessDeniedInvalid,
              AccessDeniedDeactivatedCard ,
              AccessDeniedBeforeActivationDate ,
              AccessDeniedAfterExpirationDate ,
              AccessDenied2ndCardNotPresented,
              AccessDeniedOccupancy,
              AccessDeniedAreaNotEnabled ,
              AccessDeniedUserLimit ,  
              AccessDeniedPIN,
              AccessDeniedDuress,
              AccessDeniedPunchLevel ,
              AccessDeniedUnauthorized ,
              AccessDeniedBiometricVerificationError ,
              AcsessDeniedNoBiometricRecord,
              AccessDeniedNoBiometricDevice,
            #endregion 

            #region  Access Granted Events
              AccessGranted ,
              AccessGrantedUnlocked ,
              AccessGrantedDoorNotUsed ,
              AccessGrantedDoorUsed ,
              AccessGrantedDuressDoorUsed ,
              AccessGrantedDuressDoorNotUsed,
              AccessGrantedVerificationConfirmed,
            #endregion
   
            #region Monitor Point Events
             MonitorPointInactive,
             MonitorPointActive ,
             MonitorPointGrounded ,
             MonitorPointShorted ,
             MonitorPointOpen ,
             MonitorPointForeign ,
             MonitorPointOscillating ,
             DoorHeldOpen ,
             DoorForcedOpen ,
             REX,
             DoorClosed ,
             DoorOpen ,
             RexDoorUsed ,
             RexDoorUnused ,
            #endregion 

            #region   Control Poin tEvents
             ControlPointDeactivated,
             ControlPointActivated,
             DoorIsLocked,
             DoorIsUnlocked,
             ControlPointPulsed,
             DoorAccessed,
             DeadboltDisengaged,
             DeadboltEngaged,
             DoubleLocked,
             DoorScheduleDisabled,
             DoorScheduleEnabled,
             LockedDown,
             LockedOpen,
            #endregion

        };
        /// <summary>
        /// This holds all 13 state types, including the two controller states that the unit types
        /// reach only through literal ids.
        /// </summary>
        internal static List<ACStateType> States = new List<ACStateType>
        {
            StateServerConnecting,
            StateServerConnected,
            StateServerDisconnected,
            StateServerDisconnecting,
            StateServerReconnecting,
            ControllerConnected,
            ControllerDisconnected,
            DoorStateOpen,
            DoorStateClosed,
            DoorStateForced,
            DoorStateHeld,
            LockStateLocked,
            LockStateUnlocked             
        };
        /// <summary>
        /// This holds all ten command types. The order differs from the declarations only in that
        /// PanicModeOff comes before PanicModeOn.
        /// </summary>
        internal static List<ACCommandType> Commands = new List<ACCommandType>
        {
            ReaderDisabled,
            ReaderCardOnly,
            ReaderPINOnly,
            ReaderCardOrPin,
            ReaderCardAndPin,
            MomentaryUnlock,
            UnlockDoor,
            LockDoor,
            PanicModeOff,
            PanicModeOn
        };
        /// <summary>
        /// This holds the 12 unit types, with input and output rather than doorInput and
        /// doorOutput. So exactly one unit type with the id "Input" and one with "Output" is in
        /// this list. serverType is an ACServerType and is not part of it.
        /// </summary>
        internal static List<ACUnitType> Hardware = new List<ACUnitType>
        {
            controller,
            subController,
            door,
            axisDoor,
            dorveviaDoor,
            vertxDoor,
            z9Door,
            assaDoor,
            reader,
            input,
            output,
            programmable
        };
        #endregion 
    }
}
