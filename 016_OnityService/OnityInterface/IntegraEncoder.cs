using OnityInterface.Objects;
using System;
using System.IO.Ports;

namespace OnityInterface
{
    /// <summary>
    /// A card encoder on a serial port (9600 8N1): the card goes out as one line "CARD site=... BadgeID=... ..." and the
    /// encoder answers one line ("OK" once the card is written).
    /// </summary>
    public class IntegraEncoder
    {
        readonly string port;

        public IntegraEncoder(string port) { this.port = port; }

        public bool WriteCard(uint siteID, IntegraBadge badge)
        {
            using (var sp = new SerialPort(port, 9600, Parity.None, 8, StopBits.One) { NewLine = "\n", ReadTimeout = 10000 })
            {
                sp.Open();
                sp.WriteLine("CARD site=" + siteID + " " + WAPManager.Fields(badge));
                return sp.ReadLine().Trim().StartsWith("OK", StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
