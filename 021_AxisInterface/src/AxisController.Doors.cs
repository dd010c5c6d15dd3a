/*
 * Builds door configuration records and door records from the panel settings and sends them to the
 * controller's door services. There are three variants: one for the current services, one for the
 * legacy services covering one or two physical doors, and a legacy one that creates sixteen
 * elevator-floor doors for each A9188 peripheral. Each method fills two lists in step, so every
 * configuration entry is paired with a door that carries the same token. It then sends the whole
 * configuration array and afterwards the whole door array, one call each. Configuration entries
 * are name/value string pairs, door timings are written as ISO 8601 second durations, and tokens
 * are built from SerialNumber or the peripheral's SubControllerAddress.
 */
namespace AxisInterface
{
    using AxisInterface.AxisObjects;
    using IS2000Common.BaseClass;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    internal partial class AxisController : WebAccessControlController
    {


        /// <summary>
        /// For every peripheral whose ProductType is A9188, creates sixteen elevator-floor doors,
        /// one per output index 0 to 15, with a fixed lock and monitor profile; all floor timings
        /// come from settings.Door1 and settings.DoorHeartbeatInterval. Peripherals of any other
        /// type add nothing, so if PeripheralList holds no A9188 both service calls at the end
        /// still run, with empty arrays.
        /// </summary>
        private void GenerateElevatorDoorsLegacy(AxisPanelSettings settings)
        {
            // Both lists grow together: entry i of doorConfig and entry i of doors describe the
            // same floor and carry the same token string.
            var doorConfig = new List<AxisDoorControlServiceLegacy.DoorConfiguration>();
            var doors = new List<DoorControlServiceLegacy.Door>();

            foreach (AxisNetworkPeripheral panel in settings.PeripheralList)
            {
                if (panel.ProductType == AxisProductType.A9188)
                {
                    // x is the output index and feeds both the lock hardware address and the
                    // token, so changing the bound changes how many floors each peripheral yields
                    // and which outputs they map to.
                    for (int x = 0; x < 16; x++)
                    {
                        // A fresh list per output is needed; reusing one list across iterations
                        // would keep growing, and every later floor's array would also contain all
                        // earlier floors' entries.
                        var newConfigLegacy = new List<AxisDoorControlServiceLegacy.Configuration>();
                        var doorConfig1 = new AxisDoorControlServiceLegacy.DoorConfiguration();
                        
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DebounceTime", Value = "0" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.Type", Value = "RemoteIO" });
                        // The lock is addressed by peripheral and output index; for example,
                        // SubControllerAddress 2 with x 5 gives "remote/2/5".
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.Hardware.Address", Value = $"remote/{panel.SubControllerAddress}/{x}" });

                        // Every floor gets the same literal lock profile: 12V when locked, Gnd
                        // when unlocked, relay open when locked, 700 for both bolt times; unlike
                        // GenerateDoors, none of these entries reads the settings.
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Door.Type", Value = "ElevatorFloor" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.ValueWhenLocked", Value = "12V" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.ValueWhenUnlocked", Value = "Gnd" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.LockWhenDoorOpens", Value = "true" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.Protocol", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.RelayStateWhenLocked", Value = "Open" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.BoltOutTime", Value = "700" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.BoltInTime", Value = "700" });

                        // The remaining entries set the lock monitor, double lock and door monitor
                        // types or values to None where shown, while the DoubleLock levels and the
                        // numeric DoorMonitor.Supervised entries are still sent as fixed literals.
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.LockMonitor.ValueWhenLocked", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.LockMonitor.ValueWhenUnlocked", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.Type", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.ValueWhenLocked", Value = "Gnd" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.ValueWhenUnlocked", Value = "12V" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.RelayStateWhenLocked", Value = "Open" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.BoltOutTime", Value = "700" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.BoltInTime", Value = "700" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.LockMonitor.ValueWhenLocked", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.LockMonitor.ValueWhenUnlocked", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.ValueWhenOpen", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.ValueWhenClosed", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.SupervisedHigh", Value = "1530" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.SupervisedLow", Value = "505" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.SupervisedShort", Value = "0" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.SupervisedCut", Value = "2712" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.Type", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.Protocol", Value = "None" });
                        newConfigLegacy.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.Hardware.Address", Value = "0" });

                        // ToArray copies the list's current entries into the array held by this
                        // configuration record.
                        doorConfig1.Configuration = newConfigLegacy.ToArray();
                        // The token is the address, ".O" and the index, e.g. "2.O5";
                        // DoorScheduleConfiguration and the door record below use the identical
                        // string, which is what ties the three together.
                        doorConfig1.token = panel.SubControllerAddress + ".O" + x.ToString();
                        doorConfig1.DoorScheduleConfiguration = panel.SubControllerAddress + ".O" + x.ToString();
                        doorConfig1.DeviceUUID = "";
                        doorConfig.Add(doorConfig1);

                        // One door record per output, appended to doors at the same position as
                        // its configuration in doorConfig.
                        var newDoor = new AxisInterface.DoorControlServiceLegacy.Door();
                        // The display name adds " Floor" to the token, e.g. "2.O5 Floor".
                        newDoor.Name = panel.SubControllerAddress + ".O" + x.ToString() + " Floor";
                        // All sixteen floors of every peripheral share Door1's description and
                        // timing values; nothing here varies per floor except the token and name.
                        newDoor.Description = settings.Door1.Description;
                        newDoor.token = panel.SubControllerAddress + ".O" + x.ToString();
                        // Seconds are written as ISO 8601 durations: an AccessGrantedTime of 7
                        // becomes "PT7S", and the same pattern applies to every timing field
                        // below.
                        newDoor.AccessTime = $"PT{settings.Door1.AccessGrantedTime}S";
                        newDoor.ExtendedAccessTime = $"PT{settings.Door1.ExtendedAccessGrantedTime}S";
                        newDoor.PreAlarmTime = $"PT{settings.Door1.PreAlarmTime}S";
                        newDoor.OpenTooLongTime = $"PT{settings.Door1.DoorHeldOpenTime}S";
                        newDoor.ExtendedOpenTooLongTime = $"PT{settings.Door1.ExtendedDoorHeldOpenTime}S";
                        newDoor.HeartbeatInterval = $"PT{settings.DoorHeartbeatInterval}S";
                        newDoor.DefaultPriority = "";
                        newDoor.PriorityConfiguration = "";

                        doors.Add(newDoor);
                    }
                }
            }

            // Configurations are sent before doors, each as a single array call; configurations go
            // through _axisDoorServiceLegacy, while doors go through the separate
            // _doorControlServiceLegacy.
            _axisDoorServiceLegacy.SetDoorConfiguration(doorConfig.ToArray());
            _doorControlServiceLegacy.SetDoor(doors.ToArray());
        }

        /// <summary>
        /// Builds door 1, and door 2 when DoorSetupType is TwoDoor, from the per-door settings and
        /// sends both arrays through _axisDoorService. GenerateDoorsLegacy repeats the same mapping
        /// with the legacy types, so an edit to one mapping is not reflected in the other.
        /// </summary>
        private void GenerateDoors(AxisPanelSettings settings)
        {
            // The lists are filled in door order, door 1 first, so index 0 of each belongs to door
            // 1 and index 1, when present, to door 2.
            var doorConfig = new List<AxisDoorControlService.DoorConfiguration>();
            var doors = new List<AxisDoorControlService.Door>();

            // These two variables hold door 1's entries first and are reassigned, not cleared,
            // when door 2 is built.
            var doorConfig1 = new AxisDoorControlService.DoorConfiguration();
            var newConfig = new List<AxisDoorControlService.Configuration>();

            // For a bool, ToString yields "True" or "False", so ToLower sends "true" or "false",
            // the same form the elevator path writes literally.
            newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.LockWhenDoorOpens", Value = settings.Door1.LockWhenDoorOpens.ToString().ToLower() });
            // The open and closed monitor values are always opposites: GroundWhenDoorIsClosed true
            // gives closed "Input Ground" and open "Input Open", and false swaps them.
            newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "DoorMonitor.ValueWhenOpen", Value = !settings.Door1.GroundWhenDoorIsClosed ? "Input Ground" : "Input Open" });
            newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "DoorMonitor.ValueWhenClosed", Value = settings.Door1.GroundWhenDoorIsClosed ? "Input Ground" : "Input Open" });
            newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "DebounceTime", Value = "0" });
            // The two ifs test opposite values of UseRelay, so exactly one lock block contributes
            // entries.
            if (!settings.Door1.UseRelay)
            {
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.Type", Value = "Standard" });
                // Locked and unlocked levels are opposites: GroundWhenLocked true gives locked Gnd
                // and unlocked 12V, and false gives locked 12V and unlocked Gnd.
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.ValueWhenLocked", Value = settings.Door1.GroundWhenLocked ? "Gnd" : "12V" });
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.ValueWhenUnlocked", Value = !settings.Door1.GroundWhenLocked ? "Gnd" : "12V" });
                // DoubleLock.Type is set only on this standard-lock path; the relay path below
                // sends neither it nor the Lock.ValueWhen entries.
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "DoubleLock.Type", Value = "None" });
            }
            if (settings.Door1.UseRelay)
            {
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.Type", Value = "Relay" });
                // RelayOpenWhenLocked chooses "Open" or "Closed" as the relay state while locked.
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.RelayStateWhenLocked", Value = settings.Door1.RelayOpenWhenLocked ? "Open" : "Closed" });
            }
            // Bolt times are taken from the settings here, whereas the elevator path fixes them at
            // 700; both paths add these entries whichever lock type was chosen.
            newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.BoltOutTime", Value = settings.Door1.BoltOutTime.ToString() });
            newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.BoltInTime", Value = settings.Door1.BoltInTime.ToString() });

            doorConfig1.Configuration = newConfig.ToArray();
            // The token is SerialNumber followed by "_Door_1", e.g. serial X1 gives "X1_Door_1";
            // the schedule configuration and the door record below reuse the same string.
            doorConfig1.token = SerialNumber + "_Door_1";
            doorConfig1.DeviceUUID = "";
            doorConfig1.DoorScheduleConfiguration = SerialNumber + "_Door_1";
            doorConfig.Add(doorConfig1);

            // The door record takes its name, description and timings from Door1, with timings as
            // ISO 8601 durations such as "PT5S" for 5.
            var newDoor = new AxisDoorControlService.Door();
            newDoor.Name = settings.Door1.Name;
            newDoor.Description = settings.Door1.Description;
            newDoor.token = SerialNumber + "_Door_1";
            newDoor.AccessTime = $"PT{settings.Door1.AccessGrantedTime}S";
            newDoor.ExtendedAccessTime = $"PT{settings.Door1.ExtendedAccessGrantedTime}S";
            newDoor.PreAlarmTime = $"PT{settings.Door1.PreAlarmTime}S";
            newDoor.OpenTooLongTime = $"PT{settings.Door1.DoorHeldOpenTime}S";
            newDoor.ExtendedOpenTooLongTime = $"PT{settings.Door1.ExtendedDoorHeldOpenTime}S";
            newDoor.HeartbeatInterval = $"PT{settings.DoorHeartbeatInterval}S";
            newDoor.DefaultPriority = "";
            newDoor.PriorityConfiguration = "";

            doors.Add(newDoor);

            // Any DoorSetupType other than TwoDoor sends door 1 only, so both arrays then have a
            // single element.
            if (settings.DoorSetupType == DoorSetup.TwoDoor)
            {
                // New instances are needed because door 1's configuration object is already in
                // doorConfig; assigning into the old object would overwrite door 1's entry instead
                // of adding door 2.
                doorConfig1 = new AxisDoorControlService.DoorConfiguration();
                newConfig = new List<AxisDoorControlService.Configuration>();
                
                // Door 2 follows the same mapping as door 1 but reads settings.Door2 throughout.
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.LockWhenDoorOpens", Value = settings.Door2.LockWhenDoorOpens.ToString().ToLower() });
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "DoorMonitor.ValueWhenOpen", Value = !settings.Door2.GroundWhenDoorIsClosed ? "Input Ground" : "Input Open" });
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "DoorMonitor.ValueWhenClosed", Value = settings.Door2.GroundWhenDoorIsClosed ? "Input Ground" : "Input Open" });
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "DebounceTime", Value = "0" });
                // As for door 1, the opposite UseRelay tests mean exactly one lock block runs.
                if (!settings.Door2.UseRelay)
                {
                    newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.Type", Value = "Standard" });
                    newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.ValueWhenLocked", Value = settings.Door2.GroundWhenLocked ? "Gnd" : "12V" });
                    newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.ValueWhenUnlocked", Value = !settings.Door2.GroundWhenLocked ? "Gnd" : "12V" });
                    newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "DoubleLock.Type", Value = "None" });
                }
                if (settings.Door2.UseRelay)
                {
                    newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.Type", Value = "Relay" });
                    newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.RelayStateWhenLocked", Value = settings.Door2.RelayOpenWhenLocked ? "Open" : "Closed" });
                }
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.BoltOutTime", Value = settings.Door2.BoltOutTime.ToString() });
                newConfig.Add(new AxisInterface.AxisDoorControlService.Configuration() { Name = "Lock.BoltInTime", Value = settings.Door2.BoltInTime.ToString() });

                // The "_Door_2" token is shared by this configuration, its schedule configuration
                // and the door record built next.
                doorConfig1.Configuration = newConfig.ToArray();
                doorConfig1.token = SerialNumber + "_Door_2";
                doorConfig1.DoorScheduleConfiguration = SerialNumber + "_Door_2";
                doorConfig1.DeviceUUID = "";
                doorConfig.Add(doorConfig1);

                // A new door object is needed for the same reason as the configuration: the first
                // one is already stored in doors.
                newDoor = new AxisDoorControlService.Door();
                newDoor.Name = settings.Door2.Name;
                newDoor.token = SerialNumber + "_Door_2";
                newDoor.AccessTime = $"PT{settings.Door2.AccessGrantedTime}S";
                newDoor.ExtendedAccessTime = $"PT{settings.Door2.ExtendedAccessGrantedTime}S";
                newDoor.PreAlarmTime = $"PT{settings.Door2.PreAlarmTime}S";
                newDoor.OpenTooLongTime = $"PT{settings.Door2.DoorHeldOpenTime}S";
                newDoor.ExtendedOpenTooLongTime = $"PT{settings.Door2.ExtendedDoorHeldOpenTime}S";
                newDoor.HeartbeatInterval = $"PT{settings.DoorHeartbeatInterval}S";
                newDoor.DefaultPriority = "";
                newDoor.PriorityConfiguration = "";

                doors.Add(newDoor);
            }

            // The configuration array is sent first, then the door array, both to
            // _axisDoorService, each holding one or two elements in door order.
            _axisDoorService.SetDoorConfiguration(doorConfig.ToArray());
            _axisDoorService.SetDoor(doors.ToArray());
        }

        /// <summary>
        /// Mirrors GenerateDoors line for line using the legacy configuration and door types.
        /// Configurations are sent through _axisDoorServiceLegacy and doors through
        /// _doorControlServiceLegacy, the same pair GenerateElevatorDoorsLegacy uses.
        /// </summary>
        private void GenerateDoorsLegacy(AxisPanelSettings settings)
        {
            // As in GenerateDoors, the two lists are filled in step, and door 1 is always at index
            // 0.
            var doorConfig = new List<AxisDoorControlServiceLegacy.DoorConfiguration>();
            var doors = new List<DoorControlServiceLegacy.Door>();

            var doorConfig1 = new AxisDoorControlServiceLegacy.DoorConfiguration();
            var newConfig = new List<AxisDoorControlServiceLegacy.Configuration>();

            // The lowercased bool text, the opposite monitor values and the fixed DebounceTime of
            // 0 follow the same rules as in GenerateDoors.
            newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.LockWhenDoorOpens", Value = settings.Door1.LockWhenDoorOpens.ToString().ToLower() });
            newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.ValueWhenOpen", Value = !settings.Door1.GroundWhenDoorIsClosed ? "Input Ground" : "Input Open" });
            newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.ValueWhenClosed", Value = settings.Door1.GroundWhenDoorIsClosed ? "Input Ground" : "Input Open" });
            newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DebounceTime", Value = "0" });

            // The two ifs test opposite UseRelay values; only the standard-lock branch sends the
            // ground/12V levels and DoubleLock.Type "None".
            if (!settings.Door1.UseRelay)
            {
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.Type", Value = "Standard" });
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.ValueWhenLocked", Value = settings.Door1.GroundWhenLocked ? "Gnd" : "12V" });
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.ValueWhenUnlocked", Value = !settings.Door1.GroundWhenLocked ? "Gnd" : "12V" });
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.Type", Value = "None" });
            }
            if (settings.Door1.UseRelay)
            {
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.Type", Value = "Relay" });
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.RelayStateWhenLocked", Value = settings.Door1.RelayOpenWhenLocked ? "Open" : "Closed" });
            }
            newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.BoltOutTime", Value = settings.Door1.BoltOutTime.ToString() });
            newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.BoltInTime", Value = settings.Door1.BoltInTime.ToString() });

            // The token SerialNumber + "_Door_1" pairs this configuration with the door record
            // below and names its schedule configuration.
            doorConfig1.Configuration = newConfig.ToArray();
            doorConfig1.token = SerialNumber + "_Door_1";
            doorConfig1.DeviceUUID = "";
            doorConfig1.DoorScheduleConfiguration = SerialNumber + "_Door_1";
            doorConfig.Add(doorConfig1);

            // The door record uses the legacy Door type from DoorControlServiceLegacy, not the
            // AxisDoorControlService type used in GenerateDoors.
            var newDoor = new AxisInterface.DoorControlServiceLegacy.Door();
            newDoor.Name = settings.Door1.Name;
            newDoor.Description = settings.Door1.Description;
            newDoor.token = SerialNumber + "_Door_1";
            newDoor.AccessTime = $"PT{settings.Door1.AccessGrantedTime}S";
            newDoor.ExtendedAccessTime = $"PT{settings.Door1.ExtendedAccessGrantedTime}S";
            newDoor.PreAlarmTime = $"PT{settings.Door1.PreAlarmTime}S";
            newDoor.OpenTooLongTime = $"PT{settings.Door1.DoorHeldOpenTime}S";
            newDoor.ExtendedOpenTooLongTime = $"PT{settings.Door1.ExtendedDoorHeldOpenTime}S";
            newDoor.HeartbeatInterval = $"PT{settings.DoorHeartbeatInterval}S";
            newDoor.DefaultPriority = "";
            newDoor.PriorityConfiguration = "";

            doors.Add(newDoor);

            // Only TwoDoor adds a second door; every other setup type sends door 1 alone.
            if (settings.DoorSetupType == DoorSetup.TwoDoor)
            {
                // Fresh instances keep door 1's configuration, already stored in doorConfig, from
                // being overwritten.
                doorConfig1 = new AxisInterface.AxisDoorControlServiceLegacy.DoorConfiguration();
                newConfig = new List<AxisInterface.AxisDoorControlServiceLegacy.Configuration>();

                // Door 2 applies the same mapping as door 1, reading settings.Door2 for every
                // value.
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.LockWhenDoorOpens", Value = settings.Door2.LockWhenDoorOpens.ToString().ToLower() });
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.ValueWhenOpen", Value = !settings.Door2.GroundWhenDoorIsClosed ? "Input Ground" : "Input Open" });
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoorMonitor.ValueWhenClosed", Value = settings.Door2.GroundWhenDoorIsClosed ? "Input Ground" : "Input Open" });
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DebounceTime", Value = "0" });
                if (!settings.Door2.UseRelay)
                {
                    newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.Type", Value = "Standard" });
                    newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.ValueWhenLocked", Value = settings.Door2.GroundWhenLocked ? "Gnd" : "12V" });
                    newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.ValueWhenUnlocked", Value = !settings.Door2.GroundWhenLocked ? "Gnd" : "12V" });
                    newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "DoubleLock.Type", Value = "None" });
                }
                if (settings.Door2.UseRelay)
                {
                    newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.Type", Value = "Relay" });
                    newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.RelayStateWhenLocked", Value = settings.Door2.RelayOpenWhenLocked ? "Open" : "Closed" });
                }
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.BoltOutTime", Value = settings.Door2.BoltOutTime.ToString() });
                newConfig.Add(new AxisInterface.AxisDoorControlServiceLegacy.Configuration() { Name = "Lock.BoltInTime", Value = settings.Door2.BoltInTime.ToString() });

                doorConfig1.Configuration = newConfig.ToArray();
                doorConfig1.token = SerialNumber + "_Door_2";
                doorConfig1.DoorScheduleConfiguration = SerialNumber + "_Door_2";
                doorConfig1.DeviceUUID = "";
                doorConfig.Add(doorConfig1);

                // A new legacy door object whose token, "_Door_2", matches the configuration added
                // just above.
                newDoor = new AxisInterface.DoorControlServiceLegacy.Door();
                newDoor.Name = settings.Door2.Name;
                newDoor.token = SerialNumber + "_Door_2";
                newDoor.AccessTime = $"PT{settings.Door2.AccessGrantedTime}S";
                newDoor.ExtendedAccessTime = $"PT{settings.Door2.ExtendedAccessGrantedTime}S";
                newDoor.PreAlarmTime = $"PT{settings.Door2.PreAlarmTime}S";
                newDoor.OpenTooLongTime = $"PT{settings.Door2.DoorHeldOpenTime}S";
                newDoor.ExtendedOpenTooLongTime = $"PT{settings.Door2.ExtendedDoorHeldOpenTime}S";
                newDoor.HeartbeatInterval = $"PT{settings.DoorHeartbeatInterval}S";
                newDoor.DefaultPriority = "";
                newDoor.PriorityConfiguration = "";

                doors.Add(newDoor);
            }

            // Configurations go first to _axisDoorServiceLegacy, then doors to
            // _doorControlServiceLegacy, each as one array of one or two elements in door order.
            _axisDoorServiceLegacy.SetDoorConfiguration(doorConfig.ToArray());
            _doorControlServiceLegacy.SetDoor(doors.ToArray());
        }
    }

}
