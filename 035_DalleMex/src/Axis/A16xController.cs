/*
 * Builds the full Axis configuration for an A16x controller from the driver's door, input, output
 * and reader lists, and downloads it in one pass. DownloadHardware turns each door into Axis
 * doors, door configurations, id points and access points, and turns each reader into an id point
 * configuration. It sends these in batches, then reads back the device's doors and access points.
 * With those it builds an access profile and an access controller, and maps every physical IO
 * assignment to the matching IO users. The resulting device lists are cached in inherited fields,
 * and the outcome is reported as a single system event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using UCommon;
using UCommon.AccessControl;
using UCommon.Enum;
using DalleMex.AxisDoorControlService;
using DalleMex.AxisIdPointService;
using DalleMex.AxisIOService;
using DalleMex.PACSAxisService;

namespace DalleMex.Axis
{
   /// <summary>
   /// Axis A1610 Controller object definition
   /// </summary>
   internal class A16xController : AxisAccessController
   {
      #region - Constructors -

      /// <summary>
      /// Instantiates an instance of the class.
      /// </summary>
      /// <param name="driverID">Driver Identification number</param>
      /// <param name="controllerID">Controller identification number</param>
      /// <param name="address">Controller Ip Address</param>
      /// <param name="port">Controller port</param>
      public A16xController(int driverID, uint controllerID, string address, int port)
         : base(driverID, controllerID, address, port)
      {
         // Every instance reports this panel type, whatever model is actually at the address.
         this.PanelType = UnityPanelType.AxisA1601;
      }

      #endregion

      #region - Methods -

      /// <summary>
      /// Downloads all hardware to the controller
      /// </summary>
      /// <param name="inputs"></param>
      /// <param name="outputs"></param>
      /// <param name="readers"></param>
      /// <param name="doors"></param>
      /// <param name="programmables"></param>
      /// <param name="subcontrollers"></param>
      protected override void DownloadHardware(List<Input> inputs, List<Output> outputs, List<Reader> readers, List<UCommon.AccessControl.AccessPoint> doors, List<Programmable> programmables, List<SubController> subcontrollers)
      {
         // One event describes the whole download. It keeps SE060 unless the catch block replaces
         // it with SE061, and the finally block raises it in both cases.
         var args = new UEventArgs() { ControllerID = this.ControllerID, SubControllerID = 0, Source = EventSource.SYSTEM_EVENT, EventCode = "SE060" };

         try
         {
            // Runs before the per-door loop, so it runs before any GetReaderAuthProfile call
            // below.
            CheckAuthProfiles();

            // These lists collect objects from every door and reader so that each kind can be sent
            // to the device in one batch call.
            var axisDoors = new List<Door>();
            var doorConfigurations = new List<AxisDoorControlService.DoorConfiguration>();
            var accessPoints = new List<PACSAxisService.AccessPoint>();
            var accessPolicies = new List<AccessPolicy>();
            var idPoints = new List<IdPoint>();
            var idPointConfigurations = new List<IdPointConfiguration>();

            _axisIOService.GetIoInfoList();
            // The device's current IO assignments are read here, edited in place in the loop at
            // the end, and then written back as a whole.
            var ioAssignments = _axisIOService.GetIoAssignmentList();
            _axisIOService.GetIoUserInfoList();
            // Every reader configuration built below receives the tokens of all these id data
            // configurations.
            _axisIDpointService.GetIdDataConfigurationList(null, null, out var idDataConfigurations);
            foreach (var door in doors)
            {
               // Only DOOR and MONITOR_ONLY entries produce Axis objects; any other access
               // configuration type is passed over.
               switch (door.APConfigType)
               {
                  case AccessConfigType.DOOR:
                     {
                        // Null when the door has no contact, or when no input matches the
                        // contact's address and subcontroller.
                        var supervision = door.DoorContact == null ? null : inputs.FirstOrDefault(z => z.DeviceAddress == door.DoorContact.DeviceAddress && z.SubController == door.DoorContact.SubController);

                        // Each door's strike must match an output with the same address and
                        // subcontroller. The strike's Supervision is read a few lines below, so a
                        // missing match throws and the download ends with SE061.
                        var strike = outputs.FirstOrDefault(z => z.DeviceAddress == door.DoorStrike.DeviceAddress && z.SubController == door.DoorStrike.SubController);
                        // A missing supervision input counts as normally open, the same as NONE or
                        // NORMAL_OPEN.
                        var isNormalOpenContact = supervision == null || supervision.Supervision == SupervisionType.NONE || supervision.Supervision == SupervisionType.NORMAL_OPEN;

                        // Times use ISO 8601 duration strings. An extended time of zero falls back
                        // to the base time plus two seconds: StrikeDuration 5 with
                        // ExtendedStrikeDuration 0 gives "PT7S". Description "relay{n}" is later
                        // matched case-insensitively against RELAY1/RELAY2, so a strike at address
                        // 0 gives "relay1". The token is reused as the door configuration token
                        // and as the access point's Entity.
                        var axisDoor = new Door
                        {
                           Name = $"Door {door.ID}",
                           Description = $"relay{door.DoorStrike.DeviceAddress + 1}",
                           token = $"{this.SerialNumber}_Door_{door.ID}",
                           AccessTime = $"PT{door.StrikeDuration}S",
                           ExtendedAccessTime = door.ExtendedStrikeDuration != 0 ? $"PT{door.ExtendedStrikeDuration}S" : $"PT{door.StrikeDuration + 2}S",
                           PreAlarmTime = $"PT{0}S",
                           OpenTooLongTime = $"PT{door.DoorHeldTime}S",
                           ExtendedOpenTooLongTime = door.ExtendedDoorHeldTime != 0 ? $"PT{door.ExtendedDoorHeldTime}S" : $"PT{door.DoorHeldTime + 2}S",
                           HeartbeatInterval = $"PT{600}S",
                           DefaultPriority = "",
                           PriorityConfiguration = "",
                        };
                        axisDoors.Add(axisDoor);

                        //DOOR CONFIGURATION START
                        var doorConfigs = new List<AxisDoorControlService.Configuration>
                        {
                           new AxisDoorControlService.Configuration { Name = "Lock.LockWhenDoorOpens", Value = (door.DoorFlags & UConstants.DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED ) == UConstants.DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED ? "true" : "false" },
                           new AxisDoorControlService.Configuration { Name = "DebounceTime", Value = "0" },
                           new AxisDoorControlService.Configuration { Name = "Lock.Type", Value = "Relay" },
                           new AxisDoorControlService.Configuration { Name = "Lock.RelayStateWhenLocked", Value = strike.Supervision == SupervisionType.NORMAL_CLOSED ? "Closed" : "Open" },
                           new AxisDoorControlService.Configuration { Name = "Lock.BoltOutTime", Value = "0" },
                           new AxisDoorControlService.Configuration { Name = "Lock.BoltInTime", Value = "0" }
                        };

                        // Door monitor settings are added only when there is a contact. A normally
                        // open contact reads "Input Open" when the door is open and "Input Ground"
                        // when it is closed; any other contact reverses the pair.
                        if (door.DoorContact != null)
                        {
                           doorConfigs.Add(new AxisDoorControlService.Configuration { Name = "DoorMonitor.ValueWhenOpen", Value = !isNormalOpenContact ? "Input Ground" : "Input Open" });
                           doorConfigs.Add(new AxisDoorControlService.Configuration { Name = "DoorMonitor.ValueWhenClosed", Value = isNormalOpenContact ? "Input Ground" : "Input Open" });
                        }

                        // Matching the door's own token is what ties this configuration to the
                        // door created above.
                        var dConfigToken = $"{this.SerialNumber}_Door_{door.ID}";

                        var doorConfig = new AxisDoorControlService.DoorConfiguration
                        {
                           Configuration = doorConfigs.ToArray(),
                           token = dConfigToken,
                           DeviceUUID = string.Empty,
                           DoorScheduleConfiguration = $"{dConfigToken}_schedule"
                        };
                        doorConfigurations.Add(doorConfig);

                        // The token "{serial}_R{n}" is the same one each reader's configuration
                        // uses further down, so the configuration lands on this id point. A reader
                        // at address 1 becomes "R2".
                        var idPoint = new IdPoint
                        {
                           Name = $"R{door.ReaderIn.DeviceAddress + 1}",
                           Action = "Access",
                           Area = "",
                           MinPINSize = 4,
                           MaxPINSize = 8,
                           EndOfPIN = "#",
                           MaxPINSizeSpecified = true,
                           MinPINSizeSpecified = true,
                           Timeout = $"PT{10}S",
                           HeartbeatInterval = "",
                           Location = "",
                           token = $"{this.SerialNumber}_R{door.ReaderIn.DeviceAddress + 1}"
                        };
                        idPoints.Add(idPoint);

                        // The access point links the inbound reader's id point to this door's
                        // token.
                        var accessPoint = new PACSAxisService.AccessPoint
                        {
                           Name = $"Door {door.ID} Reader",
                           Description = $"R{door.ReaderIn.DeviceAddress + 1}",
                           Action = "Access",
                           Enabled = true,
                           Entity = axisDoor.token,                           
                           IdPointDevice = new IdPointDevice[] { new IdPointDevice { IdPoint = $"{this.SerialNumber}_R{door.ReaderIn.DeviceAddress + 1}" } },
                           token = $"{this.SerialNumber}_Door_{door.ID}_Reader{door.ReaderIn.DeviceAddress + 1}"
                        };

                        // A profile is attached only when one is returned. The choice depends on
                        // the reader's default mode and on whether the door has a REX input.
                        var profile = GetReaderAuthProfile(door.ReaderIn.DefaultReaderMode, door.Rex1 != null);
                        if (profile != null) accessPoint.AuthenticationProfile = profile;

                        var attributes = new List<PACSAxisService.Attribute>
                        {
                           new PACSAxisService.Attribute { Name = "Direction", Value = "in" }
                        };
                        accessPoint.Attribute = attributes.ToArray();

                        accessPoints.Add(accessPoint);
                        //REx
                        if (door.Rex1 != null)
                        {
                           // Maps the REX input address to an IO pin: addresses 0 and 1 become IO5
                           // and IO6, and addresses 2 and 3 become IO11 and IO12. For example,
                           // address 2 gives 2 + 9 = 11, so "IO11". The IO5/IO6/IO11/IO12 case at
                           // the end reverses this mapping.
                           var ioAssignmentToken = $"IO{(door.Rex1.DeviceAddress >= 2 ? door.Rex1.DeviceAddress + 9 : door.Rex1.DeviceAddress + 5)}";
                           var rexAccessPoint = GenerateRexAccessPoint(door, ioAssignmentToken);
                           var rexIdPoint = GenerateRexIdPoint(door, ioAssignmentToken);
                           var rexIdPointConfiguration = GenerateRexIdPointConfig(ioAssignmentToken);

                           idPoints.Add(rexIdPoint);
                           accessPoints.Add(rexAccessPoint);
                           idPointConfigurations.Add(rexIdPointConfiguration);
                        }

                        break;
                     }
                  // A monitor-only entry adds a reader and an "out" access point to its master
                  // door and creates no door of its own. The master is the door whose inbound
                  // reader address equals MasterAP, and it must exist, because its ID is read
                  // directly.
                  case AccessConfigType.MONITOR_ONLY:
                     {
                        // Every entry in doors is expected to have a ReaderIn here, because the
                        // lambda reads ReaderIn on each candidate.
                        var masterDoor = doors.FirstOrDefault(z => z.ReaderIn.DeviceAddress == door.MasterAP);
                        var tDoorToken = $"{this.SerialNumber}_Door_{masterDoor.ID}";

                        var idPoint = new IdPoint
                        {
                           Name = $"R{door.ReaderIn.DeviceAddress + 1}",
                           Action = "Access",
                           Area = "",
                           MinPINSize = 4,
                           MaxPINSize = 8,
                           EndOfPIN = "#",
                           MaxPINSizeSpecified = true,
                           MinPINSizeSpecified = true,
                           Timeout = $"PT{10}S",
                           HeartbeatInterval = "",
                           Location = "",
                           token = $"{this.SerialNumber}_R{door.ReaderIn.DeviceAddress + 1}"
                        };
                        idPoints.Add(idPoint);

                        var accessPoint = new PACSAxisService.AccessPoint
                        {
                           Name = $"Door {door.ID} Reader",
                           Description = $"R{door.ReaderIn.DeviceAddress + 1}",
                           Action = "Access",
                           Enabled = true,
                           Entity = tDoorToken,
                           IdPointDevice = new IdPointDevice[] { new IdPointDevice { IdPoint = $"{this.SerialNumber}_R{door.ReaderIn.DeviceAddress + 1}" } },
                           token = $"{this.SerialNumber}_Door_{door.ID}_Reader{door.ReaderIn.DeviceAddress + 1}"
                        };

                        // The REX check applies to this entry's own Rex1, but no REX id point or
                        // access point is generated in this case.
                        var profile = GetReaderAuthProfile(door.ReaderIn.DefaultReaderMode, door.Rex1 != null);
                        if (profile != null) accessPoint.AuthenticationProfile = profile;

                        var attributes = new List<PACSAxisService.Attribute>
                        {
                           new PACSAxisService.Attribute { Name = "Direction", Value = "out" }
                        };
                        accessPoint.Attribute = attributes.ToArray();

                        accessPoints.Add(accessPoint);
                        break;
                     }
               }
            }
            // Each reader gets a configuration whether or not a door uses it; only the reader type
            // and, for RS485HD, the OSDP protocol differ from one reader to the next.
            foreach (var reader in readers)
            {
               var readerType = GetReaderTypeString(reader.ReaderInterface);
               var config = new List<AxisIdPointService.Configuration>
               {
                  new AxisIdPointService.Configuration{ Name = "IdPoint.Reader.Type", Value = readerType},
                  new AxisIdPointService.Configuration{ Name = "IdPoint.LED.Type", Value = "SingleLED"},
                  new AxisIdPointService.Configuration{ Name = "IdPoint.LED.ActiveLevel", Value = "ActiveLow"},
                  new AxisIdPointService.Configuration{ Name = "IdPoint.Beeper.Type", Value = "ActiveLow"},
                  new AxisIdPointService.Configuration{ Name = "IdPoint.Tampering.Type", Value = "ActiveLow"},
                  new AxisIdPointService.Configuration{ Name = "IdPoint.REX.Type", Value = "None"},
                  new AxisIdPointService.Configuration{ Name = "IdPoint.Keypress.Type", Value = "Auto"}
               };
               
               if (reader.ReaderInterface == ReaderInterfaceType.RS485HD_READER)
               {
                  config.Add(new AxisIdPointService.Configuration { Name = "IdPoint.RS-485HD.Protocol", Value = "OSDP" });
               }

               var idpoint = new IdPointConfiguration
               {
                  Configuration = config.ToArray(),
                  token = $"{this.SerialNumber}_R{reader.DeviceAddress + 1}",
                  DeviceUUID = "",
                  IdDataConfiguration = idDataConfigurations.Select(x => x.token).ToArray()
               };
               idPointConfigurations.Add(idpoint);
            }
            // DOWNLOAD HARDWARE
            _axisDoorService.SetDoor(axisDoors.ToArray());
            _axisIDpointService.SetIdPoint(idPoints.ToArray());
            // The device's door list is kept in a field. The IO loop below looks doors up by
            // Description and by Name in this list rather than in the locally built objects.
            _axisDoorService.GetDoorList(null, null, out _doors);
            _axisIDpointService.GetIdPointList(500, null, out var axisPoints);
            // The access points are sent only after the doors and id points that their Entity and
            // IdPointDevice tokens refer to.
            _pacsAxisService.SetAccessPoint(accessPoints.ToArray());
            _axisDoorService.SetDoorConfiguration(doorConfigurations.ToArray());
            _axisIDpointService.SetIdPointConfiguration(idPointConfigurations.ToArray());
            // The access point list read back from the device, not the local list, drives the
            // policies and the access controller below.
            _pacsAxisService.GetAccessPointList(null, null, out _accessPoints);
            // Each access point on the device gets a policy on the "standard_always" schedule, and
            // all of these policies go into the single profile below.
            foreach (var point in _accessPoints)
            {
               accessPolicies.Add(new AccessPolicy { AccessPoint = point.token, Schedule = new string[] { "standard_always" } });
            }
            // DOWNLOAD HARDWARE END

            var accessProfile = new AccessProfile
            {
               Name = "rexEnablerAccessProfile",
               token = "5ae2645fbb8ef92a3466b5c5dd6b4e21",
               Description = "",
               AccessPolicy = accessPolicies.ToArray(),
               Schedule = new string[] { "standard_always" },
               Enabled = true
            };
            _pacsAxisService.SetAccessProfile(new AccessProfile[] { accessProfile });
            // Combines the driver id and the controller id, e.g. driver 3 and controller 12 give
            // "3.12".
            var accessControllerName = $"{UCommon.Base.UBaseService.DriverId}.{base.ControllerID}";
            var accessController = new AccessController
            {
               AccessPoint = _accessPoints.Select(x => x.token).ToArray(),
               Name = accessControllerName,
               Description = accessControllerName,
               token = $"Axis-{this.SerialNumber.ToLower()} AccessController"
            };
            _pacsAxisService.SetAccessController(new AccessController[] { accessController });

            // IO users are read after the doors, id points and access points have been set, so the
            // lookups below see the users belonging to those objects.
            var ioUsers = _axisIOService.GetIoUserInfoList();
            foreach (var ioAssign in ioAssignments)
            {
               // Upper-casing lets the case labels match names reported in any letter case. An
               // assignment that fits no case is left as read and still written back at the end.
               var assignmentName = ioAssign.IoName.ToUpper();
               switch (assignmentName)
               {
                  case "RELAY1":
                  case "RELAY2":
                     {
                        // The mode is set before the lookups, so a relay with no matching door or
                        // lock user still has its mode changed when the list is written back.
                        ioAssign.IoMode = "open/closed";
                        // Matches the "relay{n}" description given to each door, so RELAY1 pairs
                        // with the door whose strike address is 0.
                        var tDoor = _doors.FirstOrDefault(x => x.Description.Equals(assignmentName, StringComparison.InvariantCultureIgnoreCase));
                        if (tDoor == null) continue;
                        // Only the door's "lock_relay" user is bound to the relay.
                        var ioUser = ioUsers.FirstOrDefault(x => x.IoUser.token == tDoor.token && x.IoUser.Usage.Equals("lock_relay", StringComparison.InvariantCultureIgnoreCase));
                        if (ioUser == null) continue;
                        ioAssign.IoUser = new IoUser[] { ioUser.IoUser };
                        break;
                     }
                  case "IO1":
                  case "IO2":
                  case "IO3":
                  case "IO4":
                     {
                        // Plain inputs receive every IO user whose name equals the pin name.
                        var ioUser = ioUsers.Where(x => x.Name == assignmentName).ToArray();
                        ioAssign.IoMode = "inout:pu/gnd";
                        ioAssign.IoUser = ioUser.Select(x => x.IoUser).ToArray();
                        break;
                     }
                  case "IO5":
                  case "IO6":
                  case "IO11":
                  case "IO12":
                     {
                        ioAssign.IoMode = "inout:pu/gnd";
                        // Strips the "IO" prefix and inverts the REX pin mapping: IO5 and IO6 give
                        // 5 - 5 = 0 and 6 - 5 = 1, while IO11 and IO12 give 11 - 9 = 2 and 12 - 9
                        // = 3.
                        var deviceAddress = uint.Parse(assignmentName.Substring(2));
                        deviceAddress = deviceAddress <= 6 ? deviceAddress - 5 : deviceAddress - 9;
                        // A REX on this address takes priority; a door contact is used only when
                        // no door has a REX at that address.
                        var tDoor = doors.FirstOrDefault(x => x.Rex1 != null && x.Rex1.DeviceAddress == deviceAddress);
                        if (tDoor != null)
                        {
                           var ioUser = ioUsers.Where(x => x.Name == assignmentName).ToArray();
                           ioAssign.IoUser = ioUser.Select(x => x.IoUser).ToArray();
                        }
                        else
                        {
                           // For a contact, the device door is found by the "Door {ID}" name given
                           // above, and all of that door's IO users whose usage contains "Monitor"
                           // are bound to the pin.
                           tDoor = doors.FirstOrDefault(x => x.DoorContact != null && x.DoorContact.DeviceAddress == deviceAddress);
                           if (tDoor == null) continue;
                           var axisDoor = _doors.FirstOrDefault(z => z.Name.Equals($"Door {tDoor.ID}", StringComparison.InvariantCultureIgnoreCase));
                           if (axisDoor == null) continue;
                           var doorToken = axisDoor.token;
                           var monitors = ioUsers.Where(x => x.IoUser.token.Equals(doorToken, StringComparison.InvariantCultureIgnoreCase) && x.IoUser.Usage.Contains("Monitor")).ToArray();
                           if (monitors == null) continue;
                           ioAssign.IoUser = monitors.Select(x => x.IoUser).ToArray();
                        }
                        break;
                     }
                  case "IO7"/*READER1 TAMPER*/:
                  case "IO9"/*READER2 TAMPER*/:
                     {
                        ioAssign.IoMode = "inout:pu/gnd";
                        // IO7 is reader 1's tamper pin and IO9 is reader 2's, and each is bound to
                        // that reader's "tampering" user.
                        var readerAddress = assignmentName.Equals("IO7") ? "R1" : "R2";
                        var ioUser = ioUsers.FirstOrDefault(x => x.Name == readerAddress && x.IoUser.Usage.ToLower() == "tampering");
                        if (ioUser == null) continue;
                        ioAssign.IoUser = new IoUser[] { ioUser.IoUser };
                        break;
                     }
                  case "IO8"/*READER1 BEEPER*/:
                  case "IO10"/*READER2 BEEPER*/:
                     {
                        ioAssign.IoMode = "inout:pu/gnd";
                        // IO8 maps to R1 and IO10 to R2, and each is bound to that reader's
                        // "beeper" user.
                        var readerAddress = assignmentName.Contains("IO8") ? "R1" : "R2";
                        var ioUser = ioUsers.FirstOrDefault(x => x.Name == readerAddress && x.IoUser.Usage.ToLower() == "beeper");
                        if (ioUser == null) continue;
                        ioAssign.IoUser = new IoUser[] { ioUser.IoUser };
                        break;
                     }
                  case "O1"/*READER1 LED*/:
                  case "O3"/*READER2 LED*/:
                     {
                        ioAssign.IoMode = "out:pu/gnd";
                        // "O1" contains "1", so it maps to R1; "O3" contains neither "1" nor "2",
                        // so it maps to R2.
                        var readerAddress = assignmentName.Contains("1") || assignmentName.Contains("2") ? "R1" : "R2";
                        var ioUser = ioUsers.FirstOrDefault(x => x.Name == readerAddress && x.IoUser.Usage.ToLower() == "ledsingle");
                        if (ioUser == null) continue;
                        ioAssign.IoUser = new IoUser[] { ioUser.IoUser };
                        break;
                     }
                  case "WIEGAND1":
                  case "WIEGAND2":
                     {
                        ioAssign.IoMode = "wiegand";
                        // WIEGAND1 binds to R1's Wiegand user and WIEGAND2 to R2's.
                        var readerAddress = assignmentName.Contains("1") ? "R1" : "R2";
                        var ioUser = ioUsers.FirstOrDefault(x => x.Name == readerAddress && x.IoUser.Usage.ToLower() == "wiegand");
                        if (ioUser == null) continue;
                        ioAssign.IoUser = new IoUser[] { ioUser.IoUser };
                        break;
                     }
               }
            }
            // The whole list is written back, including assignments that no case changed. The
            // device's assignments and IO users are then cached in fields for later use.
            _axisIOService.SetIoAssignment(ioAssignments);
            _ioAssign = _axisIOService.GetIoAssignmentList();
            _ioUserAssign = _axisIOService.GetIoUserInfoList();
         }
         catch (Exception ex)
         {
            // Any failure in the steps above stops the rest of the download; it is logged and
            // marks the event as SE061.
            this.Logger.Error(ex);
            args.EventCode = "SE061";
         }
         finally
         {
            // The event is stamped and raised whether the download succeeded or failed.
            args.EventTime = DateTime.Now;
            RaiseEvent(args);
         }
      }

      #endregion
   }
}
