/*
 * PointType selects input or output; InputConfig and OutputConfig stay null until assigned.
 */
using UCommon.Base;
using UCommon.Enum;

namespace UCommon.AccessControl
{
    public class Programmable : UBaseDevice
    {
        public ProgrammableType PointType { get; set; }
        public Input InputConfig { get; set; }
        public Output OutputConfig { get; set; }
    }
}
