/*
 * Describes an input device, adding a supervision type and hold, debounce, entrance-delay and
 * exit-delay times to the base device fields.
 */
using UCommon.Base;

namespace UCommon.AccessControl
{
    public class Input: UBaseDevice
    {
       public SupervisionType Supervision { get; set; }
       public short HoldTime { get; set; }
       public short DebounceTime { get; set; }
       public short EntranceDelay { get; set; }
       public short ExitDelay { get; set; }
    }
}
