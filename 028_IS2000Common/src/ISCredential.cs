/*
 * Holds one access credential: the ADA, active and VIP flags, the PIN, the issue and facility
 * codes, the card number, the activation and expiration dates, the raw card text, and the card
 * type as both a string and an enum.
 */
using System;
using IS2000Common.Enums;

namespace IS2000Common
{
    public class ISCredential
    {
        public bool ADA { get; set; }
        public bool CardActive { get; set; }
        public bool VIP { get; set; }
        public string PIN { get; set; }
        public UInt32 IssueCode { get; set; }
        public UInt32 FacilityCode { get; set; }
        public UInt64 CardNumber { get; set; }
        public DateTime ActivationDate { get; set; }
        public DateTime ExpirationDate { get; set; }
        public string CardRaw { get; set; }
        public string CardTypeString { get; set; }
        public CardType CardType { get; set; }


        public ISCredential()
        {
            // The defaults give an active card with no other flags, zero codes, empty strings
            // instead of null, DateTime.MinValue dates and CardType.Unknown.
            this.ADA = false;
            this.CardActive = true;
            this.VIP = false;
            this.PIN = String.Empty;
            this.IssueCode = 0;
            this.FacilityCode = 0;
            this.CardNumber = 0;
            this.ActivationDate = DateTime.MinValue;
            this.ExpirationDate = DateTime.MinValue;
            this.CardRaw = String.Empty;
            this.CardTypeString = String.Empty;
            this.CardType = Enums.CardType.Unknown;
        }


    }
}
