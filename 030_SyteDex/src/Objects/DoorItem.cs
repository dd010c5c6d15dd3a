/*
 * Door node under a controller that keeps access points as its children and turns raw flags into
 * an ACState. The State getter rebuilds the DoorState list on each read from DoorOpen, DoorLocked
 * and PhysicalState. Callers therefore set those values first and then read State, and the list is
 * changed as a side effect of reading.
 */
using SyteDex.Enums;
using System.Collections.Generic;
using System.Linq;
using VideoOS.Platform.AccessControl;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Objects
{
    internal class DoorItem : ConfigurationItem<ControllerItem, AccessPointItem>
    {
        #region Properties
        internal string PhysicalState { get; set; }
        internal string ReaderMode { get; set; }
        internal List<string> DoorState { get; set; }
        internal bool DoorLocked { get; set; }
        internal bool DoorOpen { get; set; }

        #endregion
        #region Constructors
        internal DoorItem(string id, string name, ControllerItem parent) : base(id, name, parent)
        {
            // Starts empty; State clears and refills it on each read.
            DoorState = new List<string>();
        }
        #endregion
        internal ACState State
        {
            get
            {
                var iconKey = string.Empty;
                if (PhysicalState == "DoorStateUnknown")
                {
                    DoorState.Clear();
                    DoorState.Add("DoorStateUnknown");
                    iconKey = ACBuiltInIconKeys.DoorUnknown;
                }

                // Worked example: DoorOpen true, DoorLocked true and PhysicalState "DoorStateHeld"
                // give DoorStateOpen, LockStateLocked and DoorStateHeld with the DoorOpenLocked
                // icon. Held and Forced are added only in this open-and-locked branch.
                if (DoorOpen && DoorLocked)
                {
                    DoorState.Clear();
                    DoorState.Add("DoorStateOpen");
                    DoorState.Add("LockStateLocked");

                    if (PhysicalState == "DoorStateHeld")
                    {
                        DoorState.Add("DoorStateHeld");
                    }
                    if (PhysicalState == "DoorStateForced")
                    {
                        DoorState.Add("DoorStateForced");
                    }

                    iconKey = ACBuiltInIconKeys.DoorOpenLocked;
                }
                else if (!DoorOpen && DoorLocked)
                {
                    DoorState.Clear();
                    DoorState.Add("DoorStateClosed");
                    DoorState.Add("LockStateLocked");

                    iconKey = ACBuiltInIconKeys.DoorClosedLocked;
                }
                else if (!DoorOpen && !DoorLocked)
                {
                    DoorState.Clear();
                    DoorState.Add("DoorStateClosed");
                    DoorState.Add("LockStateUnlocked");

                    iconKey = ACBuiltInIconKeys.DoorClosedUnlocked;
                }
                else if (DoorOpen && !DoorLocked)
                {
                    DoorState.Clear();
                    DoorState.Add("DoorStateOpen");
                    DoorState.Add("LockStateUnlocked");

                    iconKey = ACBuiltInIconKeys.DoorOpenUnlocked;
                }

                // The list is copied into a new array, so the returned state does not follow later
                // changes to DoorState.
                return new ACState(ID, DoorState.ToArray(), iconKey, null);
            }
        }
    }
}
