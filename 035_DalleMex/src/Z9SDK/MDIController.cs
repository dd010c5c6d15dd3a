/*
 * Translates an MDI panel's access-control hardware records into Z9 protocol database changes and
 * queues them for download. CreateAdminAccount queues the admin privilege, credential template and
 * credential. InitPanel queues supervision profiles, the AUTO key map and two controller Devs: the
 * panel and its on-board child. DownloadHardware then turns inputs, outputs, readers and doors
 * into Devs parented to that on-board controller. It links them to their doors by rebuilding each
 * device's unid. Unids fixed in InitPanel, such as supervision 1 and key map 1, are referenced by
 * number from DownloadHardware.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using DalleMex.Z9SDK;
using Z9.Spcore.Proto;

namespace DalleMex.Z9SDK
{
    /// <summary>
    /// Overrides the Z9Controller setup steps for an MDI panel, using the base's QueueDbChange,
    /// GetZ9Id and address helpers to build and queue Z9 DbChanges.
    /// </summary>
    internal class MDIController : Z9Controller
    {
        /// <summary>
        /// Added to a reader's DeviceAddress to build the DeviceID of that reader's LED or beeper
        /// actuator; for example reader 1's green LED gets DeviceID 1 + 400 = 401.
        /// </summary>
        internal static readonly int RED_LED_OFFSET = 300;
        internal static readonly int GREEN_LED_OFFSET = 400;
        internal static readonly int BEEPER_OFFSET = 500;
        /// <summary>
        /// Hardware DDC addresses of reader LEDs and beepers, indexed by reader DeviceAddress, so
        /// only readers 0 and 1 have an entry; GetZ9ReaderActuator indexes these arrays directly.
        /// </summary>
        internal static readonly DevAddr[] RED_LED_DDC_MAP = new DevAddr[] { DevAddr.DevAddr27, DevAddr.DevAddr30 };
        internal static readonly DevAddr[] GREEN_LED_DDC_MAP = new DevAddr[] { DevAddr.DevAddr26, DevAddr.DevAddr29 };

        internal static readonly DevAddr[] BEEP_LED_DDC_MAP = new DevAddr[] { DevAddr.DevAddr28, DevAddr.DevAddr31 };

        /// <summary>
        /// Passes the connection details straight to Z9Controller; no MDI-specific state is set up
        /// here.
        /// </summary>
        internal MDIController(int driverId, uint controllerID, string address, int port) : base(driverId, controllerID, address, port) { }


        /// <summary>
        /// Builds one DbChange holding the admin privilege, credential template and credential, and
        /// queues it with QueueDbChange's default command type.
        /// </summary>
        protected override void CreateAdminAccount()
        {
            //Base/Shared
            Priv adminPriv = Z9.Protobuf.CommonAppPrivs.ADMIN();
            // Both fixed unids must be set before CommonCreds.ADMIN is called, since it receives
            // them as the template and privilege references for the credential.
            adminPriv.Unid = 1000;

            // Base/Shared
            CredTemplate adminCredTemplate = Z9.Protobuf.CommonCredTemplates.APP_USER_PASS();
            adminCredTemplate.Unid = 1000;

            // Z9 specific functionality
            MacAddress = MacAddress.Replace(":", "");

            string adminPassword = "pass";
            // Uses the configured AdminPassword unless it is null or empty, in which case the
            // built-in default above is used.
            var strPass = string.IsNullOrEmpty(AdminPassword) ? adminPassword : AdminPassword;

            var adminCred = Z9.Protobuf.CommonCreds.ADMIN(adminCredTemplate.Unid, adminPriv.Unid, strPass);
            adminCred.Unid = int.MaxValue;

            DbChange dbChange = new DbChange();

            // Base
            dbChange.Priv.Add(adminPriv);
            // Privilege, template and credential travel in the same DbChange, so the credential is
            // queued together with the records its unids point to.
            dbChange.CredTemplate.Add(adminCredTemplate);
            dbChange.Cred.Add(adminCred);

            QueueDbChange(dbChange);

            // Account should only ever be created when first setting up or after a full reset.
            RaiseSingleEvent(ControllerID, 0, 0, EventSource.SoftwareInstallationConfiguration, "PWD123", adminPassword);
        }

        /// <summary>
        /// Builds the fixed base configuration of the panel, then clears the panel and queues the
        /// change with the DownloadHardware command type. The subs list is not read.
        /// </summary>
        protected override void InitPanel(List<SubController> subs)
        {
            // Z9 specific functionality
            DbChange dbChange = new DbChange();
            // If any step throws, the error is only logged; ClearPanel and QueueDbChange still run
            // with whatever was added to dbChange before the failure.
            try
            {
                // Supervision unids 1 to 3 are fixed numbers; DownloadHardware refers to unid 1
                // for NO and NC supervised inputs.
                Supervision ss1 = Z9.Protobuf.ApolloSupervisions.STANDARD_1K_2K();
                ss1.Unid = 1;
                dbChange.Supervision.Add(ss1);

                Supervision ss3 = Z9.Protobuf.ApolloSupervisions.STANDARD_3K_4_5K();
                ss3.Unid = 2;
                dbChange.Supervision.Add(ss3);

                Supervision ss4 = Z9.Protobuf.ApolloSupervisions.STANDARD_300_10K();
                ss4.Unid = 3;
                dbChange.Supervision.Add(ss4);


                // Key map unid 1 is what every reader's CredReaderConfig.KeyMapUnid points at in
                // DownloadHardware.
                KeyMap kmAuto = Z9.Protobuf.CommonKeyMaps.AUTO();
                kmAuto.Unid = 1;
                dbChange.KeyMap.Add(kmAuto);

                // Create the holiday calendar that includes 8 holiday types
                HolCal hc = new HolCal();
                hc.Name = "RequiredCalendar";
                hc.Unid = 1;
                List<HolType> holTypes = new List<HolType>();
                // Runs for count 1 to 8, giving holiday types with unids 1 to 8 and tags TYPE0 to
                // TYPE7.
                for (int count = 1; count < 9; count++)
                {
                    HolType ht = new HolType { Unid = count, Tag = $"TYPE{count - 1}", Name = $"Holiday Group {count}" };
                    holTypes.Add(ht);
                }

                // Panel-level Dev. Its physical child list holds the unid built for DeviceID 2,
                // which is the unid given to mdi2 below, so the two Devs reference each other as
                // parent and child.
                Dev mdi1 = new Dev
                {
                    PhysicalChildrenUnid = { GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Controller, SubControllerID = 0, DeviceID = 2 }) },
                };
                Z9.Protobuf.SpCoreProtoUtil.InitRequired(mdi1);
                ControllerConfig cc1 = new ControllerConfig();
                Z9.Protobuf.SpCoreProtoUtil.InitRequired(cc1);
                mdi1.ExtController = new Controller() { ControllerConfig = cc1 };

                mdi1.Address = "";
                mdi1.Name = "MDI";
                // The unid is derived from the controller address through GetZ9Id, so
                // DownloadHardware can rebuild the same value instead of storing it.
                mdi1.Unid = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Controller, SubControllerID = 0, DeviceID = 1 });
                mdi1.MacAddress = MacAddress;
                mdi1.Enabled = true;
                mdi1.DevPlatform = DevPlatform.Platform5030X;
                mdi1.DevType = DevType.Controller;
                mdi1.DevMod = PanelType;
                mdi1.DevUse = DevUse.DevUseControlPanelHostAccessControl;

                // On-board controller Dev. Its unid, DeviceID 2 with sub-controller 0, is the
                // mdiModuleID that every hardware Dev gets as its physical parent in
                // DownloadHardware.
                Dev mdi2 = new Dev();
                Z9.Protobuf.SpCoreProtoUtil.InitRequired(mdi2);
                mdi2.Unid = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Controller, SubControllerID = 0, DeviceID = 2 });
                mdi2.Name = "MDI On-board";
                mdi2.Address = "127.0.0.1";
                mdi2.Enabled = true;
                mdi2.DevPlatform = DevPlatform.Platform5030X;
                mdi2.DevType = DevType.Controller;
                mdi2.DevSubType = DevSubType.LocalPanel;
                mdi2.DevMod = DevMod.DevModNcompassOnboard;
                mdi2.PhysicalParentUnid = mdi1.Unid;
                Z9.Protobuf.SpCoreProtoUtil.InitRequired(mdi2);

                dbChange.Dev.Add(mdi1);
                dbChange.Dev.Add(mdi2);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            // ClearPanel runs before the new configuration is queued, and it runs even when
            // building the DbChange failed.
            ClearPanel();
            QueueDbChange(dbChange, UCommon.Base.UCommandType.DownloadHardware);
        }

        /// <summary>
        /// Converts the panel's inputs, outputs, readers and doors into one DbChange of Devs and
        /// queues it. Sensors, actuators and readers are built first and collected in
        /// controllerDevices. The door loop runs last because it finds those Devs by rebuilding
        /// their unids, then sets each one's logical parent and DevUse. The subcontrollers list is
        /// not read.
        /// </summary>
        protected override void DownloadHardware(List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers)
        {
            DbChange dbChange = new DbChange();

            List<Dev> controllerDevices = new List<Dev>();
            // Same Z9AddressUnid as mdi2 in InitPanel, since SubControllerID defaults to 0, so
            // every Dev made here is physically parented to the on-board controller.
            int mdiModuleID = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Controller, DeviceID = 2 });
            // Per-item failures among outputs are logged and skipped, but any other exception is
            // logged and rethrown, so nothing is queued for that call.
            try
            {
                foreach (var input in inputs)
                {
                    // Prevents exceptions from bad data coming in from ICS
                    var z9Address = GetZ9DevAddress(DevType.Sensor, input.DeviceAddress);
                    // Inputs whose address GetZ9DevAddress cannot map are skipped, so no Dev with
                    // their unid exists for the door loop to find.
                    if (z9Address.HasValue == false)
                        continue;

                    Sensor z9Input = new Sensor();
                    z9Input.SensorConfig = new SensorConfig();
                    Z9.Protobuf.SpCoreProtoUtil.InitRequired(z9Input.SensorConfig);
                    z9Input.SensorConfig.RecordData = false;
                    // Times are converted by multiplying by 1000; a DebounceTime of 2 gives a
                    // Debounce of 2000.
                    z9Input.SensorConfig.Debounce = input.DebounceTime * 1000;
                    SupervisionType supervision = input.Supervision;
                    // NO and NC link to supervision unid 1 created in InitPanel and differ only in
                    // Invert. Both inverts without a supervision link, and NONE keeps Invert
                    // false. Any other value leaves both fields untouched.
                    switch (supervision)
                    {
                        case SupervisionType.NONE:
                            z9Input.SensorConfig.Invert = false;
                            break;
                        case SupervisionType.Both:
                            z9Input.SensorConfig.Invert = true;
                            break;
                        case SupervisionType.NO:
                            z9Input.SensorConfig.SupervisionUnid = 1;
                            z9Input.SensorConfig.Invert = true;
                            break;
                        case SupervisionType.NC:
                            z9Input.SensorConfig.SupervisionUnid = 1;
                            z9Input.SensorConfig.Invert = false;
                            break;
                    }

                    Dev z9Device = new Dev();
                    Z9.Protobuf.SpCoreProtoUtil.InitRequired(z9Device);
                    z9Device.Name = !z9Address.HasValue ? string.Empty : z9Address.ToString();
                    z9Device.Unid = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Sensor, DeviceID = input.DeviceAddress });
                    z9Device.Address = GetZ9Address(DevType.Sensor, input.DeviceAddress);
                    z9Device.Enabled = true;
                    z9Device.DevType = DevType.Sensor;
                    // Input addresses 0, 2, 6 and 8 are modelled as MDI sensors and every other
                    // address as a QEX sensor; for example, address 3 becomes
                    // DevModNcompassQexSensor.
                    z9Device.DevMod = input.DeviceAddress == 0 || input.DeviceAddress == 2 || input.DeviceAddress == 6 || input.DeviceAddress == 8
                        ? DevMod.DevModNcompassMdiSensor
                        : DevMod.DevModNcompassQexSensor;
                    z9Device.DevPlatform = DevPlatform.Platform5030X;
                    z9Device.DevAddrSpace = DevAddrSpace.NcompassSensors;
                    z9Device.PhysicalParentUnid = mdiModuleID;
                    z9Device.ExtSensor = z9Input;

                    controllerDevices.Add(z9Device);
                }

                foreach (var output in outputs)
                {
                    // Each output is wrapped on its own, so one failing output is logged and the
                    // rest are still converted.
                    try
                    {
                        var z9Address = GetZ9DevAddress(DevType.Actuator, output.DeviceAddress);
                        if (z9Address.HasValue == false)
                        {
                            continue;
                        }
                        Actuator z9Actuator = new Actuator();
                        z9Actuator.ActuatorConfig = new ActuatorConfig();
                        Z9.Protobuf.SpCoreProtoUtil.InitRequired(z9Actuator.ActuatorConfig);
                        SupervisionType supervision = output.Supervision;
                        // PulseTime is scaled by 1000 like the input debounce; the door loop later
                        // resets this pulse to 0 on actuators used as door strikes.
                        z9Actuator.ActuatorConfig.DefaultPulse = output.PulseTime * 1000;

                        Dev z9Device = new Dev();
                        Z9.Protobuf.SpCoreProtoUtil.InitRequired(z9Device);
                        z9Device.Unid = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Actuator, DeviceID = output.DeviceAddress });
                        z9Device.Address = GetZ9Address(DevType.Actuator, output.DeviceAddress);
                        z9Device.Name = z9Address.ToString();
                        z9Device.Enabled = true;
                        z9Device.DevType = DevType.Actuator;
                        z9Device.DevMod = DevMod.DevModNcompassRelayActuator;
                        z9Device.DevPlatform = DevPlatform.Platform5030X;
                        z9Device.DevAddrSpace = DevAddrSpace.NcompassRelayActuators;
                        z9Device.PhysicalParentUnid = mdiModuleID;
                        z9Device.ExtActuator = z9Actuator;

                        controllerDevices.Add(z9Device);
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }
                }

                foreach (var reader in readers)
                {
                    // The reader Dev is built even when its address does not map, but it is only
                    // added to controllerDevices at the end of the loop when z9Address has a
                    // value.
                    Dev z9Credreader = new Dev();
                    var z9Address = GetZ9DevAddress(DevType.CredReader, reader.DeviceAddress);
                    z9Credreader.Name = !z9Address.HasValue ? string.Empty : z9Address.ToString();
                    z9Credreader.Unid = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.CredReader, DeviceID = reader.DeviceAddress });
                    z9Credreader.Address = GetZ9Address(DevType.CredReader, reader.DeviceAddress);
                    z9Credreader.Enabled = true;
                    z9Credreader.DevType = DevType.CredReader;
                    z9Credreader.DevPlatform = DevPlatform.Platform5030X;
                    z9Credreader.DevAddrSpace = DevAddrSpace.NcompassSmartCardReaders;
                    z9Credreader.PhysicalParentUnid = mdiModuleID;

                    CredReader credReader = new CredReader();
                    credReader.CredReaderConfig = new CredReaderConfig();
                    Z9.Protobuf.SpCoreProtoUtil.InitRequired(credReader.CredReaderConfig);
                    // Points at key map unid 1, the AUTO key map queued by InitPanel.
                    credReader.CredReaderConfig.KeyMapUnid = 1;

                    /*********
                     * The LED/CredLed should be an {offset value} + Readers DeviceAddress column in the .xls
                     * The LED.Unid should be the Dev.Unid value the LED gets mapped to
                     * The LED.Address should be the hardware DDC from the canonical.xml
                     */
                    switch (reader.ReaderInterface)
                    {
                        case ReaderInterfaceType.HID:
                            credReader.CredReaderConfig.CommType = CredReaderCommType.Keypad0V;
                            credReader.CredReaderConfig.LedType = CredReaderLedType.Cred025v;
                            credReader.CredReaderConfig.AllDataLayouts = true;

                            // Green LED
                            Actuator greenLed = new Actuator();
                            greenLed.ActuatorConfig = new ActuatorConfig();
                            Z9.Protobuf.SpCoreProtoUtil.InitRequired(greenLed.ActuatorConfig);
                            // Only reader addresses 0 and 1 have an entry in GREEN_LED_DDC_MAP.
                            // For other readers this break leaves the switch without creating an
                            // LED Dev, but the reader itself is still kept.
                            if (reader.DeviceAddress < 0 || reader.DeviceAddress >= GREEN_LED_DDC_MAP.Length)
                                break;

                            Dev greenLedDev = new Dev();
                            Z9.Protobuf.SpCoreProtoUtil.InitRequired(greenLedDev);
                            // The LED unid is the actuator unid for DeviceAddress plus
                            // GREEN_LED_OFFSET; for example, reader 0 gives DeviceID 400. The door
                            // loop builds the same value to link the LED to its door.
                            greenLedDev.Unid = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Actuator, DeviceID = reader.DeviceAddress + GREEN_LED_OFFSET }); ;
                            greenLedDev.Address = GetZ9ReaderActuator(Z9ReaderActuator.Green, reader.DeviceAddress);
                            // Names are one-based, so reader 0's LED is named Green LED Reader 1.
                            greenLedDev.Name = String.Format("Green LED Reader {0}", reader.DeviceAddress + 1);
                            greenLedDev.Enabled = true;
                            greenLedDev.DevType = DevType.Actuator;
                            greenLedDev.DevMod = DevMod.DevModNcompassRelayActuator;
                            greenLedDev.DevPlatform = DevPlatform.Platform5030X;
                            greenLedDev.DevAddrSpace = DevAddrSpace.NcompassRelayActuators;
                            greenLedDev.DevUse = DevUse.DevUseCredReaderLedActuator;
                            greenLedDev.PhysicalParentUnid = mdiModuleID;
                            greenLedDev.ExtActuator = greenLed;

                            controllerDevices.Add(greenLedDev);
                            break;
                        case ReaderInterfaceType.OSDP:
                            credReader.CredReaderConfig.CommType = CredReaderCommType.Osdp;
                            credReader.CredReaderConfig.TamperType = CredReaderTamperType.Open;
                            credReader.CredReaderConfig.LedType = CredReaderLedType.Serial3Led;
                            credReader.CredReaderConfig.AllDataLayouts = true;
                            // OSDP readers carry their OSDP address in the Dev's Port field; HID
                            // readers leave Port unset.
                            z9Credreader.Port = reader.OsdpAddress;
                            break;
                    }
                    z9Credreader.ExtCredReader = credReader;

                    if (z9Address.HasValue)
                        controllerDevices.Add(z9Credreader);
                }

                // Runs after all sensors, actuators and readers have been added, because each door
                // links to them by searching controllerDevices.
                foreach (var door in doors)
                {
                    Door z9Door = new Door();
                    ApbConfig apb = new ApbConfig();
                    Z9.Protobuf.SpCoreProtoUtil.InitRequired(apb);
                    // Anti-passback stays disabled unless the door's APBType is AntiPassback, in
                    // which case it becomes normal and soft, using the door's timed flag and
                    // cooldown.
                    apb.ApbMethod = ApbMethod.Disabled;
                    if (door.APBType == PassbackType.AntiPassback)
                    {
                        apb.ApbMethod = ApbMethod.Normal;
                        apb.ApbMode = ApbMode.Soft;
                        apb.ApbTimed = door.APBTimed;
                        apb.ApbTimedDuration = door.APBCooldownTime;
                    }
                    else
                    {
                        apb.ApbMethod = ApbMethod.Disabled;
                    }

                    z9Door.DoorConfig = new DoorConfig();
                    z9Door.DoorConfig.DefaultDoorMode = ConvertDoorMode(door.ReaderIn.DefaultReaderMode);
                    // Bit value 16 in DoorFlags turns ActivateStrikeOnRex off; with the bit clear
                    // it is on.
                    z9Door.DoorConfig.ActivateStrikeOnRex = (door.DoorFlags & 16) > 0 ? false : true;
                    z9Door.DoorConfig.MinStrikeTime = 0;
                    // StrikeMode 1 maps to Safe and 2 maps to Fire; 0 and every other value fall
                    // through to Normal.
                    switch (door.StrikeMode)
                    {
                        case 1:
                            z9Door.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.Safe;
                            break;
                        case 2:
                            z9Door.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.Fire;
                            break;
                        default:
                        case 0:
                            z9Door.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.Normal;
                            break;
                    }
                    // Bit value 16384 in DoorFlags selects Track2 for access-granted use tracking,
                    // otherwise Track1.
                    z9Door.DoorConfig.AccessGrantedDoorUseTracking = (door.DoorFlags & 16384) > 0 ? DoorUseTracking.Track2 : DoorUseTracking.Track1;
                    z9Door.DoorConfig.MomentaryUnlockDoorUseTracking = DoorUseTracking.Off;
                    z9Door.DoorConfig.DoorOpenClosedEvts = true;
                    z9Door.DoorConfig.DoorLockedUnlockedEvts = true;

                    // Strike and held times are only set when the door has a strike, and a zero
                    // extended or held value is derived from the base one. With StrikeDuration 5
                    // and the other three at 0, the results are StrikeTime 5000,
                    // ExtendedStrikeTime 10000, HeldTime 5000 and ExtendedHeldTime 10000.
                    if (door.DoorStrike != null)
                    {
                        z9Door.DoorConfig.StrikeTime = door.StrikeDuration * 1000;
                        z9Door.DoorConfig.ExtendedStrikeTime = (door.ExtendedStrikeDuration == 0) ? (door.StrikeDuration * 2 * 1000) : door.ExtendedStrikeDuration * 1000; // Times 2 to be double the standard strike
                        z9Door.DoorConfig.HeldTime = (door.DoorHeldTime == 0) ? (door.StrikeDuration * 1000) : (door.DoorHeldTime * 1000);
                        // HeldTime is already scaled by 1000, so the doubled default is not scaled
                        // again.
                        z9Door.DoorConfig.ExtendedHeldTime = (door.ExtendedDoorHeldTime == 0) ? (z9Door.DoorConfig.HeldTime * 2) : door.ExtendedDoorHeldTime * 1000; // Times 2 default
                    }
                    z9Door.DoorConfig.ApbConfig = apb;

                    z9Door.DoorConfig.FollowerStrikeTime = 0;
                    z9Door.DoorConfig.FollowerStrikeDelay = 0;
                    Dev z9Device = new Dev();
                    z9Device.Unid = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Door, DeviceID = door.ID });
                    z9Device.Name = $"Door {door.ID}";
                    // The Dev address is one-based, so door ID 0 gets address 1.
                    z9Device.Address = (door.ID + 1).ToString();
                    z9Device.Enabled = true;
                    z9Device.DevType = DevType.Door;
                    z9Device.DevMod = DevMod.DevModNcompassDoor;
                    z9Device.DevPlatform = DevPlatform.Platform5030X;
                    z9Device.PhysicalParentUnid = mdiModuleID;
                    z9Device.ExtDoor = z9Door;

                    controllerDevices.Add(z9Device);

                    // Set the door on the credreader
                    var tempId = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.CredReader, DeviceID = door.ReaderIn.DeviceAddress });
                    // FirstOrDefault returns null if the reader was skipped, and the link is
                    // then not set.
                    var inCredReader = controllerDevices.FirstOrDefault(z => z.Unid == tempId);
                    if (inCredReader != null)
                    {
                        // The reader becomes a logical child of the door, and its DevUse is set
                        // here rather than in the reader loop.
                        inCredReader.LogicalParentUnid = z9Device.Unid;
                        inCredReader.DevUse = DevUse.DevUseCredReader;
                    }

                    // Find the matching green Prox LED in Dev list
                    var tempGreenLedId = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Actuator, DeviceID = door.ReaderIn.DeviceAddress + GREEN_LED_OFFSET });
                    // No Dev is found when the reader loop created no green LED for this reader,
                    // for example an OSDP reader, and then nothing is linked.
                    var greenLedDev = controllerDevices.FirstOrDefault(z => z.Unid == tempGreenLedId);
                    if (greenLedDev != null)
                        greenLedDev.LogicalParentUnid = z9Device.Unid;


                    // APGroup1
                    if (door.APConfigType == AccessConfigType.APGroup1 && door.MasterAP != -1)
                    {
                        // A group member door with a MasterAP becomes a logical child of the
                        // master door's Dev, with MasterAP used as that door's ID.
                        z9Device.LogicalParentUnid = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Door, DeviceID = door.MasterAP });
                        z9Device.DevUse = DevUse.DevUseDoorAccessGroup;
                    }

                    // Standard door configuration
                    if (door.APConfigType != AccessConfigType.APGroup1)
                    {
                        // Set the door on the REX and door contact inputs if existing.
                        if (door.Rex1 != null)
                        {
                            // Only doors outside APGroup1 get here, so group member doors leave
                            // their REX, contact and strike devices unlinked. The REX Dev becomes
                            // the request-to-exit sensor of this door.
                            tempId = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Sensor, DeviceID = door.Rex1.DeviceAddress });
                            // As with the reader, a REX input that was skipped as unmapped gives
                            // null here and is not linked.
                            var rexInput = controllerDevices.FirstOrDefault(z => z.Unid == tempId);
                            if (rexInput != null)
                            {
                                rexInput.DevUse = DevUse.DevUseRequestToExitSensor;
                                rexInput.LogicalParentUnid = z9Device.Unid;
                            }
                        }
                        if (door.DoorContact != null)
                        {
                            // The door contact is found the same way and marked as the door-close
                            // sensor of this door.
                            tempId = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Sensor, DeviceID = door.DoorContact.DeviceAddress });
                            var doorContact = controllerDevices.FirstOrDefault(z => z.Unid == tempId);
                            if (doorContact != null)
                            {
                                doorContact.DevUse = DevUse.DevUseDoorCloseSensor;
                                doorContact.LogicalParentUnid = z9Device.Unid;
                            }
                        }
                        // Set the door on the actuator/DoorStrike
                        if (door.DoorStrike != null)
                        {
                            tempId = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.Actuator, DeviceID = door.DoorStrike.DeviceAddress });
                            var doorStrike = controllerDevices.FirstOrDefault(z => z.Unid == tempId);
                            // A strike that was not built ends this door's iteration; since this
                            // is the last step, nothing else for the door is skipped.
                            if (doorStrike == null)
                                continue;
                            doorStrike.DevUse = DevUse.DevUseDoorStrikeActuator;
                            doorStrike.LogicalParentUnid = z9Device.Unid;
                            doorStrike.ExtActuator.ActuatorConfig.DefaultPulse = 0; // We don't want to use the default that ICS sends, we want to have processes handle setting local Actuator pulses.
                        }
                    }
                }
                // All Devs go into the DbChange in creation order, so sensors come first and doors
                // come after the readers.
                dbChange.Dev.AddRange(controllerDevices);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                // Rethrowing skips QueueDbChange, so a failed download queues nothing.
                throw;
            }
            QueueDbChange(dbChange, UCommon.Base.UCommandType.DownloadHardware);
        }

        /// <summary>
        /// Returns the hardware address for one of a reader's LED or beeper actuators, read from
        /// that type's DDC map at index id. id must be 0 or 1, the length of each map, and callers
        /// check this first, as the green LED code does. An unlisted actuatorType returns an empty
        /// string.
        /// </summary>
        protected string GetZ9ReaderActuator(Z9ReaderActuator actuatorType, int id)
        {
            string addr = string.Empty;
            ControllerDevMap cdm = null;
            Z9Controller.ControllerDeviceMapping.TryGetValue(PanelType, out cdm);

            switch (actuatorType)
            {
                case Z9ReaderActuator.Red:
                    addr = Z9.Protobuf.DevAddrAuto.DevAddrToAddress(RED_LED_DDC_MAP[id]);
                    break;
                case Z9ReaderActuator.Green:
                    addr = Z9.Protobuf.DevAddrAuto.DevAddrToAddress(GREEN_LED_DDC_MAP[id]);
                    break;
                case Z9ReaderActuator.Beeper:
                    addr = Z9.Protobuf.DevAddrAuto.DevAddrToAddress(BEEP_LED_DDC_MAP[id]);
                    break;
            }
            return addr;
        }

        protected override void SendBranding()
        {
            // No need to do anything here yet.
        }

    }
}
