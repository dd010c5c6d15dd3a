/*
 * Display text for event kinds, keyed by member names that each also appear in EventTypeID, which
 * supplies the code for the same event. Only controller online and offline, access granted and
 * denied, monitor point and control point events have text here; status alarms, retrieval results
 * and heartbeats have none. The members are public static string fields rather than const, so
 * their values are read at run time and cannot be used as switch case labels.
 */
using System;

namespace SyteDex.Enums
{
    static class EventTypeDescription
    {
        #region Constants

        public static string ControllerOffline = "Controller Offline";
        public static string ControllerOnline = "Controller Online";


        #region Access Granted / Denied
        /// <summary>
        /// Suffixes after "Access Denied : " do not always echo the member name, as in
        /// AccessDeniedUserLimit giving "Use Limit" and AccessDeniedPunchLevel giving "Punch
        /// Interval".
        /// </summary>
        public static string AccessDeniedLevel = "Access Denied : Level";
        public static string AccessDeniedTime = "Access Denied : Time";
        public static string AccessDeniedLocked = "Access Denied : Locked";
        public static string AccessDeniedCard = "Access Denied : Card";
        public static string AccessDeniedFacilityCode = "Access Denied : Facility";
        public static string AccessDeniedPassback = "Access Denied : Passback";
        public static string AccessDeniedInvalid = "Access Denied : Invalid";
        public static string AccessDeniedIssueCode = "Access Denied : Issue Code";

        public static string AccessDeniedDeactivatedCard = "Access Denied : Deactivated Card";
        public static string AccessDeniedBeforeActivationDate = "Access Denied : Before Activation Date";
        public static string AccessDeniedAfterExpirationDate = "Access Denied : After Expiration Date";
        public static string AccessDenied2ndCardNotPresented = "Access Denied : 2nd Card not Presented";
       
        public static string AccessDeniedOccupancy = "Access Denied : Occupancy Limit Reached";
        public static string AccessDeniedAreaNotEnabled = "Access Denied : Area not Enabled";
        public static string AccessDeniedUserLimit = "Access Denied : Use Limit";
        public static string AccessDeniedPIN = "Access Denied : Invalid PIN";

        public static string AccessDeniedDuress = "Access Denied : Duress Code Detected";
        public static string AccessDeniedPunchLevel = "Access Denied : Punch Interval";
        public static string AccessDeniedUnauthorized = "Access Denied : Unauthorized Assets";

        public static string AccessDeniedBiometricVerificationError = "Access Denied : Biometric Verification Error";
        /// <summary>
        /// The member name keeps the spelling Acsess, matching EventTypeID, so lookups by name must
        /// use it as written.
        /// </summary>
        public static string AcsessDeniedNoBiometricRecord = "Access Denied : No Biometric Record";
        public static string AccessDeniedNoBiometricDevice = "Access Denied : No Biometric Device";

        /// <summary>
        /// Granted text either stands alone or adds a qualifier after " : ", the same format as the
        /// denied entries.
        /// </summary>
        public static string AccessGranted = "Access Granted";
        public static string AccessGrantedUnlocked = "Access Granted : Unlocked";
        public static string AccessGrantedDoorNotUsed = "Access Granted : Door Not Used";
        public static string AccessGrantedDoorUsed = "Access Granted : Door Used";
        public static string AccessGrantedDuressDoorUsed = "Access Granted : Duress (Door Used)";
        public static string AccessGrantedDuressDoorNotUsed = "Access Granted : Duress (Door Not Used)";

        public static string AccessGrantedVerificationConfirmed = "Access Granted : Verification Confirmed";
        #endregion

        #region Monitor Points
        /// <summary>
        /// Monitor point texts cover the two normal states and then five fault kinds, each fault
        /// prefixed "Monitor Point Fault- " with no space before the dash.
        /// </summary>
        public static string MonitorPointInactive = "Monitor Point InActive";
        public static string MonitorPointActive = "Monitor Point Active";

        public static string MonitorPointGrounded = "Monitor Point Fault- Grounded";
        public static string MonitorPointShorted = "Monitor Point Fault- Shorted Loop";
        public static string MonitorPointOpen = "Monitor Point Fault- Open Loop";
        public static string MonitorPointForeign = "Monitor Point Fault- Foreign Voltage";
        public static string MonitorPointOscillating = "Monitor Point Fault- Oscillating Voltage";

        public static string DoorHeldOpen = "Door Held Open";
        public static string DoorForcedOpen = "Door Forced Open";

        /// <summary>
        /// REX and the two REX door-used variants share the "Request to Exit" stem; door closed and
        /// open sit between them in the same group.
        /// </summary>
        public static string REX = "Request to Exit";
        public static string DoorClosed = "Door is Closed";
        public static string DoorOpen = "Door is Open";
        public static string REXDoorUsed = "Request to Exit (Door Used)";
        public static string REXDoorUnused = "Request to Exit (Door Not Used)";
        #endregion

        #region Control Points
        public static string ControlPointActivated = "Control Point Activated";
        public static string ControlPointDeactivated = "Control Point Deactivated";
        public static string DoorIsLocked = "Door is Locked";
        public static string DoorIsUnlocked = "Door is Unlocked";
        public static string ControlPointPulsed = "Control Point Pulse";
        /// <summary>
        /// DoorAccessed is shown as a momentary unlock, not as a door access.
        /// </summary>
        public static string DoorAccessed = "Door is Momentarily Unlocked";

        /// <summary>
        /// Deadbolt, double-lock, schedule and lockdown states form the rest of the control point
        /// texts, each with its matching OO code in EventTypeID.
        /// </summary>
        public static string DeadboltDisengaged = "Deadbolt Disengaged";
        public static string DeadboltEngaged = "Deadbolt Engaged";
        public static string DoubleLocked = "Double Locked";
        public static string DoorScheduleDisabled = "Door Schedule is Disabled";
        public static string DoorScheduleEnabled = "Door schedule is Enabled";

        public static string LockedDown = "Locked Down";
        public static string LockedOpen = "Locked Open";
        #endregion

        #endregion
    }
}
