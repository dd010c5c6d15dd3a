/*
 * Pushes the hardware setup of one door to an Axis controller through its door, ID point, PACS and
 * IO web services, and reports the result as an event. DownloadHardware takes the generic input,
 * output, reader and door lists and picks the door with ID 0. From it, it builds door timing, lock
 * and monitor settings, reader ID points and access points, plus a REX access point when one
 * exists. These are written in order: doors and ID points first, then access points and
 * configurations, then an access profile and access controller built from the access points read
 * back, and last the IO assignments. Some read-backs are kept in inherited fields (_doors,
 * _accessPoints, _ioAssign, _ioUserAssign), and any exception turns event code SE060 into SE061.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using UCommon.AccessControl;
using UCommon.Enum;
//using UCommon.UWebRequest;
using DalleMex.AxisDoorControlService;
using DalleMex.AxisIdPointService;
using DalleMex.AxisIOService;
using DalleMex.PACSAxisService;
//using static UCommon.Base.UConfigGlobalData;

namespace DalleMex.Axis
{
    /// <summary>
    /// Access controller for the A12x family that marks itself as an A1210Network panel and
    /// replaces the base hardware download with a single-door layout built on the Axis service
    /// clients inherited from AxisAccessController.
    /// </summary>
    class A12xController : AxisAccessController
    {
        /// <summary>
        /// Passes the connection data to the base unchanged; the only added step is setting
        /// PanelType.
        /// </summary>
        public A12xController(int driverId, uint controllerID, string address, int port)
            : base(driverId, controllerID, address, port)
        {
            PanelType = UnityPanelType.A1210Network;
        }

        /// <summary>
        /// Sends one door (ID 0), its contact input, strike output and entry reader, plus matching
        /// reader configurations, to the device, then raises a single event for success or failure.
        /// It uses the inherited service clients and SerialNumber to build every token.
        /// </summary>
        protected override void DownloadHardware(List<Input> inputs, List<Output> outputs, List<Reader> readers, List<UCommon.AccessControl.AccessPoint> doors, List<Programmable> programmables, List<SubController> subcontrollers)
        {
            // The event is built before the try so both paths raise it; SE060 stays on success and
            // the catch swaps it for SE061.
            UCommon.UEventArgs ueArgs = new UCommon.UEventArgs()
            {
                ControllerID = ControllerID,
                SubControllerID = 0,
                Source = UCommon.EventSource.AccessController,
                EventCode = "SE060"
            };

            // Everything from here to the IO write runs in one try, so an exception from any
            // service call or lookup stops the rest of the download and is reported as SE061.
            try
            {
                //Resolve Authentication profile (mobilecredentails) access
                CheckAuthProfiles();

                //Configure an idpoint
                List<IdPoint> idPointList = new List<IdPoint>();
                List<IdPointConfiguration> idPointConfigurationList = new List<IdPointConfiguration>();
                List<IdDataConfiguration> idDataConfigurationList = new List<IdDataConfiguration>();

                //Configure a Door
                List<Door> doorList = new List<Door>();
                List<DoorConfiguration> doorConfigurationList = new List<DoorConfiguration>();

                //Configure a Access Controller, Access points
                List<PACSAxisService.AccessPoint> accessPointList = new List<PACSAxisService.AccessPoint>();
                List<AccessPolicy> accessPolicyList = new List<AccessPolicy>();

                //Configure a io
                _ = this._axisIOService.GetIoInfoList();
                IoAssignment[] ioAssignments = this._axisIOService.GetIoAssignmentList();
                _ = this._axisIOService.GetIoUserInfoList();

                // The tokens of these ID data configurations are attached to every reader ID point
                // configuration built in the reader loop.
                _ = this._axisIDpointService.GetIdDataConfigurationList(null, null, out IdDataConfiguration[] idDataConfigurations);

                // Only the door whose ID is 0 is sent; other entries in doors are not read.
                UCommon.AccessControl.AccessPoint onlyDoor = doors.FirstOrDefault(z => z.ID == 0);

                // The contact input is matched on both DeviceAddress and SubController; with no
                // DoorContact the input stays null.
                Input door_Input = onlyDoor.DoorContact == null ? null : inputs.FirstOrDefault(z => z.DeviceAddress == onlyDoor.DoorContact.DeviceAddress &&
                                                             z.SubController == onlyDoor.DoorContact.SubController);

                // The strike output is found the same way; its Supervision picks the relay state
                // when locked.
                Output door_Output = outputs.FirstOrDefault(z => z.DeviceAddress == onlyDoor.DoorStrike.DeviceAddress &&
                                                                z.SubController == onlyDoor.DoorStrike.SubController);

                // A missing input counts as normally open, as do NONE and SPST_NO; any other
                // supervision type gives false and swaps the two door monitor values below.
                bool normallyOpen = door_Input == null || door_Input.Supervision == SupervisionType.NONE ||
                    door_Input.Supervision == SupervisionType.SPST_NO;

                // Times use ISO 8601 durations "PT{n}S". Example: StrikeDuration 5 with
                // ExtendedStrikeDuration 0 gives AccessTime "PT5S" and ExtendedAccessTime "PT7S";
                // DoorHeldTime 30 with no extended value gives "PT30S" and "PT32S". The token
                // format must match doorToken below and the access point Entity.
                DalleMex.AxisDoorControlService.Door door = new DalleMex.AxisDoorControlService.Door
                {
                    Name = $"Door {onlyDoor.ID}",
                    Description = $"relay",
                    token = $"{SerialNumber}_Door_{onlyDoor.ID}",
                    AccessTime = $"PT{ onlyDoor.StrikeDuration}S",
                    ExtendedAccessTime = (onlyDoor.ExtendedStrikeDuration == 0) ? $"PT{onlyDoor.StrikeDuration + 2}S" : $"PT{onlyDoor.ExtendedStrikeDuration}S",
                    PreAlarmTime = $"PT0S",
                    OpenTooLongTime = $"PT{onlyDoor.DoorHeldTime}S",
                    ExtendedOpenTooLongTime = (onlyDoor.ExtendedDoorHeldTime == 0) ? $"PT{onlyDoor.DoorHeldTime + 2}S" : $"PT{onlyDoor.ExtendedDoorHeldTime}S",
                    HeartbeatInterval = $"PT{600}S",
                    DefaultPriority = "",
                    PriorityConfiguration = ""
                };

                doorList.Add(door);

                // Door settings go to the device as name/value strings. Lock.RelayStateWhenLocked
                // is "Closed" only when the strike output is SPST and "Open" for every other
                // supervision.
                List<AxisDoorControlService.Configuration> doorCfs = new List<AxisDoorControlService.Configuration>()

                {

                    new AxisDoorControlService.Configuration()
                    {
                        // True only when every bit of DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED is
                        // set in DoorFlags.
                        Name = "Lock.LockWhenDoorOpens",
                        Value = ((onlyDoor.DoorFlags & UCommon.UConstants.DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED) == UCommon.UConstants.DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED) ?
                                "true" : "false"
                    },

                    new AxisDoorControlService.Configuration()
                    {
                        Name = "DebounceTime",
                        Value = "0"
                    },

                    new AxisDoorControlService.Configuration()
                    {
                        Name = "Lock.Type",
                        Value = "Relay"
                    },

                    new AxisDoorControlService.Configuration()
                    {
                        Name = "Lock.RelayStateWhenLocked",
                        Value = (door_Output.Supervision == SupervisionType.SPST ) ? "Closed" : "Open"
                    },

                    new AxisDoorControlService.Configuration()
                    {
                        Name = "Lock.BoltOutTime",
                        Value = "0"
                    },

                    new AxisDoorControlService.Configuration()
                    {
                        Name = "Lock.BoltInTime",
                        Value = "0"
                    },

                };

                // Monitor values are sent only when a contact exists. When normally open, an open
                // door reads "Input Open" and a closed one "Input Ground"; otherwise the two are
                // swapped.
                if (onlyDoor.DoorContact != null)
                {
                    doorCfs.Add(new AxisDoorControlService.Configuration()
                    {
                        Name = "DoorMonitor.ValueWhenOpen",
                        Value = normallyOpen ? "Input Open" : "Input Ground"
                    });
                    doorCfs.Add(new AxisDoorControlService.Configuration()
                    {
                        Name = "DoorMonitor.ValueWhenClosed",
                        Value = normallyOpen ? "Input Ground" : "Input Open"
                    });
                }

                // Rebuilt with the same format as door.token so the configuration binds to that
                // door; the schedule configuration token is that value plus "_schedule".
                string doorToken = $"{SerialNumber}_Door_{onlyDoor.ID}";
                DoorConfiguration doorConfiguration = new AxisDoorControlService.DoorConfiguration()
                {
                    Configuration = doorCfs.ToArray(),
                    token = doorToken,
                    DoorScheduleConfiguration = $"{doorToken}_schedule",
                    DeviceUUID = string.Empty
                };

                doorConfigurationList.Add(doorConfiguration);


                // ID point for the entry reader, named from its zero-based address plus one, so
                // address 0 gives "R1" and token "{SerialNumber}_R1". PINs are 4 to 8 digits ended
                // by "#", with a 10-second timeout.
                IdPoint idPoint = new IdPoint()
                {
                    Name = $"R{(onlyDoor.ReaderIn.DeviceAddress + 1)}",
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
                    token = $"{SerialNumber}_R{onlyDoor.ReaderIn.DeviceAddress + 1}"
                };
                idPointList.Add(idPoint);

                // Access point tying the door (Entity) to the reader ID point. For door 0 and
                // reader address 0 its token is "{SerialNumber}_Door_0_Reader1".
                PACSAxisService.AccessPoint sc = new PACSAxisService.AccessPoint()
                {
                    Name = $"Door {onlyDoor.ID} Reader",
                    Description = $"R{onlyDoor.ReaderIn.DeviceAddress + 1}",
                    Action = "Access",
                    Enabled = true,
                    Entity = door.token,
                    IdPointDevice = new PACSAxisService.IdPointDevice[]{
                        new PACSAxisService.IdPointDevice()
                        {
                            // Must equal the ID point token built above, or the access point
                            // refers to a reader that was not created.
                            IdPoint= $"{SerialNumber}_R{onlyDoor.ReaderIn.DeviceAddress + 1}"
                        }
                    },
                    token = $"{SerialNumber}_Door_{onlyDoor.ID}_Reader{onlyDoor.ReaderIn.DeviceAddress + 1}"
                };


                // Profiles depend on the reader's default mode and on whether a REX input exists;
                // a null result leaves AuthenticationProfile unset.
                string[] doorAuthProfiles = GetReaderAuthProfile(mode: onlyDoor.ReaderIn.DefaultReaderMode, containsREX: (onlyDoor.Rex1 != null));
                if (doorAuthProfiles != null)
                {
                    sc.AuthenticationProfile = doorAuthProfiles;
                }
                // Every access point built here is tagged with direction "in".
                List<DalleMex.PACSAxisService.Attribute> attributeList = new List<DalleMex.PACSAxisService.Attribute>(){
                            new PACSAxisService.Attribute() { Name="Direction", Value="in"}
                        };
                sc.Attribute = attributeList.ToArray();

                accessPointList.Add(sc);

                // With a REX input, helpers build an access point, an ID point and an ID point
                // configuration under the assignment name "REX", and each goes into its list so it
                // is written with the reader items.
                if (onlyDoor.Rex1 != null)
                {
                    //Generate a REX/enabler button        
                    string REX_ASSIGN = "REX";
                    PACSAxisService.AccessPoint accessPoint = GenerateRexAccessPoint(onlyDoor, REX_ASSIGN);
                    //Generate a REX/enabler button id point
                    IdPoint rexIdPoint = GenerateRexIdPoint(onlyDoor, REX_ASSIGN);
                    //Generate a REX/enabler button config
                    IdPointConfiguration rexCfg = GenerateRexIdPointConfig(REX_ASSIGN);
                    idPointList.Add(rexIdPoint);
                    accessPointList.Add(accessPoint);
                    idPointConfigurationList.Add(rexCfg);
                }


                // When any reader is Wiegand, RS485_HALF readers are skipped. Example: one Wiegand
                // and one RS485_HALF reader give only the Wiegand configuration; a lone RS485_HALF
                // reader gets one with OSDP. Other interface types never get a configuration.
                bool isReader1Wiegand = readers.Any(z => z.ReaderInterface == ReaderInterfaceType.Wiegand);
                foreach (Reader reader in readers)
                {
                    if (reader.ReaderInterface == ReaderInterfaceType.Wiegand ||
                        (reader.ReaderInterface == ReaderInterfaceType.RS485_HALF && !isReader1Wiegand))
                    {

                        // The reader type value comes from the shared AxisController mapping for
                        // the reader interface.
                        string readerType = AxisController.GetReaderTypeString(reader.ReaderInterface);
                        List<AxisIdPointService.Configuration> idCfgs = new List<AxisIdPointService.Configuration>()
                        {
                            new AxisIdPointService.Configuration()
                            {
                                Name="IdPoint.Reader.Type",
                                Value=readerType
                            },
                            new AxisIdPointService.Configuration()
                            {
                                Name="IdPoint.LED.Type",
                                Value="SingleLED"
                            },
                            new AxisIdPointService.Configuration()
                            {
                                Name="IdPoint.LED.ActiveLevel",
                                Value="ActiveLow"
                            },
                            new AxisIdPointService.Configuration()
                            {
                                Name="IdPoint.Beeper.Type",
                                Value="ActiveLow"
                            },
                            new AxisIdPointService.Configuration()
                            {
                                Name="IdPoint.Tampering.Type",
                                Value="ActiveLow"
                            },
                            new AxisIdPointService.Configuration()
                            {
                                Name="IdPoint.REX.Type",
                                Value="None"
                            },
                            new AxisIdPointService.Configuration()
                            {
                                Name="IdPoint.Keypress.Type",
                                Value="Auto"
                            }
                        };
                        // Half-duplex RS-485 readers also need the protocol, set to OSDP.
                        if (reader.ReaderInterface == ReaderInterfaceType.RS485_HALF)
                        {
                            idCfgs.Add(new AxisIdPointService.Configuration()
                            {
                                Name = "IdPoint.RS-485HD.Protocol",
                                Value = "OSDP"
                            });
                        }
                        // The token uses the same "_R{address+1}" form as the ID point token, so
                        // the configuration applies to the ID point for that reader address.
                        IdPointConfiguration idPointCfg = new IdPointConfiguration()
                        {
                            Configuration = idCfgs.ToArray(),
                            token = $"{SerialNumber}_R{reader.DeviceAddress + 1}",
                            DeviceUUID = "",
                            IdDataConfiguration = idDataConfigurations.Select(x => x.token).ToArray()
                        };
                        idPointConfigurationList.Add(idPointCfg);
                    }
                }

                // Doors and ID points are written first because the access points and
                // configurations written next refer to their tokens.
                _ = this._axisDoorService.SetDoor(doorList.ToArray());
                _ = this._axisIDpointService.SetIdPoint(idPointList.ToArray());

                // The device's door list is stored in the inherited _doors field.
                _ = this._axisDoorService.GetDoorList(null, null, out this._doors);
                // ID points are fetched with a limit of 500.
                _ = this._axisIDpointService.GetIdPointList(500, null, out IdPoint[] idDownloadInfo);

                // Access points are sent before the door and ID point configurations; set results
                // are discarded here and elsewhere, so only exceptions signal failure.
                _ = this._pacsAxisService.SetAccessPoint(accessPointList.ToArray());
                _ = this._axisDoorService.SetDoorConfiguration(doorConfigurationList.ToArray());
                _ = this._axisIDpointService.SetIdPointConfiguration(idPointConfigurationList.ToArray());

                // Access points are read back from the device, so the policies and controller
                // below cover every access point it reports, not only those built in this call.
                _ = this._pacsAxisService.GetAccessPointList(null, null, out this._accessPoints);

                // Each access point gets one policy on the "standard_always" schedule.
                foreach (PACSAxisService.AccessPoint a in this._accessPoints)
                {
                    accessPolicyList.Add(new AccessPolicy() { AccessPoint = a.token, Schedule = new[] { "standard_always" } });
                }

                // The profile uses a fixed name and token, so every download sends it under the
                // same identity.
                AccessProfile accessProfile = new AccessProfile()
                {
                    Name = "rexEnablerAccessProfile",
                    token = "5ae2645fbb8ef92a3466b5c5dd6b4e21",
                    Description = "",

                    AccessPolicy = accessPolicyList.ToArray(),
                    Schedule = new[] { "standard_always" },
                    Enabled = true
                };

                // The profile is written after the policies, which need the read-back access point
                // tokens.
                _ = _pacsAxisService.SetAccessProfile(new[] { accessProfile });

                // Built from the driver and controller IDs, e.g. driver 3 and controller 12 give
                // "3.12".
                string accessControllerName = $"{UCommon.Base.UBaseService.DriverId}.{this.ControllerID}";

                // Lists every access point token read back above; its token uses the serial number
                // in lower case.
                PACSAxisService.AccessController accessController = new PACSAxisService.AccessController()
                {
                    AccessPoint = this._accessPoints.Select(x => x.token).ToArray(),
                    Name = accessControllerName,
                    Description = accessControllerName,
                    token = $"Axis-{SerialNumber.ToLower()} AccessController"
                };

                // The access controller is written once the access points it lists exist on the
                // device.
                _ = this._pacsAxisService.SetAccessController(new PACSAxisService.AccessController[] { accessController });

                // IO users are read again here, after the door, ID point and access settings were
                // written, and are matched to assignments by their usage text.
                IoUserInfo[] ioUsers = this._axisIOService.GetIoUserInfoList();
                foreach (IoAssignment ioAssignment in ioAssignments)
                {
                    // Assignment names are upper-cased before matching; names with no case keep
                    // their existing mode and users.
                    switch (ioAssignment.IoName.ToUpper())

                    {
                        case "RELAY":
                            {
                                ioAssignment.IoMode = "open/closed";
                                // The relay takes the first user whose usage equals "lock_relay",
                                // ignoring case; with none, its users stay as they were.
                                IoUserInfo ioUserInfo = ioUsers.FirstOrDefault(x => x.IoUser.Usage.Equals("lock_relay", StringComparison.InvariantCultureIgnoreCase));

                                if (ioUserInfo != null)
                                {
                                    ioAssignment.IoUser = new IoUser[] { ioUserInfo.IoUser };
                                }
                            }
                            break;

                        case "DPS":
                            {
                                ioAssignment.IoMode = "in:pu/gnd";
                                // Contains is case-sensitive, so only usages with "Monitor" match.
                                // Where never yields null, so no match assigns an empty user
                                // array.
                                IoUserInfo[] ioUserInfos = ioUsers.Where(x => x.IoUser.Usage.Contains("Monitor")).ToArray();

                                if (ioUserInfos != null)
                                {
                                    ioAssignment.IoUser = ioUserInfos.Select(x => x.IoUser).ToArray();
                                }
                            }
                            break;

                        case "REX":
                            {
                                ioAssignment.IoMode = "in:pu/gnd";
                                // Same rule as DPS, for usages containing "REX" in that case.
                                IoUserInfo[] ioUserInfos = ioUsers.Where(x => x.IoUser.Usage.Contains("REX")).ToArray();
                                if (ioUserInfos != null)
                                {
                                    ioAssignment.IoUser = ioUserInfos.Select(x => x.IoUser).ToArray();
                                }
                            }
                            break;

                        case "READER_TAMPER":
                            {
                                ioAssignment.IoMode = "in:pu/gnd";
                                // Matches a usage equal to "tampering" after lower-casing, so any
                                // casing of that word works.
                                IoUserInfo ioUserInfo = ioUsers.FirstOrDefault(x => x.IoUser.Usage.ToLower() == "tampering");

                                if (ioUserInfo != null)
                                {
                                    ioAssignment.IoUser = new IoUser[] { ioUserInfo.IoUser };
                                }
                            }
                            break;

                        case "BUZZER":
                            {
                                ioAssignment.IoMode = "out:pu/gnd";
                                // The buzzer is driven by the user whose usage lower-cases to
                                // "beeper".
                                IoUserInfo ioUserInfo = ioUsers.FirstOrDefault(x => x.IoUser.Usage.ToLower() == "beeper");

                                if (ioUserInfo != null)
                                {
                                    ioAssignment.IoUser = new IoUser[] { ioUserInfo.IoUser };
                                }
                            }
                            break;

                        case "LED1":
                            {
                                ioAssignment.IoMode = "out:pu/gnd";
                                // LED1 is driven by the user whose usage lower-cases to
                                // "ledsingle".
                                IoUserInfo ioUserInfo = ioUsers.FirstOrDefault(x => x.IoUser.Usage.ToLower() == "ledsingle");

                                if (ioUserInfo != null)
                                {
                                    ioAssignment.IoUser = new IoUser[] { ioUserInfo.IoUser };
                                }
                            }
                            break;

                        case "WIEGAND1":

                            {
                                ioAssignment.IoMode = "wiegand";
                                // In this case the upper-cased name always contains "1", so the
                                // lookup is for the IO user named R1 with usage "wiegand".
                                string readerAddress = (ioAssignment.IoName.Contains("1") ? "R1" : "R2");
                                IoUserInfo ioUserInfo = ioUsers.FirstOrDefault(x => x.Name == readerAddress && x.IoUser.Usage.ToLower() == "wiegand");

                                if (ioUserInfo != null)
                                {
                                    ioAssignment.IoUser = new IoUser[] { ioUserInfo.IoUser };
                                }
                                break;
                            }
                    }
                }

                // Edited assignments are written back, then both lists are re-read so the cached
                // fields hold what the device now reports.
                _ = this._axisIOService.SetIoAssignment(ioAssignments);

                this._ioAssign = this._axisIOService.GetIoAssignmentList();
                this._ioUserAssign = this._axisIOService.GetIoUserInfoList();
            }
            catch (Exception ex)
            {
                // The exception is logged and the event is still raised below, with the failure
                // code.
                Logger.Error(ex);
                ueArgs.EventCode = "SE061";
            }
            // The timestamp is taken after the work, so it marks when the download finished or
            // failed.
            ueArgs.EventTime = DateTime.Now;
            RaiseEvent(ueArgs);
        }
    }
}
