/*
 * Reader settings: Wiegand or OSDP interface, OSDP address, secure-channel flag and baud rate
 * (default 9600), plus a default Card_Only mode and an offline Default mode.
 */
using UCommon.Base;

namespace UCommon.AccessControl
{
    public class Reader : UBaseDevice
    {
        public ReaderInterfaceType ReaderInterface { get; set; }
        public int OsdpAddress { get; set; }
        public bool OsdpSecureChannel { get; set; }
        public string ID { get; set; }
        public Enum.BaudRate OsdpBaudRate { get; set; } = Enum.BaudRate.Baud_9600;
        public ReaderMode DefaultReaderMode { get; set; } = ReaderMode.Card_Only;
        public ReaderMode OfflineReaderMode { get; set; } = ReaderMode.Default;
    }
}
