/*
 * Maps each event kind to a five-character code: a two-letter group prefix followed by three
 * digits. PO codes are controller status, RO access granted or denied, RR retrieval results and
 * heartbeats, IO monitor points and OO control points. All codes are distinct const strings, so
 * they can serve as case labels in one switch over an incoming code. Members sharing a name with
 * EventTypeDescription give the code for that event's display text.
 */
namespace SyteDex.Enums
{
    internal static class EventTypeID
    {
        #region Constants

        #region Status events  

        /// <summary>
        /// PO001 to PO005 run in sequence; the later status codes come in pairs within each ten,
        /// ending in 0 for restored and 1 for the alarm.
        /// </summary>
        public const string ControllerOnline                = "PO001";
        public const string ControllerNotCommunicating      = "PO002";
        public const string ControllerOffline               = "PO003";
        public const string ControllerRestarting            = "PO004";
        public const string AlarmCanceled                   = "PO005";


        public const string CabinetTamperRestored           = "PO010";
        public const string CabinetTamperAlarm              = "PO011";
        public const string PowerStatusRestored             = "PO020";
        public const string PowerStatusAlarm                = "PO021";
        public const string BatteryFailureRestored          = "PO030";
        /// <summary>
        /// BatterFailure keeps that spelling; it is PO031, the alarm half of the PO030 pair.
        /// </summary>
        public const string BatterFailure                   = "PO031";

        #endregion
        #region Access Granted / Denied  

        //Denied Events
        public const string AccessDeniedLevel                   = "RO003";        
        /// <summary>
        /// Most denied codes below RO020 are odd, but parity does not split granted from denied:
        /// RO001 is granted, and denied RO026 to RO060 are even like granted RO020 to RO046, so an
        /// event's kind must be found by its exact code.
        /// </summary>
        public const string AccessDeniedTime                    = "RO005";
        public const string AccessDeniedLocked                  = "RO007";
        public const string AccessDeniedCard                    = "RO009";
        public const string AccessDeniedFacilityCode            = "RO011";
        public const string AccessDeniedPassback                = "RO013";        
        public const string AccessDeniedIssueCode               = "RO015";
        public const string AccessDeniedInvalid                 = "RO017";
        public const string AccessDeniedDeactivatedCard         = "RO026";                
        public const string AccessDeniedBeforeActivationDate    = "RO028";               
        public const string AccessDeniedAfterExpirationDate     = "RO030";         
        public const string AccessDenied2ndCardNotPresented     = "RO032";              
        public const string AccessDeniedOccupancy               = "RO034";         
        public const string AccessDeniedAreaNotEnabled          = "RO036";         
        public const string AccessDeniedUserLimit               = "RO038";         
        public const string AccessDeniedPIN                     = "RO040";              
        public const string AccessDeniedDuress                  = "RO042";              
        public const string AccessDeniedPunchLevel              = "RO048";            
        public const string AccessDeniedUnauthorized            = "RO060";            
        /// <summary>
        /// RO070 to RO073 interleave denied and granted: RO071, declared with the granted events,
        /// sits between the biometric denials RO070 and RO072.
        /// </summary>
        public const string AccessDeniedBiometricVerificationError = "RO070";        
        /// <summary>
        /// Acsess is spelled as in EventTypeDescription, so the pairing by name holds.
        /// </summary>
        public const string AcsessDeniedNoBiometricRecord       = "RO072";         
        public const string AccessDeniedNoBiometricDevice       = "RO073";

        //Granted Events
        public const string AccessGranted                       = "RO001";
        public const string AccessGrantedUnlocked               = "RO020";
        public const string AccessGrantedDoorNotUsed            = "RO022";
        public const string AccessGrantedDoorUsed               = "RO024";
        public const string AccessGrantedDuressDoorUsed         = "RO044";
        public const string AccessGrantedDuressDoorNotUsed      = "RO046";
        public const string AccessGrantedVerificationConfirmed  = "RO071";

        #endregion
        #region Credential/Controller and Door information

        /// <summary>
        /// RR020 and RR021 name the credential information and photo results.
        /// </summary>
        public const string CredentialInfo = "RR020";
        public const string CredentialPhoto = "RR021";

        /// <summary>
        /// Retrieval codes come in pairs 100 apart: RR001 to RR003 for a controller, subcontroller
        /// or door item retrieved, and RR101 to RR103 when that kind of retrieval completes.
        /// </summary>
        public const string ControllerInfoRetrieved = "RR001";
        public const string SubcontrollerInfoRetrieved = "RR002";
        public const string DoorInfoRetrieved = "RR003";

        public const string ControllerRetrieveCompleted = "RR101";
        public const string SubcontrollerRetrieveCompleted = "RR102";
        public const string DoorConfigRetrieveCompleted = "RR103";

        #endregion
        #region Activity & Status events 

        /// <summary>
        /// The heartbeat takes RR999, away from every other RR code.
        /// </summary>
        public const string HeartbeatReceived                   = "RR999";

        #region Monitor Points       
        /// <summary>
        /// IO codes run without gaps from IO001 to IO014, with the inactive state first, as with
        /// OO001 deactivated and OO002 activated.
        /// </summary>
        public const string MonitorPointInactive                = "IO001";
        public const string MonitorPointActive                  = "IO002";
          
        public const string MonitorPointGrounded                = "IO003";
        public const string MonitorPointShorted                 = "IO004";
        public const string MonitorPointOpen                    = "IO005";
        public const string MonitorPointForeign                 = "IO006";
        public const string MonitorPointOscillating             = "IO007";

        public const string DoorHeldOpen                        = "IO008";
        public const string DoorForcedOpen                      = "IO009";

        public const string REX                                 = "IO010";
        public const string DoorClosed                          = "IO011";
        public const string DoorOpen                            = "IO012";
        public const string REXDoorUsed                         = "IO013";
        public const string REXDoorUnused                       = "IO014";
        #endregion 

        /// <summary>
        /// OO codes run without gaps from OO001 to OO013; here ControlPointDeactivated is declared
        /// before Activated, while EventTypeDescription lists them the other way round.
        /// </summary>
        public const string ControlPointDeactivated             = "OO001";
        public const string ControlPointActivated               = "OO002";

        public const string DoorIsLocked                        = "OO003";
        public const string DoorIsUnlocked                      = "OO004";
        public const string ControlPointPulsed                  = "OO005";
        public const string DoorAccessed                        = "OO006";

        public const string DeadboltDisengaged                  = "OO007";
        public const string DeadboltEngaged                     = "OO008";
        public const string DoubleLocked                        = "OO009";
        public const string DoorScheduleDisabled                = "OO010";
        public const string DoorScheduleEnabled                 = "OO011";

        public const string LockedDown                          = "OO012";
        public const string LockedOpen                          = "OO013";
        
        #endregion
        #endregion
    }
}
