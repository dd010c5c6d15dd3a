/*
 * Turns a panel's door settings into Axis access-control configuration and pushes it to the device
 * through the PACS service client. GenerateAccess builds one access controller, a list of access
 * points with their attributes, areas and authentication profiles, one access policy per access
 * point, and a single access profile that holds all those policies. The door layout in the
 * settings decides which access points exist. Every access point token is derived from the
 * controller's SerialNumber (or, for elevators, a subcontroller address), so the same settings
 * always produce the same tokens. Areas named by the doors are created before the controller,
 * access points and profile are sent.
 */
using System.Collections.Generic;

namespace AxisInterface
{
    internal partial class AxisController : IS2000Common.BaseClass.WebAccessControlController
    {
        /// <summary>
        /// Builds the full access-point layout for the chosen DoorSetup and sends it in a fixed
        /// order: areas (only if any were referenced), then the access controller, then the access
        /// points, then the access profile. For a DoorSetup value that matches no case, the
        /// controller is sent with an empty access point list and the profile with no policies.
        /// </summary>
        private void GenerateAccess(AxisPanelSettings settings)
        {
            // Collects every access point object that is sent to SetAccessPoint at the end.
            List<AxisInterface.PACSAxisService.AccessPoint> _aps = new List<PACSAxisService.AccessPoint>();
            // Tokens of the access points the controller owns. In each case this list is kept in
            // step with the access points actually built, including the optional REX points and
            // the sixteen outputs per elevator subcontroller.
            List<string> _aControllerAPs = new List<string>();
            AxisInterface.PACSAxisService.AccessPoint _ap;
            AxisInterface.PACSAxisService.AccessController _controller = new PACSAxisService.AccessController();
            AxisInterface.PACSAxisService.AccessProfile _profile = new PACSAxisService.AccessProfile();
            // One policy per access point, all on the "standard_always" schedule, later attached
            // to the single access profile.
            List<AxisInterface.PACSAxisService.AccessPolicy> _polices = new List<PACSAxisService.AccessPolicy>();
            // Distinct area tokens referenced by any access point. The Contains check before each
            // Add keeps duplicates out when several doors name the same area number.
            List<string> _aAreas = new List<string>();
            // Scratch value reused for each area token; it is always rewritten before it is read.
            string _area = string.Empty;
            
            _controller.Name = settings.ControllerName;
            _controller.Description = settings.ControllerName;
            // The controller token depends only on SerialNumber, so a serial of "ABC" gives
            // "Axis-ABC AccessController".
            _controller.token = string.Format("Axis-{0} AccessController", SerialNumber);
            // Reused for each access point that can carry anti-passback settings. A new list is
            // created per access point, and ToArray takes the finished contents.
            List<AxisInterface.PACSAxisService.Attribute> _attrs;
            // Each case builds the access points for one physical layout. Access point and
            // controller tokens are joined from SerialNumber and a fixed suffix, so the tokens
            // added to _aControllerAPs must match the token set on each access point exactly.
            switch (settings.DoorSetupType)
            {
                case DoorSetup.OneDoor:
                    // The controller owns exactly the two access points built below: the card
                    // reader and the request-to-exit input on door 1.
                    _aControllerAPs.AddRange(new string[] { SerialNumber + "_AP_Door1_Reader", SerialNumber + "_AP_Door1_REX" });

                    _ap = new AxisInterface.PACSAxisService.AccessPoint();
                    _ap.Action = "Access";
                    _ap.Description = "Door 1 Reader";
                    _ap.Enabled = true;
                    _ap.Entity = SerialNumber + "_Door_1";
                    _ap.Name = "Door 1 Reader";
                    // An area number of 0 means no area, so AreaTo is left unset. Any other number
                    // n becomes the token "AREA_n"; AreaTo = 3 gives "AREA_3".
                    if (settings.Door1.AreaTo != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door1.AreaTo);
                        _ap.AreaTo = _area;

                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    if (settings.Door1.AreaFrom != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door1.AreaFrom);
                        _ap.AreaFrom = _area;
                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    // Every reader access point starts with a Direction attribute. Anti-passback
                    // attributes are appended below, and the final array is taken only after all
                    // of them are added.
                    _attrs = new List<PACSAxisService.Attribute>();
                    _attrs.Add(new PACSAxisService.Attribute() { Name = "Direction", Value = "in" });

                    _ap.Attribute = _attrs.ToArray();

                    // Anti-passback attributes are added only when a mode other than None is set.
                    // A nonzero AntiPassbackTime selects "TimedLogical" plus a timeout; for
                    // example, a time of 30 adds AntiPassbackTimeout "30". Zero selects plain
                    // "Logical" with no timeout. Either way, the enforcement mode is the enum
                    // member's name.
                    if (settings.Door1.AntiPassbackMode != IS2000Common.Enums.AntiPassbackType.None)
                    {
                        if (settings.Door1.AntiPassbackTime != 0)
                        {
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "TimedLogical" });
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackTimeout", Value = settings.Door1.AntiPassbackTime.ToString() });
                        }
                        else
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "Logical" });

                        _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackEnforcementMode", Value = settings.Door1.AntiPassbackMode.ToString() });
                    }

                    _ap.Attribute = _attrs.ToArray();

                    // The reader access point is bound to the id point "<serial>_Reader_1". Its
                    // token below is one of the two already listed for the controller.
                    _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_Reader_1" } };
                    _ap.token = SerialNumber + "_AP_Door1_Reader";
                    // The reader on a one-door layout accepts only the card-only authentication
                    // profile.
                    _ap.AuthenticationProfile = new string[] {AxisConstants.CARD_ONLY.token };
                    _aps.Add(_ap);

                    // Each access point gets its own policy on the "standard_always" schedule.
                    // Without a policy, the access point would not be part of the profile sent at
                    // the end.
                    _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });

                    _ap = new AxisInterface.PACSAxisService.AccessPoint();
                    // SilentREX makes the REX access point use "AccessDoorWithoutUnlock" instead
                    // of "Access"; the reader keeps "Access" in every case.
                    _ap.Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                    _ap.Description = "Door 1 REX";
                    _ap.Enabled = true;
                    _ap.Entity = SerialNumber + "_Door_1";
                    _ap.Name = "Door 1 REX";
                    // The REX point has a fixed outward Direction and no area or anti-passback
                    // attributes.
                    _ap.Attribute = new PACSAxisService.Attribute[] { new PACSAxisService.Attribute() { Name = "Direction", Value = "out" } };
                    _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_REX_1" } };
                    _ap.token = SerialNumber + "_AP_Door1_REX";
                    _ap.AuthenticationProfile = new string[] {AxisConstants.REX.token };
                    _aps.Add(_ap);

                    _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });
                    break;
                case DoorSetup.OneDoorTwoReader:
                    // With two readers on one door, the controller always owns the IN and OUT
                    // reader points. The REX IN and REX OUT tokens are appended only when the
                    // matching REX is configured.
                    _aControllerAPs.AddRange(new string[] { SerialNumber + "_AP_DoorIN", SerialNumber + "_AP_DoorOUT" });

                    _ap = new PACSAxisService.AccessPoint();
                    _ap.Action = "Access";
                    _ap.Description = "Door Reader IN";
                    _ap.Enabled = true;
                    _ap.Entity = SerialNumber + "_Door_1";
                    _ap.Name = "Door Reader IN";
                    // The IN reader uses the door's areas as they are: AreaTo to AreaTo and
                    // AreaFrom to AreaFrom.
                    if (settings.Door1.AreaTo != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door1.AreaTo);
                        _ap.AreaTo = _area;

                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    if (settings.Door1.AreaFrom != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door1.AreaFrom);
                        _ap.AreaFrom = string.Format("AREA_{0}", settings.Door1.AreaFrom);
                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    // The IN reader gets its own attribute list with Direction "in" and the door's
                    // anti-passback settings.
                    _attrs = new List<PACSAxisService.Attribute>();
                    _attrs.Add(new PACSAxisService.Attribute() { Name = "Direction", Value = "in" });
                    if (settings.Door1.AntiPassbackMode != IS2000Common.Enums.AntiPassbackType.None)
                    {
                        if (settings.Door1.AntiPassbackTime != 0)
                        {
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "TimedLogical" });
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackTimeout", Value = settings.Door1.AntiPassbackTime.ToString() });
                        }
                        else
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "Logical" });

                        _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackEnforcementMode", Value = settings.Door1.AntiPassbackMode.ToString() });
                    }
                    _ap.Attribute = _attrs.ToArray();
                    _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_Reader_IN" } };
                    _ap.token = SerialNumber + "_AP_DoorIN";
                    // When the first REX is configured, the IN reader also lists the REX
                    // authentication profile next to card-only.
                    _ap.AuthenticationProfile = settings.Door1.FirstREX != REXType.NoREX
                        ? new string[] { AxisConstants.CARD_ONLY.token, AxisConstants.REX.token }
                        : new string[] { AxisConstants.CARD_ONLY.token };

                    _aps.Add(_ap);

                    _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });

                    _ap = new AxisInterface.PACSAxisService.AccessPoint();
                    _ap.Action = "Access";
                    _ap.Description = "Door Reader OUT";
                    _ap.Enabled = true;
                    _ap.Entity = SerialNumber + "_Door_1";
                    _ap.Name = "Door Reader OUT";
                    // A fresh attribute list is needed here so the OUT reader does not pick up the
                    // IN reader's attributes.
                    _attrs = new List<PACSAxisService.Attribute>();
                    _attrs.Add(new PACSAxisService.Attribute() { Name = "Direction", Value = "out" });
                    // The OUT reader mirrors the door's areas: its AreaTo comes from the door's
                    // AreaFrom and its AreaFrom from the door's AreaTo. With AreaFrom = 1 and
                    // AreaTo = 2, the IN reader goes 1 to 2 and the OUT reader goes 2 to 1.
                    if (settings.Door1.AreaFrom != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door1.AreaFrom);
                        _ap.AreaTo = _area;
                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    if (settings.Door1.AreaTo != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door1.AreaTo);
                        _ap.AreaFrom = _area;
                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    // The OUT reader uses the same Door1 anti-passback mode and time as the IN
                    // reader, but in its own attribute list.
                    if (settings.Door1.AntiPassbackMode != IS2000Common.Enums.AntiPassbackType.None)
                    {
                        if (settings.Door1.AntiPassbackTime != 0)
                        {
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "TimedLogical" });
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackTimeout", Value = settings.Door1.AntiPassbackTime.ToString() });
                        }
                        else
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "Logical" });

                        _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackEnforcementMode", Value = settings.Door1.AntiPassbackMode.ToString() });
                    }
                    _ap.Attribute = _attrs.ToArray();
                    _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_Reader_OUT" } };
                    _ap.token = SerialNumber + "_AP_DoorOUT";
                    // The OUT reader includes the REX profile only when the second REX is
                    // configured, matching the SecondREX check that creates the REX OUT point.
                    _ap.AuthenticationProfile = settings.Door1.SecondREX != REXType.NoREX
                        ? new string[] { AxisConstants.CARD_ONLY.token, AxisConstants.REX.token }
                        : new string[] { AxisConstants.CARD_ONLY.token };
                    _aps.Add(_ap);

                    _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });

                    // The REX IN point, its policy and its controller token are all created only
                    // when FirstREX is set, so the three stay consistent.
                    if (settings.Door1.FirstREX != REXType.NoREX)
                    {
                        _ap = new AxisInterface.PACSAxisService.AccessPoint();
                        _ap.Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                        _ap.Description = "Door REX IN";
                        _ap.Enabled = true;
                        _ap.Entity = SerialNumber + "_Door_1";
                        _ap.Name = "Door REX IN";
                        _ap.Attribute = new PACSAxisService.Attribute[] { new PACSAxisService.Attribute() { Name = "Direction", Value = "in" } };
                        _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_REX_IN" } };
                        // This token must equal the one appended to _aControllerAPs a few lines
                        // below.
                        _ap.token = SerialNumber + "_AP_DoorRexIN";
                        _ap.AuthenticationProfile = new string[] {AxisConstants.REX.token };
                        _aps.Add(_ap);

                        _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });
                        _aControllerAPs.Add(SerialNumber + "_AP_DoorRexIN");
                    }

                    // Same pattern for the second REX: a Direction "out" point bound to
                    // "<serial>_REX_OUT", plus its policy and controller token.
                    if (settings.Door1.SecondREX != REXType.NoREX)
                    {
                        _ap = new AxisInterface.PACSAxisService.AccessPoint();
                        _ap.Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                        _ap.Description = "Door REX OUT";
                        _ap.Enabled = true;
                        _ap.Entity = SerialNumber + "_Door_1";
                        _ap.Name = "Door REX OUT";
                        _ap.Attribute = new PACSAxisService.Attribute[] { new PACSAxisService.Attribute() { Name = "Direction", Value = "out" } };
                        _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_REX_OUT" } };
                        _ap.token = SerialNumber + "_AP_DoorRexOUT";
                        _ap.AuthenticationProfile = new string[] {AxisConstants.REX.token };
                        _aps.Add(_ap);

                        _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });
                        _aControllerAPs.Add(SerialNumber + "_AP_DoorRexOUT");
                    }
                    break;
                case DoorSetup.TwoDoor:
                    // Two independent doors. The controller owns four access points, a reader and
                    // a REX for each door, and all four are built below in that order.
                    _aControllerAPs.AddRange(new string[] { SerialNumber + "_AP_Door1_Reader", SerialNumber + "_AP_Door1_REX", SerialNumber + "_AP_Door2_Reader", SerialNumber + "_AP_Door2_REX"});

                    _ap = new AxisInterface.PACSAxisService.AccessPoint();
                    _ap.Action = "Access";
                    _ap.Description = "Door 1 Reader";
                    _ap.Enabled = true;
                    _ap.Entity = SerialNumber + "_Door_1";
                    _ap.Name = "Door 1 Reader";
                    _attrs = new List<PACSAxisService.Attribute>();
                    _attrs.Add(new PACSAxisService.Attribute() { Name = "Direction", Value = "in" });
                    // Door 1 areas and anti-passback follow the same rules as the one-door layout:
                    // 0 means no area, and a nonzero time means timed logical anti-passback.
                    if (settings.Door1.AreaTo != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door1.AreaTo);
                        _ap.AreaTo = _area;
                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    if (settings.Door1.AreaFrom != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door1.AreaFrom);
                        _ap.AreaFrom = _area;
                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    if (settings.Door1.AntiPassbackMode != IS2000Common.Enums.AntiPassbackType.None)
                    {
                        if (settings.Door1.AntiPassbackTime != 0)
                        {
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "TimedLogical" });
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackTimeout", Value = settings.Door1.AntiPassbackTime.ToString() });
                        }
                        else
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "Logical" });
                        _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackEnforcementMode", Value = settings.Door1.AntiPassbackMode.ToString() });
                    }
                    _ap.Attribute = _attrs.ToArray();
                    _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_Reader_1" } };
                    _ap.AuthenticationProfile = new string[] {AxisConstants.CARD_ONLY.token };
                    _ap.token = SerialNumber + "_AP_Door1_Reader";
                    _aps.Add(_ap);

                    _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });

                    // The door 1 REX point honours Door1.SilentREX, separately from door 2.
                    _ap = new AxisInterface.PACSAxisService.AccessPoint();
                    _ap.Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                    _ap.Description = "Door 1 REX";
                    _ap.Enabled = true;
                    _ap.Entity = SerialNumber + "_Door_1";
                    _ap.Name = "Door 1 REX";
                    _ap.Attribute = new PACSAxisService.Attribute[] { new PACSAxisService.Attribute() { Name = "Direction", Value = "out" } };
                    _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_REX_1" } };
                    _ap.token = SerialNumber + "_AP_Door1_REX";
                    _ap.AuthenticationProfile = new string[] { AxisConstants.REX.token };
                    _aps.Add(_ap);

                    _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });

                    // The door 2 reader reads only Door2 settings and uses entity
                    // "<serial>_Door_2", id point "<serial>_Reader_2" and token
                    // "<serial>_AP_Door2_Reader".
                    _ap = new AxisInterface.PACSAxisService.AccessPoint();
                    _ap.Action = "Access";
                    _ap.Description = "Door 2 Reader";
                    _ap.Enabled = true;
                    _ap.Entity = SerialNumber + "_Door_2";
                    _ap.Name = "Door 2 Reader";
                    _attrs = new List<PACSAxisService.Attribute>();
                    _attrs.Add(new PACSAxisService.Attribute() { Name = "Direction", Value = "in" });
                    if (settings.Door2.AreaTo != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door2.AreaTo);
                        _ap.AreaTo = _area;
                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    if (settings.Door2.AreaFrom != 0)
                    {
                        _area = string.Format("AREA_{0}", settings.Door2.AreaFrom);
                        _ap.AreaFrom = _area;
                        if (!_aAreas.Contains(_area))
                            _aAreas.Add(_area);
                    }

                    // Anti-passback for door 2 depends only on Door2's mode and time, so the two
                    // doors can differ.
                    if (settings.Door2.AntiPassbackMode != IS2000Common.Enums.AntiPassbackType.None)
                    {
                        if (settings.Door2.AntiPassbackTime != 0)
                        {
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "TimedLogical" });
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackTimeout", Value = settings.Door2.AntiPassbackTime.ToString() });
                        }
                        else
                            _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackMode", Value = "Logical" });

                        _attrs.Add(new PACSAxisService.Attribute() { Name = "AntiPassbackEnforcementMode", Value = settings.Door2.AntiPassbackMode.ToString() });
                    }
                    _ap.Attribute = _attrs.ToArray();
                    _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_Reader_2" } };
                    _ap.token = SerialNumber + "_AP_Door2_Reader";
                    _ap.AuthenticationProfile = new string[] {AxisConstants.CARD_ONLY.token };
                    _aps.Add(_ap);

                    _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });

                    _ap = new AxisInterface.PACSAxisService.AccessPoint();
                    _ap.Action = settings.Door2.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                    _ap.Description = "Door 2 REX";
                    _ap.Enabled = true;
                    _ap.Entity = SerialNumber + "_Door_2";
                    _ap.Name = "Door 2 REX";
                    _ap.Attribute = new PACSAxisService.Attribute[] { new PACSAxisService.Attribute() { Name = "Direction", Value = "out" } };
                    _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_REX_2" } };
                    _ap.token = SerialNumber + "_AP_Door2_REX";
                    _ap.AuthenticationProfile = new string[] {AxisConstants.REX.token };
                    _aps.Add(_ap);

                    _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });
                    break;
                // Elevator layouts create no door access points and reference no areas, so
                // CreateAreas is skipped for them.
                case DoorSetup.ElevatorControl:
                    _ap = new PACSAxisService.AccessPoint();
                    // Only peripherals of product type A9188 contribute access points; all other
                    // peripherals in the list are passed over.
                    foreach (AxisObjects.AxisNetworkPeripheral per in settings.PeripheralList)
                    {
                        if (per.ProductType == AxisObjects.AxisProductType.A9188)
                        {
                            // Called for each A9188 peripheral before its sixteen floor access
                            // points are built.
                            SetupElevatorSubcontroller(per, true);

                            // Each A9188 gets 16 floor access points, for outputs 0 through 15.
                            // Two such peripherals give 32 access points, 32 policies and 32
                            // controller tokens.
                            for (int i = 0; i < 16; i++)
                            {
                                _ap = new PACSAxisService.AccessPoint();
                                _ap.Action = "Access";
                                _ap.Description = "Output " + i.ToString() + " Floor";
                                _ap.Enabled = true;
                                // The entity is the subcontroller address plus ".O" and the output
                                // index, for example address "X" and i = 4 give "X.O4".
                                _ap.Entity = per.SubControllerAddress + ".O" + i.ToString();
                                _ap.Name = per.SubControllerAddress + ".O" + i.ToString() + " Floor";
                                _ap.Attribute = new PACSAxisService.Attribute[] { new PACSAxisService.Attribute() { Name = "Direction", Value = "in" } };
                                // Every floor access point, on every peripheral, is bound to the
                                // controller's single reader id point "<serial>_Reader_1".
                                _ap.IdPointDevice = new PACSAxisService.IdPointDevice[] { new PACSAxisService.IdPointDevice() { IdPoint = SerialNumber + "_Reader_1" } };
                                // The token is built from the subcontroller address, so two
                                // peripherals with the same address would produce repeated tokens.
                                _ap.token = per.SubControllerAddress + "_AP_Output_" + i.ToString() + "_Floor";
                                _ap.AuthenticationProfile = new string[] {AxisConstants.CARD_ONLY.token };
                                _aps.Add(_ap);

                                // Floor tokens are added to the controller list one at a time,
                                // because their number depends on how many A9188 peripherals are
                                // present.
                                _aControllerAPs.Add(_ap.token);
                                _polices.Add(new PACSAxisService.AccessPolicy() { AccessPoint = _ap.token, Schedule = new string[] { "standard_always" } });
                            }
                        }
                    }
                    break;
            }

            // The controller's access point list is fixed only after the switch, once every
            // conditional token has been added.
            _controller.AccessPoint = _aControllerAPs.ToArray();

            _profile.Name = "rexEnablerAccessProfile";
            // The profile uses a fixed name and token, so each call sends the same profile
            // identity with a new set of policies.
            _profile.token = "5ae2645fbb8ef92a3466b5c5dd6b4e21";
            _profile.Description = "";
            // The policies from every access point built above go into this one profile, and the
            // profile itself uses the "standard_always" schedule.
            _profile.AccessPolicy = _polices.ToArray();
            _profile.Schedule = new string[] { "standard_always" };
            _profile.Enabled = true;

            // Areas are created only when at least one door named a nonzero area, and before the
            // access points that refer to those "AREA_n" tokens are sent.
            if(_aAreas.Count > 0)
                CreateAreas(_aAreas);

            // The controller is sent before the access points it lists by token.
            _pacsAxisService.SetAccessController(new PACSAxisService.AccessController[] { _controller });
            _pacsAxisService.SetAccessPoint(_aps.ToArray());
            // The profile is sent last, after the access points that its policies name.
            _pacsAxisService.SetAccessProfile(new PACSAxisService.AccessProfile[] { _profile });
        }
    }
}
