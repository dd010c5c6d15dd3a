/*
 * Holds one card swipe: transaction, reader, group, landing, side, card number and time. Every
 * value starts at zero, or DateTime.MinValue for the time, until assigned.
 */
using System;

namespace MCEDriver {
    internal class CardSwipeData {
        public uint TransactionId { get; set; } = 0;
        public byte ReaderId { get; set; } = 0;
        public byte GroupId { get; set; } = 0;
        public byte LandingId { get; set; } = 0;
        public byte Side { get; set; } = 0;
        public uint CardNum { get; set; } = 0;
        public DateTime CardSwipeTime { get; set; } = DateTime.MinValue;
    }
}
