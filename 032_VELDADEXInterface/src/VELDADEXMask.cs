/*
 * Pairs an elevator, a group, a DOP and that DOP's floor with a list of floors. The manager passes
 * it as the "mask" parameter.
 */
using System.Collections.Generic;

namespace VELDADEXInterface
{
    public class VELDADEXMask
    {
        public byte ElevatorID
        {
            get;
            set;
        }

        public byte ElevatorGroupID
        {
            get;
            set;
        }

        public byte DOPid
        {
            get;
            set;
        }

        public ushort DOPFloorID
        {
            get;
            set;
        }

        public List<VELDADEXFloor> Floors
        {
            get;
            set;
        }
         
        /// <summary>
        /// Floors starts as an empty list rather than null. DOPid and DOPFloorID keep their default
        /// of zero.
        /// </summary>
        public VELDADEXMask()
        {
            this.ElevatorGroupID = 0;
            this.ElevatorID = 0;
            this.Floors = new List<VELDADEXFloor>();
        }
    }
}
