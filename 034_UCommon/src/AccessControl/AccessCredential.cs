/*
 * Holds one card credential as plain settable properties with no logic of its own: card identity,
 * a PIN, several boolean flags, activation and expiration dates, and integer codes and counters.
 */
using System;
using System.Numerics;

namespace UCommon.AccessControl {
    /// <summary>
    ///     Class to hold credential data, including ADA, VIP, FGADA, PIN, TriggerCode, etc.
    /// </summary>
    public class AccessCredential {
        public bool CardActive { get; set; } = true;

        public bool ADA { get; set; }

        public bool VIP { get; set; }

        public bool FreeAPB { get; set; }

        public bool PINExempt { get; set; }

        public String PIN { get; set; } = String.Empty;

        /// <summary>
        /// BigInteger has no fixed upper bound, so card numbers wider than 64 bits fit; it starts
        /// at zero.
        /// </summary>
        public BigInteger CardNumber { get; set; } = (BigInteger)0;

        public UInt32 IssueCode { get; set; }

        public UInt32 FacilityCode { get; set; }

        public DateTime ActivationDate { get; set; } = DateTime.MinValue;

        public DateTime ExpirationDate { get; set; } = DateTime.MinValue;

        public String CardRaw { get; set; } = String.Empty;

        public String CardType { get; set; } = String.Empty;

        public Int32 ID { get; set; } = 0;

        public Int32 TriggerCode { get; set; }

        public Int32 CredType { get; set; }

        /// <summary>
        /// APBLocation and UseCount start at -1, while the other integers start at 0.
        /// </summary>
        public Int32 APBLocation { get; set; } = -1;

        public Int32 UseCount { get; set; } = -1;
    }
}
