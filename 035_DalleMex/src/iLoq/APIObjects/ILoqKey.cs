/*
 * Describes one key record as Newtonsoft.Json reads and writes it, with each property bound to its
 * JSON field by the JsonProperty attribute.
 */
using System;
using Newtonsoft.Json;
using UCommon.Enum;

namespace DalleMex.iLoq.APIObjects
{
    internal class ILoqKey
    {
        /// <summary>
        /// Nullable, so a missing or null ExpireDate reads as null rather than DateTime.MinValue.
        /// </summary>
        [JsonProperty("ExpireDate")] 
        public DateTime? ExpireDate { get; set; }

        /// <summary>
        /// The first three strings here have no initializer, so they stay null when their fields
        /// are absent from the JSON.
        /// </summary>
        [JsonProperty("FNKey_ID")]
        public string FNKey_ID { get; set; }

        [JsonProperty("InfoText")]
        public string InfoText { get; set; }

        [JsonProperty("IsProgrammed")]
        public bool IsProgrammed { get; set; }

        /// <summary>
        /// Numeric fields keep the raw integers from the JSON; no enum conversion is applied here.
        /// </summary>
        [JsonProperty("KeyTypeMask")]
        public int KeyTypeMask { get; set; }

        [JsonProperty("ProgrammingState")]
        public int ProgrammingState { get; set; }

        [JsonProperty("StampSource")]
        public int StampSource { get; set; }

        [JsonProperty("State")]
        public int State { get; set; }

        [JsonProperty("TagKeySource")]
        public int TagKeySource { get; set; }

        /// <summary>
        /// This string and the ones below start as empty, so an object built in code or read from
        /// JSON without these fields holds "" instead of null. An explicit JSON null still sets the
        /// property to null.
        /// </summary>
        [JsonProperty("Description")]
        public string Description { get; set; } = string.Empty;

        [JsonProperty("ManufacturingInfo")]
        public string ManufacturingInfo { get; set; } = string.Empty;

        [JsonProperty("OnlineAccessCode")]
        public string OnlineAccessCode { get; set; } = string.Empty;

        [JsonProperty("Person_ID")]
        public string Person_ID { get; set; } = string.Empty;

        [JsonProperty("RealEstate_ID")]
        public string RealEstate_ID { get; set; } = string.Empty;

        [JsonProperty("ROM_ID")]
        public string ROM_ID { get; set; } = string.Empty;

        [JsonProperty("Stamp")]
        public string Stamp { get; set; } = string.Empty;

        [JsonProperty("TagKey")]
        public string TagKey { get; set; } = string.Empty;

        [JsonProperty("TagKeyHex")]
        public string TagKeyHex { get; set; } = string.Empty;

        [JsonProperty("VersionCode")]
        public string VersionCode { get; set; } = string.Empty;
    }
}
