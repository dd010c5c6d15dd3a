/*
 * Converts a ZK access panel's setup into Z9 protobuf database changes and queues them for the
 * panel. InitPanel builds the fixed device tree: a controller with DeviceID 1, its on-board CPU
 * with DeviceID 2, and three diagnostic sensors under that CPU. It also builds a key map, a
 * holiday calendar and an optional reader display config, clears the panel and queues everything
 * as a schema update. DownloadHardware then turns inputs, outputs, readers and doors into Dev
 * records parented to those same controller and CPU ids, and reader configs point back at
 * InitPanel's key map unid 1 and display config unid 100. CreateAdminAccount separately queues an
 * admin privilege, credential template and credential.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using UCommon.AccessControl;
using UCommon;
using UCommon.Base;
using Z9.Protobuf;
using Z9.Spcore.Proto;
using System.Timers;
using Newtonsoft.Json;
using UCommon.Enum;
using UCommon.General.DynamicForms;
using Timer = System.Timers.Timer;
using Google.Protobuf;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using NLog;
using System.Security.Policy;

namespace DalleMex.Z9SDK
{
    /// <summary>
    /// Each C3-versus-INBIO choice in this class is made the same way: ControllerType IN08, IN10 or
    /// IN01 selects the C3 address spaces, address maps and CPU model, and any other type selects
    /// the INBIO ones.
    /// </summary>
    internal class ZKController : Z9Controller
    {
        /// <summary>
        /// Device ids for the three diagnostic sensors that InitPanel creates. Each is combined
        /// with DevType.Controller through GetZ9Id, so they share an id space with the controller
        /// (1) and the CPU (2).
        /// </summary>
        internal static readonly int ZK_TAMPER_UNID = 10;
        internal static readonly int ZK_POWER_UNID = 11;
        internal static readonly int ZK_BATTERY_UNID = 12;

        /// <summary>
        /// Added to a reader's DeviceAddress to form a separate actuator DeviceID for that reader's
        /// red LED. Reader 2 therefore gets red LED id 302. DownloadHardware uses the same sum
        /// again to find the LED when it links it to a door.
        /// </summary>
        internal static readonly int RED_LED_OFFSET = 300;
        /// <summary>
        /// Green LED counterpart of RED_LED_OFFSET: reader 2 gets actuator DeviceID 402.
        /// </summary>
        internal static readonly int GREEN_LED_OFFSET = 400;
        /// <summary>
        /// Beeper counterpart of the LED offsets: reader 2 gets actuator DeviceID 502.
        /// </summary>
        internal static readonly int BEEPER_OFFSET = 500;
        // LED mapping for non-INBIO panels
        internal static readonly DevAddr[] GREEN_LED_MAP = {
            DevAddr.ZkC3GreenLed1,
            DevAddr.ZkC3GreenLed2,
            DevAddr.ZkC3GreenLed3,
            DevAddr.ZkC3GreenLed4
        };
        /// <summary>
        /// Like every reader map here, this is indexed directly by the reader's DeviceAddress in
        /// GetZ9ReaderActuator. Only indexes 0 to 3 are valid, and any other index throws
        /// IndexOutOfRangeException.
        /// </summary>
        internal static readonly DevAddr[] BEEP_LED_MAP = {
            DevAddr.ZkC3Beeper1,
            DevAddr.ZkC3Beeper2,
            DevAddr.ZkC3Beeper3,
            DevAddr.ZkC3Beeper4
        };

        // LED mapping for INBIO panel
        internal static readonly DevAddr[] RED_LED_INBIO_MAP = {
            DevAddr.ZkInbioRedLed1,
            DevAddr.ZkInbioRedLed2,
            DevAddr.ZkInbioRedLed3,
            DevAddr.ZkInbioRedLed4
        };
        /// <summary>
        /// INBIO green LED addresses, one per reader, indexed by reader DeviceAddress 0 to 3.
        /// </summary>
        internal static readonly DevAddr[] GREEN_LED_INBIO_MAP = {
            DevAddr.ZkInbioGreenLed1,
            DevAddr.ZkInbioGreenLed2,
            DevAddr.ZkInbioGreenLed3,
            DevAddr.ZkInbioGreenLed4
        };
        /// <summary>
        /// INBIO beeper addresses, one per reader, indexed by reader DeviceAddress 0 to 3.
        /// </summary>
        internal static readonly DevAddr[] BEEP_LED_INBIO_MAP = {
            DevAddr.ZkInbioBeeper1,
            DevAddr.ZkInbioBeeper2,
            DevAddr.ZkInbioBeeper3,
            DevAddr.ZkInbioBeeper4
        };

        /// <summary>
        /// Passes all connection details straight to the base controller and adds no state of its
        /// own.
        /// </summary>
        internal ZKController(int driverId, uint controllerID, string address, int port)
            : base(driverId,controllerID,address,port)
        {
        }

        /// <summary>
        /// Builds one DbChange holding an admin privilege, a user/password credential template and
        /// an admin credential, then queues it as an ADD. The credential refers to the template and
        /// privilege by their unid 1000, so those two unids and the credential's arguments must
        /// stay in step.
        /// </summary>
        protected override void CreateAdminAccount()
        {
            // create priv
            Priv priv = CommonAppPrivs.ADMIN();
            // Fixed unid. It is passed to CommonCreds.ADMIN below as the privilege reference.
            priv.Unid = 1000;

            // credtemplate
            CredTemplate credTemplate = CommonCredTemplates.APP_USER_PASS();
            // Fixed unid, passed to CommonCreds.ADMIN below as the template reference.
            credTemplate.Unid = 1000;

            // cred
            MacAddress.Replace(":", "");
            string pwd = "pass";
            // The value handed to CommonCreds.ADMIN is AdminPassword when it is set. When
            // AdminPassword is null or empty, the fixed default string above is used instead.
            string username = string.IsNullOrEmpty(AdminPassword) ? pwd : AdminPassword;
            Cred cred = CommonCreds.ADMIN(credTemplate.Unid, priv.Unid, username);
            // int.MaxValue keeps the admin credential's unid at the top of the int range.
            cred.Unid = int.MaxValue;

            // All three records go into one DbChange, so a single queued ADD carries the
            // privilege, the template and the credential that references them.
            DbChange dc = new DbChange();

            dc.Priv.Add(priv);
            dc.CredTemplate.Add(credTemplate);
            dc.Cred.Add(cred);
            QueueDbChange(dc, UCommandType.ADD);


            // add an event entry 
            RaiseSingleEvent(ControllerID, 0, 0, EventSource.Gateway, "PWD123", pwd);
        }

        /// <summary>
        /// Builds the panel's base schema in one DbChange: key map, holiday calendar and types,
        /// controller and CPU devices, the tamper, power and battery sensors, and a reader display
        /// config when OsdpColorConfig is present. The panel is then cleared and the change queued
        /// as UPDTSCHEMA. Any exception is logged and nothing is queued.
        /// </summary>
        protected override void InitPanel(List<SubController> subs)
        {
            var dc = new DbChange();
            try
            {
#region keymap
                    // Unid 1 is the key map that every reader created in DownloadHardware points
                    // to through KeyMapUnid = 1.
                    KeyMap keyMap = CommonKeyMaps.AUTO();
                    keyMap.Unid = 1;
                    dc.KeyMap.Add(keyMap);
#endregion
#region hcal
                    // A single calendar with unid 1 holds all eight holiday types created below.
                    var hc = new HolCal();
                    hc.Name = "RequiredCalendar";
                    hc.Unid = 1;
                    var holTypes = new List<HolType>();
                    // Creates eight holiday types with unids 1 to 8 and tags TYPE0 to TYPE7. Unid
                    // i is tagged TYPE(i-1), so unid 1 is TYPE0 and unid 8 is TYPE7.
                    for (int i = 1; i < 9; i++)
                    {
                        var ht = new HolType()
                        {
                            Unid = i,
                            Tag = "TYPE" + (i - 1),
                            Name = "Holiday Group " + i
                        };

                        holTypes.Add(ht);
                    }

                    dc.HolCal.Add(hc);
                    dc.HolType.AddRange(holTypes);
                    #endregion
#region panel
                    // The controller lists the CPU's id (Controller, DeviceID 2) as a physical
                    // child, and the CPU below names the controller as its physical parent. Both
                    // links are built from the same GetZ9Id inputs, so the two stay in step.
                    var controller = new Dev
                    {
                        PhysicalChildrenUnid =
                        {
                            GetZ9Id(new Z9AddressUnid
                            {
                                DeviceType = DevType.Controller,
                                DeviceID = 2
                            })
                        }
                    };
                    SpCoreProtoUtil.InitRequired(controller, false);

                    var controllerConfig = new ControllerConfig();
                    SpCoreProtoUtil.InitRequired(controllerConfig, false);
                    controller.ExtController = new Controller() { ControllerConfig = controllerConfig };
                    controller.Address = "";
                    controller.Name = "Atlas";
                    // Controller DeviceID 1 gives the unid that DownloadHardware recomputes as
                    // dvnID and uses as the parent of every door.
                    controller.Unid = GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Controller,
                        DeviceID = 1
                    });
                    controller.MacAddress = MacAddress;
                    controller.Enabled = true;
                    // Changed to ZK platform
                    controller.DevPlatform = DevPlatform.Zk;
                    controller.DevType = DevType.Controller;
                    controller.DevMod = PanelType;
                    controller.DevUse = DevUse.Controller;

                    Dev cpu = new Dev();
                    SpCoreProtoUtil.InitRequired(cpu, false);
                    // CPU DeviceID 2 gives the unid that DownloadHardware recomputes as cpuID and
                    // uses as the physical parent of every input, output, reader and reader
                    // actuator.
                    cpu.Unid = GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Controller,
                        DeviceID = 2
                    });
                    cpu.Name = "Atlas On-board";

                    // changed cpu address to loopback, so the cpu specific commands will route locally
                    cpu.Address = "127.0.0.1";
                    cpu.Enabled = true;
                    // Changed to ZK platform
                    cpu.DevPlatform = DevPlatform.Zk;
                    cpu.DevType = DevType.Controller;
                    cpu.DevSubType = DevSubType.Cpu;
                    // The C3 CPU model is chosen for IN08, IN10 and IN01. Every other
                    // ControllerType gets the INBIO CPU model.
                    cpu.DevMod = ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01 ? DevMod.ZkC3Cpu : DevMod.ZkInbioCpu;

                    cpu.PhysicalParentUnid = controller.Unid;

                    SpCoreProtoUtil.InitRequired(cpu, false);

                    dc.Dev.Add(controller);
                    dc.Dev.Add(cpu);

                    // diagnostic sensors
                    Sensor diagnostic0 = new Sensor();
                    diagnostic0.SensorConfig = new SensorConfig();
                    SpCoreProtoUtil.InitRequired(diagnostic0.SensorConfig, false);

                    // Data recording is turned off for this diagnostic sensor.
                    diagnostic0.SensorConfig.RecordData = false;

                    Dev diag0 = new Dev();
                    SpCoreProtoUtil.InitRequired(diag0, false);
                    diag0.Name = "Tamper";
                    diag0.Unid = GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Controller,
                        DeviceID = ZK_TAMPER_UNID
                    });
                    diag0.LogicalParentUnid = controller.Unid;
                    diag0.PhysicalParentUnid = cpu.Unid;
                    diag0.DevPlatform = DevPlatform.Zk;
                    // The tamper input's address comes from the C3 or INBIO tamper DevAddr,
                    // converted to an address string by DevAddrAuto.
                    diag0.Address = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01 ) ? Z9.Protobuf.DevAddrAuto.DevAddrToAddress(DevAddr.ZkC3Tamper) : Z9.Protobuf.DevAddrAuto.DevAddrToAddress(DevAddr.ZkInbioTamper);
                    diag0.Enabled = true;
                    diag0.DevType = DevType.Sensor;
                    diag0.DevMod = DevMod.BasicSensor;
                    diag0.DevUse = DevUse.Tamper;
                    // The address space must match the DevAddr family picked on the Address line
                    // above, so both lines use the same ControllerType test.
                    diag0.DevAddrSpace = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01 ) ? DevAddrSpace.ZkC3Sensor : DevAddrSpace.ZkInbioSensor;

                    diag0.ExtSensor = diagnostic0;

                    dc.Dev.Add(diag0);

                    Sensor diagnostic1 = new Sensor();
                    diagnostic1.SensorConfig = new SensorConfig();
                    SpCoreProtoUtil.InitRequired(diagnostic1.SensorConfig, false);

                    diagnostic1.SensorConfig.RecordData = false;

                    Dev diag1 = new Dev();
                    SpCoreProtoUtil.InitRequired(diag1, false);
                    diag1.Name = "Power";
                    diag1.Unid = GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Controller,
                        DeviceID = ZK_POWER_UNID
                    });
                    diag1.LogicalParentUnid = controller.Unid;
                    diag1.PhysicalParentUnid = cpu.Unid;
                    diag1.DevPlatform = DevPlatform.Zk;
                    // The power sensor uses the C3 or INBIO power address, chosen by the same
                    // ControllerType test as its address space below.
                    diag1.Address = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01 ) ? Z9.Protobuf.DevAddrAuto.DevAddrToAddress(DevAddr.ZkC3Power) : Z9.Protobuf.DevAddrAuto.DevAddrToAddress(DevAddr.ZkInbioPower);
                    diag1.Enabled = true;
                    diag1.DevType = DevType.Sensor;
                    diag1.DevMod = DevMod.BasicSensor;
                    diag1.DevUse = DevUse.PowerFail;
                    diag1.DevAddrSpace = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01 ) ? DevAddrSpace.ZkC3Sensor : DevAddrSpace.ZkInbioSensor;

                    diag1.ExtSensor = diagnostic1;
                    dc.Dev.Add(diag1);


                    Sensor diagnostic2 = new Sensor();
                    diagnostic2.SensorConfig = new SensorConfig();
                    SpCoreProtoUtil.InitRequired(diagnostic2.SensorConfig, false);
                    diagnostic2.SensorConfig.RecordData = false;

                    Dev diag2 = new Dev();
                    SpCoreProtoUtil.InitRequired(diag2, false);
                    diag2.Name = "Battery";
                    diag2.Unid = GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Controller,
                        DeviceID = ZK_BATTERY_UNID
                    });
                    diag2.LogicalParentUnid = controller.Unid;
                    diag2.PhysicalParentUnid = cpu.Unid;
                    diag2.DevPlatform = DevPlatform.Zk;
                    // The battery sensor uses the C3 or INBIO battery address, chosen by the same
                    // ControllerType test as its address space below.
                    diag2.Address = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01 ) ? Z9.Protobuf.DevAddrAuto.DevAddrToAddress(DevAddr.ZkC3Battery) : Z9.Protobuf.DevAddrAuto.DevAddrToAddress(DevAddr.ZkInbioBattery);
                    diag2.Enabled = true;
                    diag2.DevType = DevType.Sensor;
                    diag2.DevMod = DevMod.BasicSensor;
                    diag2.DevUse = DevUse.LowBattery;
                    diag2.DevAddrSpace = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01 ) ? DevAddrSpace.ZkC3Sensor : DevAddrSpace.ZkInbioSensor;

                    diag2.ExtSensor = diagnostic2;

                    dc.Dev.Add(diag2);

                    // The display config is built only when OsdpColorConfig is set. Its unid 100
                    // is the value DownloadHardware assigns as DisplayConfigUnid to OSDP readers,
                    // and only when this same config is non-null.
                    if (DrateLixDriver.OsdpColorConfig != null)
                    {
                        CredReaderDisplayConfig readerDisplay = new CredReaderDisplayConfig { Unid = 100 };
                        // Each state below is added only when its configured string is non-empty
                        // and parses as a CredReaderLedColor name. Enum.TryParse overwrites the
                        // pre-set color, so an unparseable name does not fall back to that preset:
                        // the element is simply left out.
                        if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.NormalState))
                        {
                            CredReaderLedColor color = CredReaderLedColor.Red;
                            if (Enum.TryParse(DrateLixDriver.OsdpColorConfig.NormalState, out color))
                            {
                                CredReaderDisplayConfigElement normalState = new CredReaderDisplayConfigElement();
                                normalState.State = CredReaderDisplayStateType.Normal;
                                normalState.Pattern = new CredReaderDisplayPattern();
                                CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry item = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
                                // LED pattern key 0 is the only LED entry used in every element
                                // here.
                                item.Key = 0;
                                item.Value = new CredReaderLedDisplayPattern();
                                // In the normal state the LED stays disabled and shows the
                                // configured color as its inactive color, with the beeper off.
                                item.Value.InactiveLedColor = color;
                                item.Value.LedActivityState = ActivityState.Disabled;
                                normalState.Pattern.LedPatterns.Add(item);
                                normalState.Pattern.BeeperActivityState = ActivityState.Disabled;
                                readerDisplay.Elements.Add(normalState);
                            }
                        }
                        if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.UnlockedState))
                        {
                            CredReaderLedColor color = CredReaderLedColor.Green;
                            if (Enum.TryParse(DrateLixDriver.OsdpColorConfig.UnlockedState, out color))
                            {
                                CredReaderDisplayConfigElement unlocked = new CredReaderDisplayConfigElement();
                                // This element applies only while the door is in Unlocked mode. It
                                // shows the configured color solid and keeps the beeper silent.
                                unlocked.DoorModeType = DoorModeType.Unlocked;
                                unlocked.State = CredReaderDisplayStateType.Normal;
                                unlocked.Pattern = new CredReaderDisplayPattern();
                                CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry item = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
                                item.Key = 0;
                                item.Value = new CredReaderLedDisplayPattern();
                                item.Value.ActiveLedColor = color;
                                item.Value.LedActivityState = ActivityState.Solid;
                                unlocked.Pattern.LedPatterns.Add(item);
                                unlocked.Pattern.BeeperActivityState = ActivityState.Disabled;
                                readerDisplay.Elements.Add(unlocked);
                            }
                        }
                        if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.AccessGrantState))
                        {
                            CredReaderLedColor color = CredReaderLedColor.Green;
                            if (Enum.TryParse(DrateLixDriver.OsdpColorConfig.AccessGrantState, out color))
                            {
                                CredReaderDisplayConfigElement accessGrant = new CredReaderDisplayConfigElement();
                                accessGrant.State = CredReaderDisplayStateType.AccessGrant;
                                accessGrant.Pattern = new CredReaderDisplayPattern();
                                CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry item = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
                                item.Key = 0;
                                item.Value = new CredReaderLedDisplayPattern();
                                item.Value.ActiveLedColor = color;
                                item.Value.LedActivityState = ActivityState.Solid;
                                accessGrant.Pattern.LedPatterns.Add(item);
                                // On access grant the LED is solid in the configured color and the
                                // beeper pulses once. The pulse has a sub-pulse width of 150, no
                                // spacing and a limit of 1.
                                accessGrant.Pattern.BeeperActivityState = ActivityState.Pattern;
                                accessGrant.Pattern.BeeperPattern = new RepeatingPulsePattern();
                                accessGrant.Pattern.BeeperPattern.PulseSpacing = 0;
                                accessGrant.Pattern.BeeperPattern.SubPulseWidth = 150;
                                accessGrant.Pattern.BeeperPattern.PulseLimit = 1;
                                readerDisplay.Elements.Add(accessGrant);
                            }
                        }
                        if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.AccessDenyState))
                        {
                            CredReaderLedColor color = CredReaderLedColor.Red;
                            if (Enum.TryParse(DrateLixDriver.OsdpColorConfig.AccessDenyState, out color))
                            {
                                CredReaderDisplayConfigElement accessDenied = new CredReaderDisplayConfigElement();
                                accessDenied.State = CredReaderDisplayStateType.AccessDeny;
                                accessDenied.Pattern = new CredReaderDisplayPattern();
                                CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry item = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
                                item.Key = 0;
                                item.Value = new CredReaderLedDisplayPattern();
                                item.Value.ActiveLedColor = color;
                                item.Value.LedActivityState = ActivityState.Solid;
                                accessDenied.Pattern.LedPatterns.Add(item);
                                // On access deny the beeper pulses once with a sub-pulse width of
                                // 600, four times the grant beep of 150.
                                accessDenied.Pattern.BeeperActivityState = ActivityState.Pattern;
                                accessDenied.Pattern.BeeperPattern = new RepeatingPulsePattern();
                                accessDenied.Pattern.BeeperPattern.PulseSpacing = 0;
                                accessDenied.Pattern.BeeperPattern.SubPulseWidth = 600;
                                accessDenied.Pattern.BeeperPattern.PulseLimit = 1;
                                readerDisplay.Elements.Add(accessDenied);
                            }
                        }
                        if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.AccessGrantPendingPin))
                        {
                            CredReaderLedColor color = CredReaderLedColor.Green;
                            if (Enum.TryParse(DrateLixDriver.OsdpColorConfig.AccessGrantPendingPin, out color))
                            {
                                // One configured color feeds two elements: pending PIN and pending
                                // credential. Both blink the LED between the color and black, with
                                // width 500, spacing 500 and a limit of 10. The beeper gives two
                                // pulses with width 100 and spacing 100.
                                CredReaderDisplayConfigElement accessGrantPendingPin = new CredReaderDisplayConfigElement();
                                accessGrantPendingPin.State = CredReaderDisplayStateType.AccessGrantPendingPin;
                                accessGrantPendingPin.Pattern = new CredReaderDisplayPattern();
                                CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry item = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
                                item.Key = 0;
                                item.Value = new CredReaderLedDisplayPattern();
                                item.Value.ActiveLedColor = color;
                                item.Value.InactiveLedColor = CredReaderLedColor.Black;
                                item.Value.LedActivityState = ActivityState.Pattern;
                                item.Value.LedPattern = new RepeatingPulsePattern();
                                item.Value.LedPattern.SubPulseWidth = 500;
                                item.Value.LedPattern.PulseSpacing = 500;
                                item.Value.LedPattern.PulseLimit = 10;
                                accessGrantPendingPin.Pattern.LedPatterns.Add(item);
                                accessGrantPendingPin.Pattern.BeeperActivityState = ActivityState.Pattern;
                                accessGrantPendingPin.Pattern.BeeperPattern = new RepeatingPulsePattern();
                                accessGrantPendingPin.Pattern.BeeperPattern.PulseSpacing = 100;
                                accessGrantPendingPin.Pattern.BeeperPattern.SubPulseWidth = 100;
                                accessGrantPendingPin.Pattern.BeeperPattern.PulseLimit = 2;
                                readerDisplay.Elements.Add(accessGrantPendingPin);

                                // The variable is reused for the second element, which differs
                                // only in its state, AccessGrantPendingCredential.
                                accessGrantPendingPin = new CredReaderDisplayConfigElement();
                                accessGrantPendingPin.State = CredReaderDisplayStateType.AccessGrantPendingCredential;
                                accessGrantPendingPin.Pattern = new CredReaderDisplayPattern();
                                item = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
                                item.Key = 0;
                                item.Value = new CredReaderLedDisplayPattern();
                                item.Value.ActiveLedColor = color;
                                item.Value.InactiveLedColor = CredReaderLedColor.Black;
                                item.Value.LedActivityState = ActivityState.Pattern;
                                item.Value.LedPattern = new RepeatingPulsePattern();
                                item.Value.LedPattern.SubPulseWidth = 500;
                                item.Value.LedPattern.PulseSpacing = 500;
                                item.Value.LedPattern.PulseLimit = 10;
                                accessGrantPendingPin.Pattern.LedPatterns.Add(item);
                                accessGrantPendingPin.Pattern.BeeperActivityState = ActivityState.Pattern;
                                accessGrantPendingPin.Pattern.BeeperPattern = new RepeatingPulsePattern();
                                accessGrantPendingPin.Pattern.BeeperPattern.PulseSpacing = 100;
                                accessGrantPendingPin.Pattern.BeeperPattern.SubPulseWidth = 100;
                                accessGrantPendingPin.Pattern.BeeperPattern.PulseLimit = 2;
                                readerDisplay.Elements.Add(accessGrantPendingPin);

                            }
                        }

                        // The config is added even when no state parsed, in which case it has no
                        // elements.
                        dc.CredReaderDisplayConfig.Add(readerDisplay);
                    }

                    // The panel is cleared before the new schema is queued, so the UPDTSCHEMA
                    // change is applied to an emptied panel.
                    ClearPanel();

                    QueueDbChange(dc, UCommandType.UPDTSCHEMA);

                #endregion
            }
            catch (Exception ex)
            {
                // Any exception while building the schema is only logged. If it happens before the
                // queue call, no partial schema is sent.
                Logger.Error(ex);
            }
        }


        /// <summary>
        /// Converts the hardware lists into Dev records in one list and then links them. First come
        /// inputs, outputs and readers; readers also get per-reader LED and beeper actuators. Then
        /// doors are built, and each door attaches its reader, actuators, REX inputs, contact and
        /// strike by recomputing their unids and searching the list. Everything is queued as a
        /// single DownloadHardware change, or nothing is queued if any step throws.
        /// </summary>
        protected override void DownloadHardware(List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subControllers)
        {
            var dbChange = new DbChange();

            List<Dev> devs = new List<Dev>();
            // find the controller and cpu ids
            int dvnID = GetZ9Id(new Z9AddressUnid
            {
                DeviceType = DevType.Controller,
                DeviceID = 1
            });
            int cpuID = GetZ9Id(new Z9AddressUnid
            {
                DeviceType = DevType.Controller,
                DeviceID = 2
            });

            try
            {
                // convert inputs

                foreach (var item in inputs)
                {
                    // Inputs with no Z9 sensor address are skipped entirely. A door that later
                    // refers to such an input finds nothing and leaves it unlinked.
                    Nullable<DevAddr> addr = GetZ9DevAddress(DevType.Sensor, item.DeviceAddress);
                    if (addr != null)
                    {
                        var sens = new Sensor();
                        sens.SensorConfig = new SensorConfig();
                        SpCoreProtoUtil.InitRequired(sens.SensorConfig, false);
                        sens.SensorConfig.RecordData = false;
                        // debounce
                        sens.SensorConfig.Debounce = item.DebounceTime * 1000;

                        // Normally-closed wiring sets Invert. Any supervision type other than the
                        // two listed leaves Invert as InitRequired set it.
                        switch (item.Supervision)
                        {
                            case SupervisionType.NormalOpen:
                                sens.SensorConfig.Invert = false;
                                break;
                            case SupervisionType.NormalClose:
                                sens.SensorConfig.Invert = true;
                                break;
                         }

                    var dev = new Dev();
                    SpCoreProtoUtil.InitRequired(dev, false);
                    // The device name is the DevAddr enum member name for the input's address.
                    dev.Name = addr.ToString();
                    // A sensor's unid comes from its DeviceAddress. Door linking later rebuilds
                    // this same id to find the input.
                    dev.Unid = GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Sensor,
                        DeviceID = item.DeviceAddress
                    });
                    dev.Address = GetZ9Address(DevType.Sensor, item.DeviceAddress);
                    dev.Enabled = true;
                    dev.DevType = DevType.Sensor;
                    dev.DevMod = DevMod.BasicSensor;
                    // Change to ZK platform
                    dev.DevPlatform = DevPlatform.Zk;
                    // The address space follows the controller family: C3 for IN08, IN10 and IN01,
                    // INBIO for every other type.
                    dev.DevAddrSpace = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01) ? DevAddrSpace.ZkC3Sensor : DevAddrSpace.ZkInbioSensor;
                    dev.PhysicalParentUnid = cpuID;
                    dev.ExtSensor = sens;
                    devs.Add(dev);
                    }
                }

                // convert outputs
                foreach (var item in outputs)
                {

                    // Outputs with no Z9 actuator address are skipped and cannot be linked to a
                    // door as a strike.
                    var addr = GetZ9DevAddress(DevType.Actuator, item.DeviceAddress);
                    if (addr != null)
                    {
                        var actuator = new Actuator();
                        actuator.ActuatorConfig = new ActuatorConfig();
                        SpCoreProtoUtil.InitRequired(actuator.ActuatorConfig, false);


                        // supervision
                        switch (item.Supervision)
                        {
                            case SupervisionType.NormalOpen:
                                actuator.ActuatorConfig.Invert = false;
                                break;

                            case SupervisionType.NormalClose:
                                actuator.ActuatorConfig.Invert = true;
                                break;

                            default:
                                break;
                        }

                        // convert to milliseconds
                        actuator.ActuatorConfig.DefaultPulse = item.PulseTime * 1000;

                        var dev = new Dev();
                        SpCoreProtoUtil.InitRequired(dev, false);
                        dev.Unid = GetZ9Id(new Z9AddressUnid
                        {
                            DeviceType = DevType.Actuator,
                            DeviceID = item.DeviceAddress
                        });
                        dev.Address = GetZ9Address(DevType.Actuator, item.DeviceAddress);
                        dev.Name = addr.ToString();
                        dev.Enabled = true;
                        dev.DevType = DevType.Actuator;
                        dev.DevMod = DevMod.BasicActuator;
                        // change to ZK platform
                        dev.DevPlatform = DevPlatform.Zk;
                        dev.DevAddrSpace = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01) ? DevAddrSpace.ZkC3Actuator : DevAddrSpace.ZkInbioActuator;
                        dev.PhysicalParentUnid = cpuID;
                        dev.ExtActuator = actuator;
                        devs.Add(dev);
                    }
                }
                // loop and find the one reader with OSDP port
                var osdpReader = readers.FirstOrDefault(z => z.OsdpBaudRate != 0);

                // convert readers
                foreach (var item in readers)
                {
                    // Readers with no Z9 reader address are skipped, along with the LED and beeper
                    // actuators they would have created.
                    var addr = GetZ9DevAddress(DevType.CredReader, item.DeviceAddress);
                    if (addr != null)
                    {
                        var dev = new Dev();

                        dev.Name = addr.ToString();
                        dev.Unid = GetZ9Id(new Z9AddressUnid
                        {
                            DeviceType = DevType.CredReader,
                            DeviceID = item.DeviceAddress
                        });
                        dev.Address = GetZ9Address(DevType.CredReader, item.DeviceAddress);
                        dev.Enabled = true;

                        // makes reader dev a CredReader type
                        dev.DevType = DevType.CredReader;
                        // change to ZK platforms
                        dev.DevPlatform = DevPlatform.Zk;
                        dev.DevAddrSpace = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01) ? DevAddrSpace.ZkC3CredReader : DevAddrSpace.ZkInbioCredReader;
                        dev.PhysicalParentUnid = cpuID;

                        var credreader = new CredReader();
                        credreader.CredReaderConfig = new CredReaderConfig();
                        SpCoreProtoUtil.InitRequired(credreader.CredReaderConfig, false);
                        // Points at key map unid 1 created in InitPanel.
                        credreader.CredReaderConfig.KeyMapUnid = 1;
                        switch (item.ReaderInterface)
                        {
                            // Wiegand readers get separate actuator devices for their LEDs and
                            // beeper. These use the offset ids so that door linking can find them
                            // again from the reader's DeviceAddress.
                            case ReaderInterfaceType.Wiegand:
                                credreader.CredReaderConfig.CommType = CredReaderCommType.Wiegand;
                                credreader.CredReaderConfig.LedType = CredReaderLedType.Default;
                                credreader.CredReaderConfig.AllDataLayouts = true;

                                // red LED only for INBIO panels
                                if (ControllerType is IS2ControllerType.INBIO160 or IS2ControllerType.INBIO260 or IS2ControllerType.INBIO460)
                                {
                                    // Only INBIO panels get a red LED actuator. Its address comes
                                    // from RED_LED_INBIO_MAP, which suits only INBIO.
                                    var redActuator = new Actuator();
                                    redActuator.ActuatorConfig = new ActuatorConfig();
                                    SpCoreProtoUtil.InitRequired(redActuator.ActuatorConfig, false);

                                    var redLed = new Dev();
                                    SpCoreProtoUtil.InitRequired(redLed, false);
                                    // Reader 0 gets actuator DeviceID 300, reader 1 gets 301, and
                                    // so on.
                                    redLed.Unid = GetZ9Id(new Z9AddressUnid
                                    {
                                        DeviceType = DevType.Actuator,
                                        DeviceID = (item.DeviceAddress + RED_LED_OFFSET)
                                    });


                                    redLed.Address = GetZ9ReaderActuator(Z9ReaderActuator.Red, item.DeviceAddress);
                                    // Names show the reader number one-based, so DeviceAddress 0
                                    // is named Reader 1.
                                    redLed.Name = $"Red LED Reader {item.DeviceAddress + 1}";
                                    redLed.Enabled = true;
                                    redLed.DevType = DevType.Actuator;
                                    redLed.DevMod = DevMod.BasicActuator;
                                    redLed.DevPlatform = DevPlatform.Zk;
                                    redLed.DevAddrSpace = DevAddrSpace.ZkInbioActuator;
                                    redLed.DevUse = DevUse.RedLed;
                                    redLed.PhysicalParentUnid = cpuID;
                                    redLed.ExtActuator = redActuator;
                                    devs.Add(redLed);
                                }

                                // Green LED and beeper actuators are created for both panel
                                // families. GetZ9ReaderActuator picks the C3 or INBIO address map,
                                // and the address space is chosen by the same ControllerType test.
                                var greenActuator = new Actuator();
                                greenActuator.ActuatorConfig = new ActuatorConfig();
                                SpCoreProtoUtil.InitRequired(greenActuator.ActuatorConfig, false);

                                var greenLed = new Dev();
                                SpCoreProtoUtil.InitRequired(greenLed, false);
                                // Reader 0 gets actuator DeviceID 400.
                                greenLed.Unid = GetZ9Id(new Z9AddressUnid
                                {
                                    DeviceType = DevType.Actuator,
                                    DeviceID = (item.DeviceAddress + GREEN_LED_OFFSET)
                                });
                                greenLed.Address = GetZ9ReaderActuator(Z9ReaderActuator.Green, item.DeviceAddress);
                                greenLed.Name = $"Green LED Reader {item.DeviceAddress + 1}";
                                greenLed.Enabled = true;
                                greenLed.DevType = DevType.Actuator;
                                greenLed.DevMod = DevMod.BasicActuator;
                                greenLed.DevPlatform = DevPlatform.Zk;
                                greenLed.DevAddrSpace = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01) ? DevAddrSpace.ZkC3Actuator : DevAddrSpace.ZkInbioActuator;
                                greenLed.DevUse = DevUse.GreenLed;
                                greenLed.PhysicalParentUnid = cpuID;
                                greenLed.ExtActuator = greenActuator;
                                devs.Add(greenLed);

                                var beeperActuator = new Actuator();
                                beeperActuator.ActuatorConfig = new ActuatorConfig();
                                SpCoreProtoUtil.InitRequired(beeperActuator.ActuatorConfig, false);

                                var beeper = new Dev();
                                SpCoreProtoUtil.InitRequired(beeper, false);
                                // Reader 0 gets actuator DeviceID 500.
                                beeper.Unid = GetZ9Id(new Z9AddressUnid
                                {
                                    DeviceType = DevType.Actuator,
                                    DeviceID = (item.DeviceAddress + BEEPER_OFFSET)
                                });
                                beeper.Address = GetZ9ReaderActuator(Z9ReaderActuator.Beeper, item.DeviceAddress);
                                beeper.Name = $"Beeper Reader {item.DeviceAddress + 1}";
                                beeper.Enabled = true;
                                beeper.DevType = DevType.Actuator;
                                beeper.DevMod = DevMod.BasicActuator;
                                beeper.DevPlatform = DevPlatform.Zk;
                                beeper.DevUse = DevUse.Beeper;
                                beeper.DevAddrSpace = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01) ? DevAddrSpace.ZkC3Actuator : DevAddrSpace.ZkInbioActuator;
                                beeper.PhysicalParentUnid = cpuID;
                                beeper.ExtActuator = beeperActuator;
                                devs.Add(beeper);

                                break;

                            // OSDP readers use OSDP for communication, tamper and LEDs, and take
                            // their speed and bus port from the OSDP settings.
                            case ReaderInterfaceType.OSDP:

                                credreader.CredReaderConfig.CommType = CredReaderCommType.Osdp;
                                credreader.CredReaderConfig.TamperType = CredReaderTamperType.Osdp;
                                credreader.CredReaderConfig.LedType = CredReaderLedType.Osdp;
                                if (DrateLixDriver.OsdpColorConfig != null)
                                {
                                    // Display config unid 100 exists only when InitPanel built it,
                                    // which happens under the same OsdpColorConfig check.
                                    credreader.CredReaderConfig.DisplayConfigUnid = 100;
                                }
                                credreader.CredReaderConfig.AllDataLayouts = true;

                                // offset the port when another OSDP reader already uses this address
                                if (devs.Exists(z => z.DevType == DevType.CredReader && z.Port == item.OsdpAddress && z.ExtCredReader.CredReaderConfig.CommType == CredReaderCommType.Osdp))
                                {
                                    dev.Port = item.DeviceAddress + item.OsdpAddress;
                                }
                                else
                                {
                                    dev.Port = item.OsdpAddress;
                                }

                                if (item.OsdpBaudRate == 0)
                                {
                                    // A zero baud rate falls back to the shared osdpReader rate,
                                    // or to 9600 when no reader had one.
                                    dev.Speed = osdpReader == null ? 9600 : (int)osdpReader.OsdpBaudRate;
                                }
                                else
                                {
                                    dev.Speed = (int)item.OsdpBaudRate;
                                }

                                break;

                            default:
                                break;
                        }

                        // The CredReader extension is attached before the reader is added to devs.
                        // Without it, the OSDP port check above could not read CommType from
                        // earlier readers.
                        dev.ExtCredReader = credreader;
                        devs.Add(dev);
                    }
                }

                // convert doors
                foreach (var item in doors)
                {
                    // Each door becomes a Dev parented to the controller, with a DoorConfig
                    // holding anti-passback, strike and timing rules. It then claims the devices
                    // that belong to it, found by unid in devs.
                    var door = new Door();

                    var apb = new ApbConfig();
                    SpCoreProtoUtil.InitRequired(apb);

                    // Anti-passback defaults to none. Only the soft and hard passback types change
                    // it.
                    apb.ApbMethod = ApbMethod.None;


                    switch (item.APBType)
                    {
                        // Soft passback uses timed tracking in Hard mode, and both the timed flag
                        // and the cooldown come from the access point.
                        case PassbackType.SoftAPB:

                            apb.ApbMethod = ApbMethod.TimedTracking;
                            apb.ApbMode = ApbMode.Hard;
                            apb.ApbTimed = item.APBTimed;
                            apb.ApbTimedDuration = item.APBCooldownTime;

                            break;

                        // Hard passback tracks areas. Area 0 means no area, so exit and entry
                        // areas are set only for non-zero AreaFrom and AreaTo.
                        case PassbackType.HardAPB:

                            apb.ApbMethod = ApbMethod.AreaTracking;
                            apb.ApbMode = ApbMode.Hard;
                            apb.ApbTimed = false;

                            if (item.AreaFrom != 0)
                            {
                                door.ExitAreaUnid = GetZ9Id(new Z9AddressUnid
                                {
                                    SubControllerID = 0,
                                    DeviceType = DevType.Area,
                                    DeviceID = item.AreaFrom
                                });
                            }
                                if (item.AreaTo != 0)
                            {
                                door.EntryAreaUnid = GetZ9Id(new Z9AddressUnid
                                {
                                    SubControllerID = 0,
                                    DeviceType = DevType.Area,
                                    DeviceID = item.AreaTo
                                });
                            }


                            break;

                        // None 
                        default:
                            apb.ApbMethod = ApbMethod.None;
                            break;
                    }

                    door.DoorConfig = new DoorConfig();
                    // ReaderIn is used here without a null check. A door without one throws, and
                    // the outer catch then drops the whole download.
                    door.DoorConfig.DefaultDoorMode = ConvertDoorMode(item.ReaderIn.DefaultReaderMode);

                    // REX activates the strike only when bit 16 of DoorFlags is clear. DoorFlags 0
                    // gives true, and DoorFlags 16 or 48 gives false.
                    door.DoorConfig.ActivateStrikeOnRex = (item.DoorFlags & 16) <= 0;
                    door.DoorConfig.MinStrikeTime = 0;

                    // StrikeMode 1 releases on access granted and 2 gives a momentary release.
                    // Every other value unlocks for the strike time.
                    switch (item.StrikeMode)
                    {
                        case 1:
                            door.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.AccessGranted;
                            break;

                        case 2:
                            door.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.MomentaryRelease;
                            break;

                        default:
                            door.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.UnlockedForStrikeTime;
                            break;
                    }

                    // Bit 16384 of DoorFlags selects timed relock after access granted. Without
                    // that bit the door relocks.
                    door.DoorConfig.AccessGrantedDoorUseTracking = (item.DoorFlags & 16384) > 0 ? DoorUseTracking.TimedRelock : DoorUseTracking.Relock;
                    door.DoorConfig.MomentaryUnlockDoorUseTracking = DoorUseTracking.None;
                    door.DoorConfig.DoorOpenClosedEvts = true;
                    door.DoorConfig.DoorLockedUnlockedEvts = true;

                    // strike time
                    if (item.DoorStrike != null)
                    {
                        door.DoorConfig.StrikeTime = item.StrikeDuration * 1000;
                        door.DoorConfig.ExtendedStrikeTime = item.ExtendedStrikeDuration == 0 ? (item.StrikeDuration * 1000 * 2) : item.ExtendedStrikeDuration * 1000;
                        door.DoorConfig.HeldTime = item.DoorHeldTime == 0 ? item.StrikeDuration * 1000 : item.DoorHeldTime * 1000;
                        // The extended held time doubles the held time already computed, so it
                        // also covers the case where held time itself was derived from the strike
                        // duration.
                        door.DoorConfig.ExtendedHeldTime = item.ExtendedDoorHeldTime == 0 ? (door.DoorConfig.HeldTime * 2) : item.ExtendedDoorHeldTime * 1000;
                    }

                    door.DoorConfig.ApbConfig = apb;

                    door.DoorConfig.FollowerStrikeTime = 0;
                    door.DoorConfig.FollowerStrikeDelay = 0;

                    var accessPoint = new Dev();


                    accessPoint.Unid = GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Door,
                        DeviceID = item.ID
                    });
                    accessPoint.Name = $"Door {item.ID}";
                    // The door's address is its ID plus one, so door ID 0 has address "1".
                    accessPoint.Address = (item.ID + 1).ToString();
                    accessPoint.Enabled = true;
                    accessPoint.DevType = DevType.Door;
                    accessPoint.DevMod = DevMod.ZkDoor;
                    // change to ZK platform
                    accessPoint.DevPlatform = DevPlatform.Zk;
                    // Doors hang off the controller (dvnID), not off the CPU like the other
                    // devices.
                    accessPoint.PhysicalParentUnid = dvnID;
                    accessPoint.ExtDoor = door;

                    devs.Add(accessPoint);


                    // map reader 
                    int tempId = GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.CredReader,
                        DeviceID = item.ReaderIn.DeviceAddress
                    });
                    var reader = devs.FirstOrDefault(z => z.Unid == tempId);
                    if (reader != null)
                    {
                        reader.LogicalParentUnid = accessPoint.Unid;
                        reader.DevUse = DevUse.EntryReader;
                    }

                    // the reader actuators are found by their offset ids
                    var redLed = devs.FirstOrDefault(z => z.Unid == (GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Actuator,
                        DeviceID = item.ReaderIn.DeviceAddress + RED_LED_OFFSET
                    })));
                    if (redLed != null)
                        redLed.LogicalParentUnid = accessPoint.Unid;

                    var greenLed = devs.FirstOrDefault(z => z.Unid == (GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Actuator,
                        DeviceID = item.ReaderIn.DeviceAddress + GREEN_LED_OFFSET
                    })));
                    if (greenLed != null)
                        greenLed.LogicalParentUnid = accessPoint.Unid;

                    var beeper = devs.FirstOrDefault(z => z.Unid == GetZ9Id(new Z9AddressUnid
                    {
                        DeviceType = DevType.Actuator,
                        DeviceID = item.ReaderIn.DeviceAddress + BEEPER_OFFSET
                    }));
                    if (beeper != null)
                        beeper.LogicalParentUnid = accessPoint.Unid;

                    // map input accordingly
                    // check if its follower
                    if (item.APConfigType == AccessConfigType.Slave && item.MasterAP != -1)
                    {
                        accessPoint.LogicalParentUnid = GetZ9Id(new Z9AddressUnid
                        {
                            DeviceType = DevType.Door,
                            DeviceID = item.MasterAP
                        });
                        // that it is
                        accessPoint.DevUse = DevUse.FollowerDoor;
                    }
                    // Only non-slave doors claim REX inputs, a door contact and a strike. On slave
                    // doors these stay unlinked.
                    if (item.APConfigType != AccessConfigType.Slave)
                    {

                        // A REX input that is not in devs (no valid address) is left unlinked.
                        if (item.Rex1 != null)
                        {
                            // The REX sensor's unid is rebuilt from its DeviceAddress the same way
                            // inputs were created above.
                            tempId = GetZ9Id(new Z9AddressUnid
                            {
                                DeviceType = DevType.Sensor,
                                DeviceID = (item.Rex1.DeviceAddress)
                            });

                            var rex1 =
                                devs.FirstOrDefault(z => z.Unid == tempId);

                            if (rex1 != null)
                            {
                                // it already has unid assigned
                                rex1.DevUse = DevUse.Rex;

                                rex1.LogicalParentUnid = accessPoint.Unid;
                            }
                        }

                        if (item.Rex2 != null)
                        {
                            tempId = GetZ9Id(new Z9AddressUnid
                            {
                                DeviceType = DevType.Sensor,
                                DeviceID = (item.Rex2.DeviceAddress)
                            });
                            var rex2 =
                                devs.FirstOrDefault(z => z.Unid == tempId);
                            if (rex2 != null)
                            {
                                rex2.DevUse = DevUse.Rex;

                                rex2.LogicalParentUnid = accessPoint.Unid;
                            }
                        }

                        if (item.DoorContact != null)
                        {
                            tempId = GetZ9Id(new Z9AddressUnid
                            {
                                DeviceType = DevType.Sensor,
                                DeviceID = (item.DoorContact.DeviceAddress)
                            });
                            // This local name refers to the door contact device, not to the
                            // DbChange.
                            var dc =
                                devs.FirstOrDefault(z => z.Unid == tempId);
                            if (dc != null)
                            {
                                dc.DevUse = DevUse.DoorContact;
                                dc.LogicalParentUnid = accessPoint.Unid;
                            }
                        }

                        // strike
                        if (item.DoorStrike != null)
                        {
                            tempId = GetZ9Id(new Z9AddressUnid
                            {
                                DeviceType = DevType.Actuator,
                                DeviceID = (item.DoorStrike.DeviceAddress)
                            });

                            var strike =
                                devs.FirstOrDefault(z => z.Unid == tempId);
                            if (strike != null)
                            {
                                strike.DevUse = DevUse.Strike;
                                strike.LogicalParentUnid = accessPoint.Unid;
                                // The strike's default pulse, set earlier from PulseTime, is reset
                                // to 0 once the output is used as a door strike.
                                strike.ExtActuator.ActuatorConfig.DefaultPulse = 0;
                            }
                        }
                    }
                }

                
                // devs is only copied in when every step succeeds. After an exception, no
                // DbChange is queued.
                dbChange.Dev.AddRange(devs);
                // The change is queued only when conversion did not throw.
                QueueDbChange(dbChange, UCommandType.DownloadHardware);
            }
            catch (Exception ex)
            {
                // Any conversion error is logged, and no hardware change is queued.
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the address string for one of a reader's actuators, looked up by reader index id
        /// in the maps above. The red LED always uses the INBIO map, which is why only INBIO panels
        /// create red LED devices. Green and beeper pick the C3 or INBIO map by ControllerType. Any
        /// other actuator type returns an empty string, and an id outside 0 to 3 throws.
        /// </summary>
        protected string GetZ9ReaderActuator(Z9ReaderActuator actuatorType, int id)
        {
            string str = string.Empty;

            ControllerDevMap map = null;
            // The TryGetValue result in map is not read by the switch below.
            ControllerDeviceMapping.TryGetValue(PanelType, out map);

            switch (actuatorType)
            {
                case Z9ReaderActuator.Red:
                    str = DevAddrAuto.DevAddrToAddress(RED_LED_INBIO_MAP[id]);
                    break;

                case Z9ReaderActuator.Green:
                    str = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01) ?
                        DevAddrAuto.DevAddrToAddress(GREEN_LED_MAP[id]) :
                        DevAddrAuto.DevAddrToAddress(GREEN_LED_INBIO_MAP[id]);
                    break;

                case Z9ReaderActuator.Beeper:
                    str = (ControllerType is IS2ControllerType.IN08 or IS2ControllerType.IN10 or IS2ControllerType.IN01) ?
                        DevAddrAuto.DevAddrToAddress(BEEP_LED_MAP[id]) :
                        DevAddrAuto.DevAddrToAddress(BEEP_LED_INBIO_MAP[id]);
                    break;
            }

            return str;
        }

        /// <summary>
        /// Branding is not sent for ZK panels: the override returns at once.
        /// </summary>
        protected override void SendBranding()
        {
            return;
        }
    }
}
