/*
 * Adds input supervision and a pulse time, default 5, to UBaseDevice.
 */
using UCommon.Base;
using UCommon.Enum;

namespace UCommon.AccessControl
{
    public class Output : UBaseDevice
    {
        public SupervisionType Supervision { get; set; }
        public int PulseTime { get; set; } = 5;
    }
}
