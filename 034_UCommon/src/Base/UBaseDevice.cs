/*
 * Plain data holder that places a device by controller, subcontroller and device address, with a
 * property list that starts empty.
 */
using System.Collections.Generic;

namespace UCommon.Base
{
    public partial class UBaseDevice
    {
        public int ControllerAddress { get; set; }
        public int SubController { get; set; }
        public int DeviceAddress { get; set; }

        public List<UProperty> Propeties { get; set; } = new List<UProperty>();

        public UBaseDevice()
        {}
    }
}
