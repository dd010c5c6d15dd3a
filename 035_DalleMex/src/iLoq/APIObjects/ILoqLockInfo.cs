/*
 * Describes one lock record as Newtonsoft.Json reads and writes it. Each property is bound to its
 * JSON field by its JsonProperty attribute, so the C# names can differ from the field names, for
 * example by dropping underscores. Most values are kept as the raw strings and integers from the
 * JSON, with no enum conversion.
 */
using System;
using Newtonsoft.Json;
using UCommon.Enum;

namespace DalleMex.iLoq.APIObjects
{
    internal class ILoqLockInfo
    {
        [JsonProperty("ClockInstalled")]
        public bool ClockInstalled { get; set; }

        /// <summary>
        /// Nullable, so a missing or null install date stays null instead of becoming
        /// DateTime.MinValue.
        /// </summary>
        [JsonProperty("ClockInstalledDateUtc")]
        public DateTime? ClockInstalledDateUtc { get; set; }

        [JsonProperty("DataVersion")]
        public int DataVersion { get; set; }

        /// <summary>
        /// The C# name drops the underscores and the "Id" casing of the field name. The
        /// JsonProperty attribute keeps the mapping, so renaming the property does not change the
        /// JSON.
        /// </summary>
        [JsonProperty("DefaultProgramStationFProgKey_ID")]
        public string DefaultProgramStationFProgKeyId { get; set; }

        [JsonProperty("Description")]
        public string Description { get; set; }

        [JsonProperty("Direction")]
        public string Direction { get; set; }

        [JsonProperty("DoorThickness")]
        public string DoorThickness { get; set; }

        [JsonProperty("DoorType")]
        public string DoorType { get; set; }

        [JsonProperty("Ext")]
        public int Ext { get; set; }

        [JsonProperty("ExtDescription")]
        public string ExtDescription { get; set; }

        [JsonProperty("ExtentionPiece")]
        public string ExtentionPiece { get; set; }

        [JsonProperty("FLock_ID")]
        public string FLockId { get; set; }

        [JsonProperty("FloorPlan_ID")]
        public string FloorPlanId { get; set; }

        /// <summary>
        /// Floor-plan coordinates are doubles and default to 0 when the JSON omits them, so 0
        /// cannot be told apart from "not set".
        /// </summary>
        [JsonProperty("FloorPlanPointX")]
        public double FloorPlanPointX { get; set; }

        [JsonProperty("FloorPlanPointY")]
        public double FloorPlanPointY { get; set; }

        [JsonProperty("Handed")]
        public string Handed { get; set; }

        [JsonProperty("HwVersion")]
        public int HwVersion { get; set; }

        [JsonProperty("KeyChamber")]
        public string KeyChamber { get; set; }

        [JsonProperty("LocationCode")]
        public string LocationCode { get; set; }

        [JsonProperty("LockCode")]
        public string LockCode { get; set; }

        [JsonProperty("LockFramework")]
        public string LockFramework { get; set; }

        [JsonProperty("LockFrameworkDepth")]
        public string LockFrameworkDepth { get; set; }

        [JsonProperty("LockingObject")]
        public string LockingObject { get; set; }

        [JsonProperty("LockSettings")]
        public string LockSettings { get; set; }

        /// <summary>
        /// LockState, LockType and PhysicalState are kept as plain integers from the payload.
        /// </summary>
        [JsonProperty("LockState")]
        public int LockState { get; set; }

        [JsonProperty("LockType")]
        public int LockType { get; set; }

        [JsonProperty("MAC")]
        public string MAC { get; set; }

        /// <summary>
        /// ManufacturingInfo is the only property in this class with an initializer, so it is ""
        /// rather than null when absent. The other strings stay null.
        /// </summary>
        [JsonProperty("ManufacturingInfo")]
        public string ManufacturingInfo { get; set; } = string.Empty;

        [JsonProperty("MechVersion")]
        public int MechVersion { get; set; }

        [JsonProperty("Mounting")]
        public string Mounting { get; set; }

        [JsonProperty("NetworkModuleDevice_ID")]
        public string NetworkModuleDeviceId { get; set; }

        [JsonProperty("OtherEquipment")]
        public string OtherEquipment { get; set; }

        [JsonProperty("PhysicalState")]
        public int PhysicalState { get; set; }

        /// <summary>
        /// The attribute reads "RealEstate_Id" with a lower-case d, unlike the key record's
        /// "RealEstate_ID". On reading, Newtonsoft falls back to a case-insensitive name match, so
        /// either spelling fills this property.
        /// </summary>
        [JsonProperty("RealEstate_Id")]
        public string RealEstateId { get; set; }

        /// <summary>
        /// The serial number is an int here, while the driver's ILoqInfo entries carry serial
        /// numbers as strings. Matching the two needs a conversion.
        /// </summary>
        [JsonProperty("SerialNumber")]
        public int SerialNumber { get; set; }

        [JsonProperty("Stamp")]
        public string Stamp { get; set; }

        [JsonProperty("SwVersion")]
        public int SwVersion { get; set; }

        [JsonProperty("Zone_ID")]
        public string ZoneId { get; set; }
    }
}
