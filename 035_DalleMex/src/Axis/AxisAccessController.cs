/*
 * Adds access-control operations to an Axis controller driver, built on inherited state: ID point
 * and door service clients, the door list `_doors`, `SerialNumber` and `PanelType`. Incoming
 * commands are dispatched to user, card-format, reader-mode and schedule operations. Card formats
 * become bit-field maps that are written to the device and then attached to every reader ID point.
 * Door schedules are written under the key "<door token>_schedule", which `TimeScheduleCommand`
 * later looks up to find which doors follow a given time schedule. Three builders produce the REX
 * access point, ID point and ID point configuration, all linked by one token, alongside a static
 * set of authentication profiles.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Data;
using System.IO.Ports;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using UCommon;
using UCommon.Base;
//using UCommon.Configuration;
using UCommon.Enum;
using UCommon.AccessControl;
//using UCommon.Extensions;

namespace DalleMex.Axis
{
    /// <summary>
    /// Abstract layer between `AxisController` and concrete Axis panel drivers; it overrides
    /// command dispatch and adds card-format, schedule and REX helpers that share the inherited
    /// service clients.
    /// </summary>
    internal abstract class AxisAccessController : AxisController
    {
        /// <summary>
        /// The controller ID, address and port go to the base class; only the driver ID is kept
        /// here, and it appears in `SetDoorSchedule`'s error log.
        /// </summary>
        public AxisAccessController(int driverId, uint controllerID, string address, int port)
            : base(controllerID, address, port)
        {
            DriverID = driverId;

        }

        /// <summary>
        /// The body is empty, so calling `Connect` on this type does no connection work of its own.
        /// </summary>
        public override void Connect()
        {
            
        }

        /// <summary>
        /// Adds a Card Format 
        /// </summary>
        /// <param name="formats"></param>
        protected void AddOrModifyCardFormats(List<CardFormat> formats)
        {
            // Replaces the device's whole set of ID data configurations and then re-points every
            // reader at the new set. Formats with `NumBits` of 0 or less are skipped, so an empty
            // or all-zero list leaves the device with no card formats and readers with an empty
            // list. One try covers every step, so if an exception comes after the removal, the old
            // formats stay removed and the new ones may not be written; the exception is only
            // logged.
            var iddataconfigs = new List<AxisIdPointService.IdDataConfiguration>();
            try
            {
                var currentDataConfigs = new List<string>();
                AxisIdPointService.IdDataConfiguration[] currentConfigs;
                // Lists every configuration now on the device so that all of them can be removed
                // in one call below.
                _axisIDpointService.GetIdDataConfigurationList(null, null, out currentConfigs);
                foreach (var config in currentConfigs)
                {
                    currentDataConfigs.Add(config.token);
                }
                // Skips the remove call when the device has nothing to remove.
                if (currentDataConfigs.Count > 0)
                {
                    _axisIDpointService.RemoveIdDataConfiguration(currentDataConfigs.ToArray());
                }
                // `CardFormat` offsets are 0-based and device maps are 1-based inclusive ranges.
                // For example, a 26-bit format with even parity at offset 0 (1 bit), facility at
                // offset 1 (8 bits), card number at offset 9 (16 bits) and odd parity at offset 25
                // (1 bit) gives the maps "1", "2-9", "10-25" and "26".
                foreach (var cardformat in formats)
                {
                    if (cardformat.NumBits > 0)
                    {
                        // Name and token come only from the format ID, for example ID 5 gives the
                        // token "card_format_5"; the device returns the tokens actually used from
                        // `SetIdDataConfiguration`.
                        var NewIdDataConfig = new AxisIdPointService.IdDataConfiguration()
                        {
                            Name = string.Format("card format {0}", cardformat.ID),
                            token = string.Format("card_format_{0}", cardformat.ID),
                            Description = string.Format("card format {0}", cardformat.ID),
                        };
                        var fieldMaps = new List<AxisIdPointService.IdDataFieldMap>();
                        NewIdDataConfig.InputBitlength = cardformat.NumBits;
                        // parity bits are audited before other fields
                        if (cardformat.EvenParityBits == 1)
                        {
                            // A single parity bit is written as a bare position, for example
                            // offset 0 gives "1", not a range such as "1-1".
                            fieldMaps.Add(new AxisIdPointService.IdDataFieldMap()
                            {
                                Map = (cardformat.EvenParityOffset + 1).ToString(),
                                Name = "ParityEven",
                                Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int,
                            });
                        }
                        else if (cardformat.EvenParityBits > 1)
                        {
                            fieldMaps.Add(new AxisIdPointService.IdDataFieldMap()
                            {
                                Map = string.Format("{0}-{1}", cardformat.EvenParityOffset + 1,
                                    cardformat.EvenParityOffset + cardformat.EvenParityBits),
                                Name = "ParityEven",
                                Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int
                            });
                        }
                        // The FacilityCode field exists only when the format has facility bits;
                        // the "NoFacility" profiles in `AxisConstants` omit a FacilityCode factor
                        // to match such formats.
                        if (cardformat.FacilityCodeBits > 0)
                        {
                            fieldMaps.Add(new AxisIdPointService.IdDataFieldMap()
                            {
                                Map = string.Format("{0}-{1}", cardformat.FacilityCodeOffset + 1,
                                    cardformat.FacilityCodeOffset + cardformat.FacilityCodeBits),
                                Name = "FacilityCode",
                                Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int
                            });
                        }
                        // CardNr is added for every format with no check on `CardNumberBits`; the
                        // field names used here (ParityEven, FacilityCode, CardNr, ParityOdd, VIP)
                        // are the `IdDataName` values the authentication profiles refer to.
                        fieldMaps.Add(new AxisIdPointService.IdDataFieldMap()
                        {
                            Map = string.Format("{0}-{1}", cardformat.CardNumberOffset + 1,
                                cardformat.CardNumberOffset + cardformat.CardNumberBits),
                            Name = "CardNr",
                            Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int
                        });
                        // parity bits are audited after other fields
                        if (cardformat.OddParityBits == 1)
                        {
                            fieldMaps.Add(new AxisIdPointService.IdDataFieldMap()
                            {
                                Map = (cardformat.OddParityOffset + 1).ToString(),
                                Name = "ParityOdd",
                                Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int,
                            });
                        }
                        else if (cardformat.OddParityBits > 1)
                        {
                            fieldMaps.Add(new AxisIdPointService.IdDataFieldMap()
                            {
                                Map = string.Format("{0}-{1}", cardformat.OddParityOffset + 1,
                                    cardformat.OddParityOffset + cardformat.OddParityBits),
                                Name = "ParityOdd",
                                Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int
                            });
                        }
                        // map VIP as last bit
                        fieldMaps.Add(new AxisIdPointService.IdDataFieldMap()
                        {
                            Map = "x1",
                            Name = "VIP",
                            Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int,
                        });
                        // The field order is parity-even, facility, card number, parity-odd and
                        // then VIP, as the earlier comments describe.
                        NewIdDataConfig.IdDataFieldMap = fieldMaps.ToArray();

                        iddataconfigs.Add(NewIdDataConfig);
                    }
                }

                // When no format qualifies, no set call is made and readers receive an empty token
                // array, which detaches them from all card formats.
                string[] newCardFormats = (iddataconfigs.Count == 0) ? new string[0] : _axisIDpointService.SetIdDataConfiguration(iddataconfigs.ToArray());
                // update the readers with the renewd iddataconfigs
                AxisIdPointService.IdPointConfiguration[] ipconfigs;
                _axisIDpointService.GetIdPointConfigurationList(null, null, out ipconfigs);
                // Keeps only ID points whose "IdPoint.Reader.Type" is present and not "none" in
                // any letter case. REX points built by `GenerateRexIdPointConfig` carry "None", so
                // they are never given card formats.
                var listIds = ipconfigs
                    .Where(x =>
                        x.Configuration.Any(
                            y => y.Name.Equals("IdPoint.Reader.Type", StringComparison.InvariantCultureIgnoreCase) && !y.Value.Equals("none", StringComparison.InvariantCultureIgnoreCase)))
                    .ToList();
                if (listIds != null && listIds.Count() > 0)
                {
                    // Each selected reader's format list is replaced outright by the full set of
                    // new tokens, not merged with what it had.
                    listIds.ForEach(z => z.IdDataConfiguration = newCardFormats);
                }
                if (listIds.Count > 0)
                {
                    // All changed readers are written back in one call, and only when at least one
                    // reader was found.
                    _axisIDpointService.SetIdPointConfiguration(listIds.ToArray());
                }
            }
            catch (Exception ex)
            {
                // The error is logged and swallowed, so the command processor carries on as if the
                // change succeeded.
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Routes access-control commands to the helpers in this class by reading fixed parameter
        /// keys, and passes anything else to the base class. Direct casts throw on a missing key or
        /// wrong type, and that error is caught and logged below; the `as` casts instead pass null
        /// on to the helper.
        /// </summary>
        protected override void ProcessSingleCommand(UCommand cmd)
        {
            try
            {
                switch (cmd.CommandType)
                {
                    // Control Users
                    case UCommandType.UncacheUsers:
                        // Uncache and cache both go through `AddOrModifyUsers`; the boolean flag
                        // is the only difference between the two calls.
                        var uncacheusers = (List<Personnel>)cmd.Parameters["users"];
                        AddOrModifyUsers(uncacheusers, true);
                        break;
                    case UCommandType.CacheUsers:
                        var cacheusers = (List<Personnel>)cmd.Parameters["users"];
                        AddOrModifyUsers(cacheusers, false);
                        break;
                    case UCommandType.GetAccessLevels:
                        // A parameter of another type becomes null here rather than throwing, and
                        // that null is passed to `AccessLevels`.
                        var AccessLevels = (cmd.Parameters["accessLevels"]) as List<AccessLevel>;
                        this.AccessLevels(AccessLevels);
                        break;
                    case UCommandType.ConfigureBitTransformation:
                        var formats = (List<CardFormat>)cmd.Parameters["cardFormats"];
                        AddOrModifyCardFormats(formats);
                        break;
                    case UCommandType.SetReaderMode:
                        // Unboxing with `(uint)` needs the boxed value to be exactly a `uint`; a
                        // boxed `int` throws `InvalidCastException`, which the catch logs.
                        var doorid = (uint)(cmd.Parameters["Door"]);
                        ChangeReaderMode(doorid, (ReaderMode)(cmd.Parameters["ReaderMode"]));
                        break;
                    // Remove Cards
                    case UCommandType.RemoveUsers:
                        // The user list is read from the "credentials" key, not "users" as in the
                        // cache commands.
                        var removedUsers = cmd.Parameters["credentials"] as List<Personnel>;
                        RemoveUsers(removedUsers);
                        break;
                    // configure Controller Macros
                    case UCommandType.UploadTriggersMacros:
                    case UCommandType.ClearTriggersMacros:
                        var triggers = (List<Trigger>)cmd.Parameters["triggers"];
                        var procedures = (List<Procedure>)cmd.Parameters["macros"];
                        var procedureToClear = (List<int>)cmd.Parameters["macrosToClear"];
                        break;
                    case UCommandType.SetScheduleOfStrike:
                        // Both values must be boxed `uint`s for the same unboxing reason as the
                        // reader-mode case.
                        uint strikeAddress = (uint)cmd.Parameters["strikeAddress"];
                        uint scheduleNumber = (uint)cmd.Parameters["ScheduleId"];
                        SetDoorSchedule(strikeAddress, scheduleNumber);
                        break;
                    case UCommandType.ScheduleCommand:
                        // Failures inside `TimeScheduleCommand` arrive here, because that method
                        // has no try/catch of its own.
                        TimeScheduleCommand((ScheduleCommand)cmd.Parameters["scheduleCommand"], (uint)cmd.Parameters["scheduleId"]);
                        break;
                    default:
                        // Any other command type falls through to the base controller's handling.
                        base.ProcessSingleCommand(cmd);
                        break;
                }
            }
            catch (Exception e)
            {
                // The log line carries controller ID, address, command type, message and stack
                // trace, and the command is dropped without retry.
                Logger.Error("Controller {0} : Address {1} : ProcessSingleCommand() - Command:{2}: - {3} - {4}",
                    ControllerID, Address, cmd.CommandType, e.Message, e.StackTrace);
            }
        }

        /// <summary>
        /// Raises a controller event for the given subcontroller, stamped with local time and with
        /// the panel type cast to `uint` as the device ID; raising errors are logged, not thrown.
        /// </summary>
        protected override void SubcontrollerOnlineMessage(uint subcontroller)
        {
            try
            {
                DateTime currentTime = DateTime.Now;
                var eMessage = new UEventArgs()
                {
                    ControllerID = ControllerID,
                    SubControllerID = subcontroller,
                    IPAddress = Address,
                    DeviceID = (uint)PanelType,
                    Source = EventSource.Controller,
                    EventCode = "DO199",
                    EventTime = currentTime
                };
                this.RaiseEvent(eMessage);
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        /// <summary>
        /// Schedule command (313) on the doors whose door schedule (SetDoorSchedule) follows time schedule scheduleId: the
        /// enabled forms unlock them and the disabled forms lock them, until the door schedule's next change; release and
        /// reset leave them to it.
        /// </summary>
        protected void TimeScheduleCommand(ScheduleCommand command, uint scheduleId)
        {
            // Reads every door schedule configuration on the device. A door matches when a
            // schedule's token is its own token plus "_schedule", as written by `SetDoorSchedule`,
            // and any scheduled state lists exactly "time_schedule_<id>" (`Contains` on the token
            // array compares whole elements). For example, scheduleId 3 matches doors last set
            // with `SetDoorSchedule(strike, 3)`, while doors set with 0 only list
            // "standard_always" and never match. Command values other than the four enabled and
            // disabled forms do nothing.
            _axisDoorService.GetDoorScheduleConfigurationList(null, null, out AxisDoorControlService.DoorScheduleConfiguration[] schedules);
            foreach (var door in _doors.Where(d => schedules.Any(s => s.token == d.token + "_schedule" && s.DoorSchedule != null
                && s.DoorSchedule.Any(ds => ds.ScheduledState.Any(st => st.ScheduleToken.Contains(string.Format("time_schedule_{0}", scheduleId)))))))
            {
                // Unlock and lock go through the ONVIF door control client with the door token, an
                // empty string and null as the other two arguments.
                if (command == ScheduleCommand.Enabled || command == ScheduleCommand.EnabledUntilNextSchedule)
                    _onvifDoorControlService.UnlockDoor(door.token, string.Empty, null);
                else if (command == ScheduleCommand.Disabled || command == ScheduleCommand.DisabledUntilNextSchedule)
                    _onvifDoorControlService.LockDoor(door.token, string.Empty, null);
            }
        }

        /// <summary>
        /// Writes a door schedule for the door driven by the given strike. Only A1010P and A1020P
        /// panels (and the A12x and A16x controllers made as them) are handled. Other panel types, or a strike with no matching door, leave the
        /// controller unchanged. A scheduleId of 0 means the door stays locked at all times.
        /// </summary>
        protected void SetDoorSchedule(uint strikeAddress, uint scheduleId)
        {
            // Finds the door token for the strike, builds one schedule configuration for that door
            // and writes it; every failure, including an empty `_doors` list, is logged with
            // driver and controller ID.
            try
            {
                int doorid = 0;
                string doorToken = string.Empty;
                // Single-door panels map only strike 1, to the first door; two-relay panels look
                // up the door whose description is "relay<strike>" in any letter case, so strike 2
                // finds "relay2".
                switch (PanelType)
                {
                    case UnityPanelType.A1010P:
                    case UnityPanelType.A1210Network:
                        doorToken = (strikeAddress == 1) ? _doors.First().token : string.Empty;
                        break;
                    case UnityPanelType.A1020P:
                    case UnityPanelType.AxisA1601:
                        var relayDoor = _doors.FirstOrDefault(z => z.Description.Equals(string.Format("relay{0}", strikeAddress), StringComparison.InvariantCultureIgnoreCase));
                        if (relayDoor != null)
                        {
                            doorToken = relayDoor.token;
                        }
                        break;
                    default:
                        break;
                }
                // An empty token, from an unhandled panel type, a strike other than 1 on a
                // single-door panel, or no matching relay, skips the write.
                if (!string.IsNullOrEmpty(doorToken))
                {
                    // default schedule is always locked.
                    var defaultSchedule = new AxisDoorControlService.ScheduledState()
                    {
                        ScheduleToken = new[] { "standard_always" },
                        EnterAction = AxisDoorControlService.DoorActionType.Lock
                    };
                    // The token "<door token>_schedule" is the key `TimeScheduleCommand` uses to
                    // find this door again.
                    var newSchedule = new AxisDoorControlService.DoorScheduleConfiguration()
                    {
                        token = doorToken + "_schedule",
                        Name = string.Format("Door {0} Schedule", doorid),
                        Description = string.Format("Door {0} follows Schedule {1}", doorid, scheduleId)
                    };
                    // if we're not in unconfigured mode, then we have to configure our door schedule
                    if (scheduleId != 0)
                    {
                        // The unlock state lists the plain, holiday and holiday-additive tokens
                        // for the same schedule number, for example scheduleId 4 gives
                        // "time_schedule_4", "holiday_time_schedule_4" and
                        // "holiday_additive_time_schedule_4".
                        var unlocktime = new AxisDoorControlService.ScheduledState()
                        {
                            ScheduleToken = new[]
                            {
                                string.Format("time_schedule_{0}", scheduleId),
                                string.Format("holiday_time_schedule_{0}", scheduleId),
                                string.Format("holiday_additive_time_schedule_{0}", scheduleId)
                            },
                            EnterAction = AxisDoorControlService.DoorActionType.Unlock
                        };
                        newSchedule.DoorSchedule = new[]
                        {
                            new AxisDoorControlService.DoorSchedule()
                            {
                                // The unlock state comes first in the array, followed by the
                                // always-locked default state.
                                ScheduledState = new[] {unlocktime, defaultSchedule}
                            }
                        };
                    }
                    else
                    {
                        // if we are in unconfigured mode, we just set to default schedule, to finish.
                        newSchedule.DoorSchedule = new[]
                        {
                            new AxisDoorControlService.DoorSchedule()
                            {
                                ScheduledState = new[] {defaultSchedule}
                            }
                        };
                    }
                    // Sends only this one configuration in the set call.
                    _axisDoorService.SetDoorScheduleConfiguration(new[] { newSchedule });
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex, string.Format("Controller [{0}.{1}] - SetDoorSchedule() - ", DriverID, ControllerID));
            }
        }

        /// <summary>
        /// REX Access Point Configuration
        /// </summary>
        /// <param name="door"></param>
        /// <param name="deviceAddress"></param>
        /// <returns></returns>
        protected PACSAxisService.AccessPoint GenerateRexAccessPoint(AccessPoint door, string deviceAddress)
        {
            // Builds the REX access point for one door and device address. When bit 0x10 of
            // `DoorFlags` is set, the action is "AccessDoorWithoutUnlock"; otherwise it is
            // "Access". With serial "ABC", door 4 and address "2", the token is "ABC_Door_4_2",
            // the entity "ABC_Door_4" and the linked ID point "ABC_2". A null address becomes an
            // empty part, for example "ABC_Door_4_".
            var axisAccess = new PACSAxisService.AccessPoint();
            axisAccess.Action = (door.DoorFlags & 0x10) > 0 ? "AccessDoorWithoutUnlock" : "Access";
            axisAccess.Description = deviceAddress ?? "";
            axisAccess.Name = string.Format("Door {0} REX - {1}", door.ID, deviceAddress);
            axisAccess.Enabled = true;
            axisAccess.Entity = string.Format("{0}_Door_{1}", SerialNumber, door.ID);
            axisAccess.Attribute = new[]
            {
                new PACSAxisService.Attribute()
                {
                    Name = "Direction",
                    Value = "out"
                }
            };
            axisAccess.IdPointDevice = new[]
            {
                new PACSAxisService.IdPointDevice()
                {
                    // This ID point token must equal the tokens produced by `GenerateRexIdPoint`
                    // and `GenerateRexIdPointConfig` for the same address, or the access point
                    // refers to an ID point that does not exist.
                    IdPoint = SerialNumber + "_" + deviceAddress,
                }
            };
            axisAccess.token = string.Format("{0}_Door_{1}_{2}", SerialNumber, door.ID, deviceAddress);
            // Links the access point to the REX profile, whose single factor checks REX state
            // rather than card or PIN data.
            axisAccess.AuthenticationProfile = new[] { AxisConstants.REX.token };
            return axisAccess;
        }

        protected AxisIdPointService.IdPoint GenerateRexIdPoint(AccessPoint door, string deviceAddress)
        {
            // Uses the same 0x10 `DoorFlags` rule as the access point. PIN entry is bounded to 4
            // to 8 digits ending with "#", and the two *Specified flags are set so the serialized
            // request carries those sizes. The timeout is an ISO 8601 duration, for example a
            // `PIN_TIMEOUT` of 10 gives "PT10S".
            var idpoint = new AxisIdPointService.IdPoint()
            {
                Name = deviceAddress ?? "",
                Action = (door.DoorFlags & 0x10) > 0 ? "AccessDoorWithoutUnlock" : "Access",
                Area = "",
                MinPINSize = 4,
                MaxPINSize = 8,
                EndOfPIN = "#",
                MaxPINSizeSpecified = true,
                MinPINSizeSpecified = true,
                Timeout = string.Format("PT{0}S", PIN_TIMEOUT),
                HeartbeatInterval = "",
                Location = "",
                token = SerialNumber + "_" + deviceAddress,
            };
            return idpoint;
        }

        protected AxisIdPointService.IdPointConfiguration GenerateRexIdPointConfig(string deviceAddress)
        {
            // Sets the reader type to "None" with an active-low REX input. That "None" value is
            // what makes `AddOrModifyCardFormats` leave this ID point out when it assigns card
            // formats.
            var configlist = new List<AxisIdPointService.Configuration>()
            {
                new AxisIdPointService.Configuration() {Name = "IdPoint.Reader.Type", Value="None"},
                new AxisIdPointService.Configuration() { Name="IdPoint.REX.Type", Value="ActiveLow"},
            };
            var idpointconfig = new AxisIdPointService.IdPointConfiguration();
            idpointconfig.Configuration = configlist.ToArray();
            idpointconfig.token = SerialNumber + "_" + deviceAddress;
            idpointconfig.DeviceUUID = "";
            // Starts with no card formats attached, and none are added later for the reason above.
            idpointconfig.IdDataConfiguration = new string[0];
            return idpointconfig;
        }

        // Masking is not sent to Axis panels (as with the other web drivers).
        protected override void InputMasking(Input input, bool masking)
        {
        }

        /// <summary>
        /// Door contact masking is ignored in the same way as input masking.
        /// </summary>
        protected override void MaskDoorContact(int doorID, DoorMaskType maskType)
        {
        }
    }

    /// <summary>
    /// Shared, mutable authentication profile objects used by every controller. Each uses the
    /// "standard_always" schedule, the same token `SetDoorSchedule` uses for its locked default
    /// state. Factor names such as FacilityCode, CardNr and VIP match the field names
    /// `AddOrModifyCardFormats` writes into card formats.
    /// </summary>
    internal static class AxisConstants
    {
        /// <summary>
        /// Matches the raw "Card" data as a whole instead of the decoded FacilityCode and CardNr
        /// fields.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_RAW_ONLY = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card Raw Only",
            Name = "CardRawOnly",
            token = "UnityCardRawOnly",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "Card",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Requires the VIP field plus the decoded facility code and card number from the
        /// card-format maps.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_ONLY_VIP = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card + VIP",
            Name = "CardAndVIP",
            token = "UnityCardAndVIP",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "VIP",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "FacilityCode",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "CardNr",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Same as `CARD_ONLY_VIP` without the FacilityCode factor, for formats that define no
        /// facility bits.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_ONLY_VIP_NO_FACILITY = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card + VIP No Facility",
            Name = "CardAndVIPNoFacility",
            token = "UnityCardAndVIPNoFacility",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "VIP",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "CardNr",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Requires decoded facility code and card number only, with no VIP or PIN factor.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_ONLY = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card Only",
            Name = "CardOnly",
            token = "UnityCardOnly",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "FacilityCode",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "CardNr",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Single CardNr factor, for formats whose map has no FacilityCode field.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_ONLY_NO_FACILITY = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card Only NoFacility",
            Name = "CardOnlyNoFacility",
            token = "UnityCardOnlyNoFacility",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {

                new PACSAxisService.IdFactor()
                {
                    IdDataName = "CardNr",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Raw card data plus a PIN entered at the ID point.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_RAW_AND_PIN = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card and PIN",
            Name = "CardRawAndPin",
            token = "UnityCardRawPlusPin",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "Card",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "PIN",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Raw card data plus PIN, with the VIP factor added first.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_RAW_AND_PIN_AND_VIP = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card and PIN",
            Name = "CardRawAndPinVIP",
            token = "UnityCardRawPlusPinVIP",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                     IdDataName = "VIP",
                     IdMatchOperatorName = "IdDataEqual",
                     OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "Card",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "PIN",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Raw card data plus the VIP factor, with no PIN.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_RAW_AND_VIP = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card RAW + VIP",
            Name = "CardRawAndVIP",
            token = "UnityCardRawAndVIP",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "VIP",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "Card",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Decoded facility code and card number plus a PIN.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_AND_PIN = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card and PIN",
            Name = "CardAndPin",
            token = "UnityCardPlusPin",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "FacilityCode",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "CardNr",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "PIN",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// Card number and PIN only, for formats without facility bits.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_AND_PIN_NO_FACILITY = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card and PIN NoFacility",
            Name = "CardAndPinNoFacility",
            token = "UnityCardPlusPinNoFacility",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "CardNr",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "PIN",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// The fullest combination: VIP, facility code, card number and PIN.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_AND_PIN_AND_VIP = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card and PIN + VIP",
            Name = "CardAndPinVIP",
            token = "UnityCardPlusPinVIP",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "VIP",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "FacilityCode",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "CardNr",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "PIN",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// VIP, card number and PIN, for formats without facility bits.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_AND_PIN_AND_VIP_NO_FACILITY = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Card and PIN + VIP No Facility",
            Name = "CardAndPinVIPNoFacility",
            token = "UnityCardPlusPinVIPNoFacility",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "VIP",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "CardNr",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "PIN",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// PIN alone, with no card factor.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile PIN_ONLY = new PACSAxisService.AuthenticationProfile()
        {
            Description = "PIN Only",
            Name = "PIN Only",
            token = "UnityPINOnly",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "PIN",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// VIP plus PIN, with no card factor.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile PIN_ONLY_VIP = new PACSAxisService.AuthenticationProfile()
        {
            Description = "PIN + VIP",
            Name = "PIN Only",
            token = "UnityPINVIP",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "VIP",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                },
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "PIN",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }
            }
        };
        /// <summary>
        /// The only profile that compares against a fixed value: REX must equal "Active" by
        /// `OperatorValueEqual`, where the others use `IdDataEqual` with an empty operator value.
        /// `GenerateRexAccessPoint` refers to this profile by its token.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile REX = new PACSAxisService.AuthenticationProfile()
        {
            Description = "REX",
            Name = "REX",
            token = "UnityREX",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {
                new PACSAxisService.IdFactor()
                {
                    IdDataName = "REX",
                    IdMatchOperatorName = "OperatorValueEqual",
                    OperatorValue = "Active"
                }
            }
        };
        /// <summary>
        /// Facility code alone, so any card with a matching facility code satisfies it.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile FACILITY_CODE = new PACSAxisService.AuthenticationProfile()
        {
            Description = "Facility Code Only",
            Name = "FacilityCode",
            token = "UnityFACILITY",
            Schedule = new[] { "standard_always" },
            IdFactor = new[]
            {

                new PACSAxisService.IdFactor()
                {
                    IdDataName = "FacilityCode",
                    IdMatchOperatorName = "IdDataEqual",
                    OperatorValue = ""
                }

            }
        };

        /// <summary>
        /// Lists all 16 profiles defined above. Static fields initialize in text order, so this
        /// list must stay below them; declared earlier, it would capture null entries.
        /// </summary>
        internal static List<PACSAxisService.AuthenticationProfile> ISPROFILES =
            new List<PACSAxisService.AuthenticationProfile>(new[]
            {
                CARD_RAW_ONLY, CARD_RAW_AND_VIP, CARD_RAW_AND_PIN, CARD_RAW_AND_PIN_AND_VIP,
                CARD_ONLY, CARD_ONLY_NO_FACILITY, CARD_ONLY_VIP, CARD_ONLY_VIP_NO_FACILITY,
                CARD_AND_PIN, CARD_AND_PIN_NO_FACILITY, CARD_AND_PIN_AND_VIP, CARD_AND_PIN_AND_VIP_NO_FACILITY,
                PIN_ONLY, PIN_ONLY_VIP, REX, FACILITY_CODE
            });

        /// <summary>
        /// Eight holiday group tokens; the array reference is readonly, but its elements can still
        /// be reassigned.
        /// </summary>
        internal static readonly string[] HOLIDAY_GROUP_TOKENS = { "Holiday_Group_1", "Holiday_Group_2", "Holiday_Group_3", "Holiday_Group_4", "Holiday_Group_5", "Holiday_Group_6", "Holiday_Group_7", "Holiday_Group_8" };
    }
}
