using System;
using System.Runtime.InteropServices;

namespace Dorvevia.ScpdNet.Wrapper
{
    /// <summary>
    /// The exports of the native scpd_net.dll that SCPConfig calls.
    /// </summary>
    public class SCPDLL
    {
        [DllImport("scpd_net.dll")]
        public static extern bool scpCfgCmnd(IntPtr cfgCmnd);

        /// <summary>
        /// Size of CFG_CMND in bytes; only the 2.0+ library exports it (SCPConfig.SizeofCfgCmnd).
        /// </summary>
        [DllImport("scpd_net.dll")]
        public static extern Int32 GetCfgCmndSize();
    }
}
