/*
 * Builds the device and access-control configuration for a controller whose type is fixed to
 * UnityPanelType.AzureIC2, and handles its admin credential, firmware and branding uploads.
 * InitPanel puts supervisions, a key map, holiday types, a root controller Dev, one Dev per
 * subcontroller with its tamper and power sensor Devs, and the OSDP reader display tables into one
 * DbChange. It then clears the panel, queues the change and sends branding unless identification
 * reports rebranding code 1001. DownloadHardware turns inputs, outputs and readers into sensor,
 * actuator and reader Devs in a shared list. The door loop then finds those Devs in that list by
 * their GetZ9Id unids and rewires them to doors, so the device loops must run first.
 * UpgradeFirmware chooses a base, main or per-subcontroller image by comparing the version in each
 * file name with the installed version.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Diagnostics;
using UCommon.Enum;
using Z9.Protobuf;
using Z9.Spcore.Proto;
using Event = Z9.Spcore.Proto.Event;
using Path = System.IO.Path;

namespace DalleMex.Z9SDK
{
  /// <summary>
  /// Overrides the Z9Controller hooks for panel initialisation, hardware download, admin account,
  /// firmware upgrade and branding. Each builds proto messages and hands them to the base class
  /// through QueueDbChange, QueueDevAction or UploadFile, or calls the Controller object directly.
  /// </summary>
  class AzureController : Z9Controller
  {
    /// <summary>
    /// Device ID in each subcontroller's tamper sensor address in InitPanel. It differs from the
    /// subcontroller's own device ID 2 and from the power sensor's 11, so the three addresses never
    /// share a device ID.
    /// </summary>
    internal static readonly int AZURE_TAMPER_UNID = 10;
    /// <summary>
    /// Device ID in each subcontroller's power sensor address in InitPanel, next to the tamper
    /// sensor's 10.
    /// </summary>
    internal static readonly int AZURE_POWER_UNID = 11;
    internal static readonly uint OSDP_ADDRESS_OFFSET = 127;

    /// <summary>
    /// File name that SendBranding looks for under UConstants.LocalPath\Drivers; it is uploaded to
    /// the controller under the name "branding.package.tar".
    /// </summary>
    internal static readonly string BRANDING_FILE = "DraroNex.Azure.tar";

    /// <summary>
    /// Passes identity and endpoint to the base and fixes ControllerType to AzureIC2, whatever
    /// models the subcontrollers have.
    /// </summary>
    internal AzureController(int driverId, uint controllerID, string address, int port) : base(driverId, controllerID, address, port)
    {
      this.ControllerType = UnityPanelType.AzureIC2;
    }
    /// <summary>
    /// All building happens inside the try block, and ClearPanel and QueueDbChange run only at the
    /// end. An exception while building is logged and swallowed, leaving the panel neither cleared
    /// nor reconfigured.
    /// </summary>
    protected override void InitPanel(List<SubController> subs)
    {
      var db = new DbChange();
      try
      {
        //add required supervisions
        var sup = ApolloSupervisions.STANDARD_1K_2K();
        // Supervision unids 1, 2 and 3 are set by hand. DownloadHardware refers to unid 1 for
        // double-balanced inputs, so these numbers must stay stable.
        sup.Unid = 1;
        db.Supervision.Add(sup);
        var sup2 = ApolloSupervisions.STANDARD_3K_4_5K();
        sup2.Unid = 2;
        db.Supervision.Add(sup2);
        var sup3 = ApolloSupervisions.STANDARD_300_10K();
        sup3.Unid = 3;
        db.Supervision.Add(sup3);

        // A fresh generator is created on each call, so the key map unid does not depend on
        // earlier calls.
        var idGenerator = new InMemoryUnidGenerator();


        //add aug keymap
        var km = CommonKeyMaps.AUTO();
        km.Unid = idGenerator.NextUnid_KeyMap();
        db.KeyMap.Add(km);

        //add holiday calendar 
        var ct = new HolCal() { Name = "RequiredCalendar", Unid = 1 };
        List<HolType> lh = new List<HolType>();
        // Runs for i = 1..8, giving eight holiday types with unids 1–8, zero-based tags and
        // one-based names. For example, i = 3 gives Unid 3, Tag "TYPE2" and Name "Holiday Group
        // 3".
        for (int i = 1; i < 9; i++)
        {
          var k = new HolType() { Unid = i, Tag = "TYPE" + (i - 1), Name = "Holiday Group " + i };
          lh.Add(k);

        }

        // The calendar (unid 1) and the eight types go into the same change; no link between them
        // is set here.
        db.HolCal.Add(ct);
        db.HolType.AddRange(lh);

        //Create Z9 address
        var az = new Z9AddressUnid()
        {
          DeviceType = DevType.Controller,
          SubControllerID = 0,
          DeviceID = 1
        };

        // Both addresses are on subcontroller 0: device 1 is the root controller (az), and device
        // 2 is the same device ID that the loop below uses for each subcontroller Dev.
        var azUsbt = new Z9AddressUnid()
        {
          DeviceType = DevType.Controller,
          SubControllerID = 0,
          DeviceID = 2
        };
        

        // The root Dev lists only the device-2 address of subcontroller 0 as a physical child; the
        // loop's Devs point back through PhysicalParentUnid instead.
        Dev? azDev = new Dev()
        {
          PhysicalChildrenUnid =
          {
            GetZ9Id(azUsbt),
          }
        };

        // InitRequired runs before the explicit assignments below, so those assignments win over
        // anything it fills in.
        SpCoreProtoUtil.InitRequired(azDev, false);

        var ac = new ControllerConfig();


        SpCoreProtoUtil.InitRequired(ac, false);
        azDev.ExtController = new Z9.Spcore.Proto.Controller()
        {
          ControllerConfig = ac
        };

        // Name takes the form "<ControllerID> - Azure Panel"; for example, ControllerID 5 gives "5
        // - Azure Panel".
        azDev.Address = "";
        azDev.Name = string.Format("{0} - {1}", this.ControllerID, "Azure Panel");
        azDev.Unid = GetZ9Id(az);
        azDev.MacAddress = this.MacAddress;
        azDev.Enabled = true;
        azDev.DevPlatform = DevPlatform.Azure;
        azDev.DevType = DevType.Controller;
        // DevMod comes from the base class's PanelType rather than from a subcontroller model.
        azDev.DevMod = PanelType;
        azDev.DevUse = DevUse.UseMultiIo;

        // The root Dev is added before any subcontroller Dev, and those Devs use its unid as their
        // physical parent.
        db.Dev.Add(azDev);


        // For each subcontroller, builds a controller Dev at (sub id, device 2), a tamper sensor
        // at device 10 and a power sensor at device 11. The sensors are added only inside the
        // model switch, while the controller Dev is always added after it.
        foreach (var sub in subs)
        {
          var subAz = new Z9AddressUnid()
          {
            DeviceType = DevType.Controller,
            SubControllerID = (int)sub.SubControllerId,
            DeviceID = 2
          };
          var tampAddr = new Z9AddressUnid()
          {
            DeviceType = DevType.Controller,
            SubControllerID = (int)sub.SubControllerId,
            DeviceID = AZURE_TAMPER_UNID
          };
          var powAddr = new Z9AddressUnid()
          {
            DeviceType = DevType.Controller,
            SubControllerID = (int)sub.SubControllerId,
            DeviceID = AZURE_POWER_UNID
          };

          var d = new Dev()
          {
            DevType = DevType.Controller,
            DevSubType = DevSubType.Osdp,
          };
          // InitRequired again runs before the field assignments, so those assignments take
          // precedence.
          SpCoreProtoUtil.InitRequired(d, false);

          d.ExtController = new Z9.Spcore.Proto.Controller();
          d.ExtController.ControllerConfig = new ControllerConfig();
          SpCoreProtoUtil.InitRequired(d.ExtController.ControllerConfig, false);


          d.Enabled = sub.Enabled;


          d.AutoSetName = false;
          d.Address = sub.ComPort == 2 ? "3" : "2";
          d.DevPlatform = DevPlatform.Azure;
          // Every subcontroller Dev is physically under the root Dev created above.
          d.PhysicalParentUnid = azDev.Unid;
          d.Unid = GetZ9Id(az: subAz);
          var subTamp = new Sensor();
          var subPow = new Sensor();



          var subTampDev = new Dev();
          var subPowDev = new Dev();



          // The tamper sensor gets its own SensorConfig with RecordData off, and the Dev is both
          // physically and logically under the subcontroller Dev d.
          subTamp.SensorConfig = new SensorConfig();
          SpCoreProtoUtil.InitRequired(subTamp.SensorConfig, false);
          subTamp.SensorConfig.RecordData = false;
          SpCoreProtoUtil.InitRequired(subTampDev, false);
          subTampDev.Unid = GetZ9Id(az: tampAddr);
          subTampDev.LogicalParentUnid = d.Unid;
          subTampDev.PhysicalParentUnid = d.Unid;
          subTampDev.Enabled = true;
          subTampDev.DevType = DevType.Sensor;
          subTampDev.DevMod = DevMod.TamperSensor;
          subTampDev.DevPlatform = DevPlatform.Azure;
          subTampDev.DevUse = DevUse.Tamper;
          subTampDev.ExtSensor = subTamp;

          subPow.SensorConfig = new SensorConfig();
          SpCoreProtoUtil.InitRequired(subPow.SensorConfig, false);
          subPow.SensorConfig.RecordData = false;
          // The power sensor is built the same way as the tamper sensor; both use
          // DevMod.TamperSensor and are told apart by DevUse.
          SpCoreProtoUtil.InitRequired(subPowDev, false);
          subPowDev.Unid = GetZ9Id(az: powAddr);
          subPowDev.LogicalParentUnid = d.Unid;
          subPowDev.PhysicalParentUnid = d.Unid;
          subPowDev.Enabled = true;
          subPowDev.DevUse = DevUse.ControllerPowerStatus;
          subPowDev.DevType = DevType.Sensor;
          subPowDev.DevMod = DevMod.TamperSensor;
          subPowDev.DevPlatform = DevPlatform.Azure;
          subPowDev.ExtSensor = subPow;




          // sub.Model is cast through int to UnityPanelType. A model not listed here adds no
          // sensor Devs and gets no model-specific name, mod or port, but d is still added.
          switch ((UnityPanelType)(int)sub.Model)
          {
            // Onboard IC2: both sensors use address space 61 and are logically re-parented to the
            // root Dev instead of d.
            case UnityPanelType.AzureIC2:
              d.Name = string.Format("{0}.{1} - IC2 On-board", this.ControllerID, sub.SubControllerId);
              d.Address = "127.0.0.1";
              d.DevMod = DevMod.BoardIc2;
              subTampDev.Name = string.Format("{0}.{1} - IC2 Tamper", this.ControllerID, sub.SubControllerId);
              subTampDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.TamperIc2);
              subTampDev.DevAddrSpace = DevAddrSpace.AddrSpace61;
              subTampDev.LogicalParentUnid = azDev.Unid;

              subPowDev.Name = string.Format("{0}.{1} - IC2 Power", this.ControllerID, sub.SubControllerId);
              subPowDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.PowerIc2);
              subPowDev.DevAddrSpace = DevAddrSpace.AddrSpace61;
              subPowDev.LogicalParentUnid = azDev.Unid;

              db.Dev.Add(subTampDev);
              db.Dev.Add(subPowDev);
              break;

            // IC4 adds only the tamper sensor, in address space 57, which stays logically under d.
            // The power sensor Dev built above is discarded.
            case UnityPanelType.AzureIC4:
              d.Name = string.Format("{0}.{1} - IC4 On-board", this.ControllerID, sub.SubControllerId);
              d.Address = "127.0.0.1";
              d.DevMod = DevMod.BoardIc4;
              subTampDev.Name = string.Format("{0}.{1} - IC4 Tamper", this.ControllerID, sub.SubControllerId);
              subTampDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.TamperIc4);
              subTampDev.DevAddrSpace = DevAddrSpace.AddrSpace57;
              db.Dev.Add(subTampDev);
              break;

            // RI2M replaces the default address only when IPAddress is non-empty. It takes its
            // port from ComAddress at 115200 and puts both sensors in address space 89.
            case UnityPanelType.AzureRI2M:
              d.Name = string.Format("{0}.{1} - RI2M", this.ControllerID, sub.SubControllerId);
              d.DevMod = DevMod.Ri2m;
              if (sub.IPAddress != string.Empty)
              {
                d.Address = sub.IPAddress;
              }
              d.Port = (int)sub.ComAddress;
              d.Speed = 115200;

              subTampDev.Name = string.Format("{0}.{1} - RI2M Tamper", this.ControllerID, sub.SubControllerId);
              subTampDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.TamperRi2m);
              subTampDev.DevAddrSpace = DevAddrSpace.AddrSpace89;
              subPowDev.Name = string.Format("{0}.{1} - RI2M Power", this.ControllerID, sub.SubControllerId);
              subPowDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.PowerRi2m);
              subPowDev.DevAddrSpace = DevAddrSpace.AddrSpace89;
              db.Dev.Add(subTampDev);
              db.Dev.Add(subPowDev);
              break;

            // RI4M keeps the "2"/"3" default address, takes its port from ComAddress, and puts
            // both sensors in address space 93.
            case UnityPanelType.AzureRI4M:
              d.Name = string.Format("{0}.{1} - RI4M", this.ControllerID, sub.SubControllerId);
              d.DevMod = DevMod.Ri4m;
              d.Port = (int)sub.ComAddress;
              d.Speed = 115200;

              subTampDev.Name = string.Format("{0}.{1} - RI4 Tamper", this.ControllerID, sub.SubControllerId);
              subTampDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.TamperRi4m);
              subTampDev.DevAddrSpace = DevAddrSpace.AddrSpace93;
              subPowDev.Name = string.Format("{0}.{1} - RI4 Power", this.ControllerID, sub.SubControllerId);
              subPowDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.PowerRi4m);
              subPowDev.DevAddrSpace = DevAddrSpace.AddrSpace93;
              db.Dev.Add(subTampDev);
              db.Dev.Add(subPowDev);
              break;

            // IO168M uses the same address space 89 as RI2M, with its own tamper and power DevAddr
            // values.
            case UnityPanelType.AzureIO168M:
              d.Name = string.Format("{0}.{1} - IO168", this.ControllerID, sub.SubControllerId);
              d.DevMod = DevMod.Io168m;
              d.Port = (int)sub.ComAddress;
              d.Speed = 115200;

              subTampDev.Name = string.Format("{0}.{1} - IO168 Tamper", this.ControllerID, sub.SubControllerId);
              subTampDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.TamperIo168m);
              subTampDev.DevAddrSpace = DevAddrSpace.AddrSpace89;
              subPowDev.Name = string.Format("{0}.{1} - IO168 Power", this.ControllerID, sub.SubControllerId);
              subPowDev.Address = DevAddrAuto.DevAddrToAddress(DevAddr.PowerIo168m);
              subPowDev.DevAddrSpace = DevAddrSpace.AddrSpace89;
              db.Dev.Add(subTampDev);
              db.Dev.Add(subPowDev);
              break;

            // Aperio AH40 switches platform to Azure9Wg and the DirectAperio comm family and is
            // addressed by MAC; no tamper or power sensor Dev is added.
            case UnityPanelType.AperioAH40:
              d.Name = string.Format("{0}.{1} - Aperio AH40", this.ControllerID, sub.SubControllerId);
              d.DevMod = DevMod.ApAh40;
              d.DevPlatform = DevPlatform.Azure9Wg;
              d.CommFamily = CommFamily.DirectAperio;
              d.Address = sub.MACAddress;
              break;

          }

          // The subcontroller Dev is added after its sensors, but all of them go into the same
          // DbChange.
          db.Dev.Add(d);
        }

        // Set OSDP color table to apollo default
        var csDefaultColorTable = new CredReaderDisplayConfig() { Unid = 1, Tag = "APOLLO_DEFAULT_WITH_NO_STEADY_STATE_BLINKING" };
        // Display table unid 1 is always present. Doors always use it, and readers fall back to it
        // when no colour config is set.
        db.CredReaderDisplayConfig.Add(csDefaultColorTable);

        // A custom table with unid 100 is built only when OsdpColorConfig exists; DownloadHardware
        // makes the same check before pointing RS485 readers at 100. Each state string must parse
        // as a CredReaderLedColor name. An empty or unparsable string adds no element for that
        // state, and the table is added even if it ends up empty.
        if (DrateLixDriver.OsdpColorConfig != null)
        {
          var osdpConfig = new CredReaderDisplayConfig() { Unid = 100 };

          if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.NormalState))
          {
            // The starting colour is replaced by TryParse's out value, and the element is built
            // only when parsing succeeds.
            CredReaderLedColor iColor = CredReaderLedColor.LedRed;
            if (System.Enum.TryParse(DrateLixDriver.OsdpColorConfig.NormalState, out iColor))
            {
              var elem = new CredReaderDisplayConfigElement();
              // Normal state: state Undetermined, colour shown as the inactive LED colour, with
              // LED and beeper both inactive.
              elem.State = CredReaderDisplayStateType.Undetermined;
              elem.Pattern = new CredReaderDisplayPattern();
              var e = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
              e.Key = 0;
              e.Value = new CredReaderLedDisplayPattern();
              e.Value.InactiveLedColor = iColor;
              e.Value.LedActivityState = ActivityState.Inactive;

              elem.Pattern.LedPatterns.Add(e);

              elem.Pattern.BeeperActivityState = ActivityState.Inactive;

              osdpConfig.Elements.Add(elem);
            }
          }

          if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.UnlockedState))
          {
            CredReaderLedColor iColor = CredReaderLedColor.LedGreen;
            if (System.Enum.TryParse(DrateLixDriver.OsdpColorConfig.UnlockedState, out iColor))
            {
              // The unlocked element also uses state Undetermined. It differs from the normal
              // element through DoorModeType Unknown and an active LED in the parsed colour.
              var elem = new CredReaderDisplayConfigElement()
              {
                DoorModeType = DoorModeType.Unknown,
              };
              elem.State = CredReaderDisplayStateType.Undetermined;
              elem.Pattern = new CredReaderDisplayPattern();
              var e = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
              e.Key = 0;
              e.Value = new CredReaderLedDisplayPattern();
              e.Value.ActiveLedColor = iColor;
              e.Value.LedActivityState = ActivityState.Active;

              elem.Pattern.LedPatterns.Add(e);

              elem.Pattern.BeeperActivityState = ActivityState.Inactive;

              osdpConfig.Elements.Add(elem);
            }
          }

          if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.AccessGrantState))
          {
            CredReaderLedColor iColor = CredReaderLedColor.LedGreen;
            if (System.Enum.TryParse(DrateLixDriver.OsdpColorConfig.AccessGrantState, out iColor))
            {
              var elem = new CredReaderDisplayConfigElement();
              // Access granted: steady LED in the parsed colour plus a single beeper pulse
              // (PulseLimit 1, width 150).
              elem.State = CredReaderDisplayStateType.AccessGranted;
              elem.Pattern = new CredReaderDisplayPattern();
              var e = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
              e.Key = 0;
              e.Value = new CredReaderLedDisplayPattern();
              e.Value.ActiveLedColor = iColor;
              e.Value.LedActivityState = ActivityState.Active;

              elem.Pattern.LedPatterns.Add(e);

              elem.Pattern.BeeperActivityState = ActivityState.Periodic;
              elem.Pattern.BeeperPattern = new RepeatingPulsePattern();
              elem.Pattern.BeeperPattern.PulseSpacing = 0;
              elem.Pattern.BeeperPattern.SubPulseWidth = 150;
              elem.Pattern.BeeperPattern.PulseLimit = 1;

              osdpConfig.Elements.Add(elem);
            }
          }

          if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.AccessDenyState))
          {
            CredReaderLedColor iColor = CredReaderLedColor.LedRed;
            if (System.Enum.TryParse(DrateLixDriver.OsdpColorConfig.AccessDenyState, out iColor))
            {
              var elem = new CredReaderDisplayConfigElement();
              // Access denied matches access granted except for state AccessDenined and a longer
              // single beep (width 600 instead of 150).
              elem.State = CredReaderDisplayStateType.AccessDenined;
              elem.Pattern = new CredReaderDisplayPattern();
              var e = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
              e.Key = 0;
              e.Value = new CredReaderLedDisplayPattern();
              e.Value.ActiveLedColor = iColor;
              e.Value.LedActivityState = ActivityState.Active;

              elem.Pattern.LedPatterns.Add(e);

              elem.Pattern.BeeperActivityState = ActivityState.Periodic;
              elem.Pattern.BeeperPattern = new RepeatingPulsePattern();
              elem.Pattern.BeeperPattern.PulseSpacing = 0;
              elem.Pattern.BeeperPattern.SubPulseWidth = 600;
              elem.Pattern.BeeperPattern.PulseLimit = 1;

              osdpConfig.Elements.Add(elem);
            }
          }

          if (!string.IsNullOrEmpty(DrateLixDriver.OsdpColorConfig.AccessGrantPendingPin))
          {
            CredReaderLedColor iColor = CredReaderLedColor.LedGreen;
            if (System.Enum.TryParse(DrateLixDriver.OsdpColorConfig.AccessGrantPendingPin, out iColor))
            {
              var elem = new CredReaderDisplayConfigElement();
              // PIN pending: the LED alternates between the parsed colour and black, 500 on and
              // 500 off, for up to 10 pulses. The beeper gives two 100/100 pulses.
              elem.State = CredReaderDisplayStateType.AccessGrantedWaitingEnterPIN;
              elem.Pattern = new CredReaderDisplayPattern();
              var e = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
              e.Key = 0;
              e.Value = new CredReaderLedDisplayPattern();
              e.Value.ActiveLedColor = iColor;
              e.Value.InactiveLedColor = CredReaderLedColor.LedBlack;
              e.Value.LedActivityState = ActivityState.Periodic;
              e.Value.LedPattern = new RepeatingPulsePattern();
              e.Value.LedPattern.SubPulseWidth = 500;
              e.Value.LedPattern.PulseSpacing = 500;
              e.Value.LedPattern.PulseLimit = 10;

              elem.Pattern.LedPatterns.Add(e);

              elem.Pattern.BeeperActivityState = ActivityState.Periodic;
              elem.Pattern.BeeperPattern = new RepeatingPulsePattern();
              elem.Pattern.BeeperPattern.PulseSpacing = 100;
              elem.Pattern.BeeperPattern.SubPulseWidth = 100;
              elem.Pattern.BeeperPattern.PulseLimit = 2;

              osdpConfig.Elements.Add(elem);

              // The same pattern is repeated for the bio-consent wait state. New element and entry
              // objects are created, so the first element added above is not changed.
              elem = new CredReaderDisplayConfigElement();
              elem.State = CredReaderDisplayStateType.AccessGrantedWaitingForHostBioConsent;
              elem.Pattern = new CredReaderDisplayPattern();
              e = new CredReaderDisplayPattern.Types.Integer_CredReaderLedDisplayPattern_Entry();
              e.Key = 0;
              e.Value = new CredReaderLedDisplayPattern();
              e.Value.ActiveLedColor = iColor;
              e.Value.InactiveLedColor = CredReaderLedColor.LedBlack;
              e.Value.LedActivityState = ActivityState.Periodic;
              e.Value.LedPattern = new RepeatingPulsePattern();
              e.Value.LedPattern.SubPulseWidth = 500;
              e.Value.LedPattern.PulseSpacing = 500;
              e.Value.LedPattern.PulseLimit = 10;

              elem.Pattern.LedPatterns.Add(e);

              elem.Pattern.BeeperActivityState = ActivityState.Periodic;
              elem.Pattern.BeeperPattern = new RepeatingPulsePattern();
              elem.Pattern.BeeperPattern.PulseSpacing = 100;
              elem.Pattern.BeeperPattern.SubPulseWidth = 100;
              elem.Pattern.BeeperPattern.PulseLimit = 2;

              osdpConfig.Elements.Add(elem);
            }
          }

          // Added after all elements are collected; the unid 100 here is what readers refer to.
          db.CredReaderDisplayConfig.Add(osdpConfig);
        }

        // The panel is cleared only after the whole change set has been built, and the new change
        // set is queued right after the clear.
        ClearPanel();
        QueueDbChange(db, UCommandType.InitPanel);
        // Branding is sent when the identification has no rebranding code set or a code other than
        // 1001. SendBranding itself also skips the upload when HasBranding is true.
        Identification identRsp = this.Controller.GetIdentification();
        if (identRsp.RebrandingCodeCase == Identification.RebrandingCodeOneofCase.None
            || identRsp.RebrandingCode != 1001)
        {
          this.SendBranding();
        }
      }
      catch (Exception exp)
      {
        Logger.Error(exp);
      }
    }
    /// <summary>
    /// Builds all hardware Devs into devList, then links them to doors, and queues everything as
    /// one DbChange. First() throws when an item names a subcontroller that is not in
    /// subControllers, and the catch then logs the error and queues nothing for the whole download.
    /// </summary>
    protected override void DownloadHardware(List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subControllers)
    {
      DbChange? db = new DbChange();
      List<Dev> devList = new List<Dev>();
      try
      {
        foreach (var i in inputs)
        {
          SubController s;
          // The subcontroller is looked up only to learn its model, which decides whether the
          // input is skipped and how it is addressed.
          s = subControllers.First(sub => (long)sub.SubControllerId == i.SubController);


          // z is the sensor's own address. azz is the subcontroller at device 2, the same address
          // InitPanel used for the subcontroller Dev, so the unids match.
          Z9AddressUnid z = new Z9AddressUnid()
          {
            DeviceType = DevType.Sensor,
            SubControllerID = i.SubController,
            DeviceID = i.DeviceAddress
          };
          Z9AddressUnid azz = new Z9AddressUnid()
          {
            DeviceType = DevType.Controller,
            SubControllerID = i.SubController,
            DeviceID = 2
          };
          UnityPanelType sPanT = (UnityPanelType)s.Model;
          // Inputs on Aperio AH40 subcontrollers produce no Dev.
          if (sPanT != UnityPanelType.AperioAH40)
          {
            /*
             Get the instance of a Z9 DevType.Sensor, and populate the proto to be used with a SensorConfig
            */
            Sensor subIn = new Sensor();
            subIn.SensorConfig = new SensorConfig();
            SpCoreProtoUtil.InitRequired(subIn.SensorConfig, false);
            subIn.SensorConfig.RecordData = false;

            // add supervision for the sensor if needed
            switch (i.Supervision)
            {
              // NormalClosed only inverts. Double-balanced series uses supervision unid 1 and
              // inverts, while parallel uses unid 1 without inverting. All other types are not
              // inverted and get no supervision unid here.
              case SupervisionType.NormalClosed:
                subIn.SensorConfig.Invert = true;
                break;

              case SupervisionType.DoubleBalancedSeries:
                subIn.SensorConfig.SupervisionUnid = 1;
                subIn.SensorConfig.Invert = true;
                break;
              case SupervisionType.DoubleBalancedParallel:
                subIn.SensorConfig.SupervisionUnid = 1;
                subIn.SensorConfig.Invert = false;
                break;
              default:
                subIn.SensorConfig.Invert = false;
                break;
            }

            Dev subInDev = new Dev();
            SpCoreProtoUtil.InitRequired(subInDev, false);
            subInDev.Enabled = true;
            subInDev.DevType = DevType.Sensor;
            subInDev.DevMod = DevMod.BoardDi;
            subInDev.DevPlatform = DevPlatform.Azure;
            subInDev.ExtSensor = subIn;
            subInDev.Unid = GetZ9Id(z);
            // Address, name and address space all come from the subcontroller's model through
            // UnityPanelTypeToDevMod and UnityPanelTypeToAddrSpace.
            subInDev.Address = this.GetZ9Address(UnityPanelTypeToDevMod(sPanT), DevType.Sensor, i.DeviceAddress);
            subInDev.PhysicalParentUnid = GetZ9Id(az: azz);
            // DeviceAddress is zero-based but shown one-based. For example, ControllerID 5,
            // subcontroller 1, DeviceAddress 0 gives "5.1.I1 - <device address>".
            subInDev.Name = string.Format("{0}.{1}.I{2} - {3}", this.ControllerID, i.SubController, i.DeviceAddress + 1, this.GetZ9DevAddress(UnityPanelTypeToDevMod(sPanT), DevType.Sensor, i.DeviceAddress).ToString());
            subInDev.DevAddrSpace = UnityPanelTypeToAddrSpace(sPanT, DevType.Sensor);
            devList.Add(subInDev);
          }

        }

        foreach (var o in outputs)
        {
          SubController s;
          // Same lookup as for inputs; a missing subcontroller throws here as well.
          s = subControllers.First(sub => (long)sub.SubControllerId == o.SubController);


          Z9AddressUnid z = new Z9AddressUnid()
          {
            DeviceType = DevType.Actuator,
            SubControllerID = o.SubController,
            DeviceID = o.DeviceAddress
          };
          Z9AddressUnid azz = new Z9AddressUnid()
          {
            DeviceType = DevType.Controller,
            SubControllerID = o.SubController,
            DeviceID = 2
          };
          UnityPanelType sPanT = (UnityPanelType)s.Model;
          // Outputs on Aperio AH40 subcontrollers are skipped.
          if (sPanT != UnityPanelType.AperioAH40)
          {
            /*
             Get the instance of a Z9 DevType.Actuator, and populate the proto to be used with a ActuatorConfig
            */
            Actuator subOut = new Actuator();
            subOut.ActuatorConfig = new ActuatorConfig();
            SpCoreProtoUtil.InitRequired(subOut.ActuatorConfig, false);

            // Only NormalOpen and NormalClosed set Invert; any other supervision type keeps
            // whatever InitRequired left in ActuatorConfig.
            switch (o.Supervision)
            {
              case SupervisionType.NormalOpen:
                subOut.ActuatorConfig.Invert = false;
                break;
              case SupervisionType.NormalClosed:
                subOut.ActuatorConfig.Invert = true;
                break;
            }
            // PulseTime is multiplied by 1000; for example, 5 becomes 5000. An output later bound
            // to a door as its strike has this reset to 0.
            subOut.ActuatorConfig.DefaultPulse = o.PulseTime * 1000;

            Dev subOutDev = new Dev();
            SpCoreProtoUtil.InitRequired(subOutDev, false);
            subOutDev.Enabled = true;
            subOutDev.DevType = DevType.Actuator;
            subOutDev.DevMod = DevMod.BoardDo;
            subOutDev.DevPlatform = DevPlatform.Azure;
            subOutDev.ExtActuator = subOut;
            subOutDev.Unid = GetZ9Id(z);
            subOutDev.Address = this.GetZ9Address(UnityPanelTypeToDevMod(sPanT), DevType.Actuator, o.DeviceAddress);
            subOutDev.PhysicalParentUnid = GetZ9Id(az: azz);
            // Name follows the input pattern with an "O" prefix; for example, "5.1.O2" for
            // DeviceAddress 1.
            subOutDev.Name = string.Format("{0}.{1}.O{2} - {3}", this.ControllerID, o.SubController, o.DeviceAddress + 1, this.GetZ9DevAddress(UnityPanelTypeToDevMod(sPanT), DevType.Actuator, o.DeviceAddress).ToString());
            subOutDev.DevAddrSpace = UnityPanelTypeToAddrSpace(sPanT, DevType.Actuator);
            devList.Add(subOutDev);
          }
        }

        // Unlike sensors and actuators, the reader Dev is not passed through InitRequired; its
        // fields are set directly.
        foreach (var r in readers)
        {
          /*
            Get the instance of a Z9 DevType.CredReader, set the proper properties, and populate the proto to be used with a CredReaderConfig
          */
          var s = subControllers.First(sub => (long)sub.SubControllerId == r.SubController);
          var z = new Z9AddressUnid()
          {
            DeviceType = DevType.CredReader,
            SubControllerID = r.SubController,
            DeviceID = r.DeviceAddress
          };
          var azz = new Z9AddressUnid()
          {
            DeviceType = DevType.Controller,
            SubControllerID = r.SubController,
            DeviceID = 2
          };
          var sPanT = (UnityPanelType)s.Model;
          // Readers on Aperio AH40 subcontrollers are skipped, so later door lookups for them find
          // nothing.
          if (sPanT != UnityPanelType.AperioAH40)
          {
            var subCr = new CredReader();
            var subCrDev = new Dev();
            subCrDev.Name = string.Format("{0}.{1}.R{2} - {3}", this.ControllerID, r.SubController, r.DeviceAddress + 1, this.GetZ9DevAddress(UnityPanelTypeToDevMod(sPanT), DevType.CredReader, r.DeviceAddress).ToString());
            subCrDev.Unid = GetZ9Id(az: z);
            subCrDev.Address = this.GetZ9Address(UnityPanelTypeToDevMod(sPanT), DevType.CredReader, r.DeviceAddress);
            subCrDev.Enabled = true;
            subCrDev.DevType = DevType.CredReader;
            subCrDev.DevPlatform = DevPlatform.Azure;
            subCrDev.DevAddrSpace = UnityPanelTypeToAddrSpace(sPanT, DevType.CredReader);
            subCrDev.PhysicalParentUnid = GetZ9Id(az: azz);

            // RS485Standard is set up as OSDP and Wiegand as a direct reader. Any other interface
            // leaves CredReaderConfig unset on the CredReader.
            switch (r.ReaderInterface)
            {
              case ReaderInterfaceType.RS485Standard:
                {
                  subCr.CredReaderConfig = new CredReaderConfig();
                  SpCoreProtoUtil.InitRequired(subCr.CredReaderConfig, false);
                  subCr.CredReaderConfig.CommType = CredReaderCommType.Osdp;
                  subCr.CredReaderConfig.TamperType = CredReaderTamperType.OsdpTypeA;
                  subCr.CredReaderConfig.LedType = CredReaderLedType.Osdp3Color;
                  subCr.CredReaderConfig.AllDataLayouts = true;
                  if (sPanT == UnityPanelType.AzureIC2 || sPanT == UnityPanelType.AzureIC4)
                  {
                    // On IC2/IC4, even device addresses use serial port "2" and odd ones "3"; for
                    // example, DeviceAddress 3 gives 2 + 1 = "3". The Dev port carries the
                    // reader's OSDP address.
                    subCr.CredReaderConfig.SerialPortAddress = "" + (2 + r.DeviceAddress % 2);
                    subCrDev.Port = r.OsdpAddress;
                    subCrDev.Speed = 115200;
                  }

                  // Same test as in InitPanel, so the reader points at table 100 exactly when that
                  // table was created, otherwise at default table 1.
                  if (DrateLixDriver.OsdpColorConfig != null)
                  {
                    subCr.CredReaderConfig.DisplayConfigUnid = 100;
                  }
                  else
                  {
                    subCr.CredReaderConfig.DisplayConfigUnid = 1;
                  }

                  break;
                }
              case ReaderInterfaceType.Wiegand:
                {
                  subCr.CredReaderConfig = new CredReaderConfig();
                  SpCoreProtoUtil.InitRequired(subCr.CredReaderConfig, false);
                  subCr.CredReaderConfig.CommType = CredReaderCommType.DirectNone;
                  subCr.CredReaderConfig.LedType = CredReaderLedType.Non;
                  subCr.CredReaderConfig.AllDataLayouts = true;
                  // Wiegand readers always use default display table 1.
                  subCr.CredReaderConfig.DisplayConfigUnid = 1;
                  break;
                }
            }
            subCrDev.ExtCredReader = subCr;
            devList.Add(subCrDev);
          }
        }

        // Runs after every device loop because it finds reader, sensor and actuator Devs in
        // devList by unid. A device that was not added above (for example on an AH40
        // subcontroller) is silently left unlinked.
        foreach (AccessPoint ap in doors)
        {
          Door d = new Door();
          ApbConfig config = new ApbConfig();
          SpCoreProtoUtil.InitRequired(config);
          config.ApbMethod = ApbMethod.None;
          // Local passback is timed and persisted on the controller, using the door's own timing.
          // Global passback is network based and untimed, with entry and exit areas set only for
          // non-zero area IDs. Any other type has no passback.
          switch (ap.APBType)
          {
            case PassbackType.Local:
              config.ApbMethod = ApbMethod.LocalTimedPersisted;
              config.ApbMode = ApbMode.HardPassback;
              config.ApbTimed = ap.APBTimed;
              config.ApbTimedDuration = ap.APBCooldownTime;
              break;
            case PassbackType.Global:
              config.ApbMethod = ApbMethod.NetworkDurationPersisted;
              config.ApbMode = ApbMode.HardPassback;
              config.ApbTimed = false;
              if (ap.AreaFrom != 0)
              {
                d.ExitAreaUnid = GetZ9Id(new Z9AddressUnid() { SubControllerID = 0, DeviceType = DevType.Area, DeviceID = ap.AreaFrom });
              }
              if (ap.AreaTo != 0)
              {
                d.EntryAreaUnid = GetZ9Id(new Z9AddressUnid() { SubControllerID = 0, DeviceType = DevType.Area, DeviceID = ap.AreaTo });
              }
              break;
            default:
              config.ApbMethod = ApbMethod.None;
              break;
          }

          d.DoorConfig = new DoorConfig();

          

          // ReaderIn is used without a null check, so each door needs an inbound reader; if it is
          // missing the exception aborts the whole download.
          d.DoorConfig.DefaultDoorMode = ConvertDoorMode(ap.ReaderIn.DefaultReaderMode);
          d.DoorConfig.OfflineDoorMode = ConvertOfflineDoorMode(ap.ReaderIn.OfflineReaderMode);
          // Bit value 16 in DoorFlags turns off strike activation on request-to-exit; when the bit
          // is clear the strike does activate.
          d.DoorConfig.ActivateStrikeOnRex = (ap.DoorFlags & 16) > 0 ? false : true;
          d.DoorConfig.DisplayConfigUnid = 1;
          d.DoorConfig.MinStrikeTime = 0;
          d.DoorConfig.DoorOpenClosedEvts = true;
          d.DoorConfig.DoorLockedUnlockedEvts = true;
          // With the treat-all-grants-as-used flag, the strike mode is forced to Latch. The door
          // contact link further down is also skipped.
          if ((ap.DoorFlags & UConstants.DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED) == UConstants.DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED)
          {
            d.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.Latch;
          }
          else
          {
            switch (ap.StrikeMode)
            {
              case 1://("Held           APStrikeType.Held", 1, EnumLauncher.IconName.EL_Blank), ' Held Open Strike Operation, but the door may not be open when the strike is released.
                d.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.Latch;
                break;
              case 2://("Timed          APStrikeType.Timed", 2, EnumLauncher.IconName.EL_Blank), ' Normal Strike Operation, but the strike is not released if the door is open when the strike duration time expires.
                d.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.BreakBeam;
                break;
              case 3://("Momentary      APStrikeType.Momentary", 3, EnumLauncher.IconName.EL_Blank), ' Normal Strike Operation.
                d.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.NormalMomentary;
                break;
              default://("None           APStrikeType.None", 0, EnumLauncher.IconName.EL_Blank), ' This entry has no Strike device or type specified.
                d.DoorConfig.StrikeReleaseMode = DoorStrikeReleaseMode.Unknown;
                break;
            }
          }

          // Bit value 16384 makes access grants tracked by the door-open event. Without it the
          // field is left as it was.
          if ((ap.DoorFlags & 16384) > 0)
          {
            d.DoorConfig.AccessGrantedDoorUseTracking = DoorUseTracking.DoorOpenEvent;
          }

          d.DoorConfig.MomentaryUnlockDoorUseTracking = DoorUseTracking.None;

          if (ap.DoorStrike != null)
          {
            // Durations are multiplied by 1000, and zero extended or held values get defaults. For
            // example, StrikeDuration 5 with the others 0 gives strike 5000, extended strike
            // 10000, held 5000 and extended held 10000. Doors without a strike keep none of these
            // times.
            d.DoorConfig.StrikeTime = (ap.StrikeDuration * 1000);
            d.DoorConfig.ExtendedStrikeTime = ap.ExtendedStrikeDuration == 0 ? ap.StrikeDuration * 1000 * 2 : ap.ExtendedStrikeDuration * 1000;
            d.DoorConfig.HeldTime = ap.DoorHeldTime == 0 ? ap.StrikeDuration * 1000 : (ap.DoorHeldTime * 1000);
            d.DoorConfig.ExtendedHeldTime = ap.ExtendedDoorHeldTime == 0 ? d.DoorConfig.HeldTime * 2 : (ap.ExtendedDoorHeldTime * 1000);
          }
          d.DoorConfig.ApbConfig = config;
          d.DoorConfig.FollowerStrikeTime = 0;
          d.DoorConfig.FollowerStrikeDelay = 0;

          // The door unid uses DevType.Door and the access point ID, with no subcontroller set.
          // Address is ID + 1, and the physical parent is the root controller at (0, 1), matching
          // InitPanel's root Dev.
          Dev dev = new Dev()
          {
            Unid = GetZ9Id(az: new Z9AddressUnid() { DeviceType = DevType.Door, DeviceID = ap.ID }),
            Name = "Door " + ap.ID,
            Address = "" + (ap.ID + 1),
            Enabled = true,
            DevType = DevType.Door,
            DevMod = DevMod.BoardIc,
            DevPlatform = DevPlatform.Azure,
            PhysicalParentUnid = GetZ9Id(az: new Z9AddressUnid() { DeviceType = DevType.Controller, SubControllerID = 0, DeviceID = 1 }),
            ExtDoor = d
          };
          devList.Add(dev);

          Z9AddressUnid z = new Z9AddressUnid()
          {
            DeviceType = DevType.CredReader,
            SubControllerID = ap.ReaderIn.SubController,
            DeviceID = ap.ReaderIn.DeviceAddress
          };

          // The inbound reader found in devList becomes a logical child of this door and is marked
          // as inbound.
          var dnid = GetZ9Id(z);
          var rdrDev = devList.FirstOrDefault(dv => dv.Unid == dnid);
          if (rdrDev != null)
          {
            rdrDev.LogicalParentUnid = dev.Unid;
            rdrDev.DevUse = DevUse.InboundReader;
          }
          // An exclusive door with a master marks its reader MixedOutBoundReader and becomes a
          // logical child of another door. For example, exclusive door 4 with MasterAP 2 is
          // parented to a primary door 7 whose MasterAP is 4 if one exists, otherwise to door 2.
          if (ap.APConfigType == AccessConfigType.Exclusive
              && ap.MasterAP != -1)
          {
            if (rdrDev != null)
            {
              rdrDev.DevUse = DevUse.MixedOutBoundReader;
            }
            AccessPoint masterAp = doors.FirstOrDefault(p => p.APConfigType == AccessConfigType.Primary && p.MasterAP == ap.ID);
            if (masterAp == null)
            {
              dev.LogicalParentUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = DevType.Door, DeviceID = ap.MasterAP });
            }
            else
            {
              dev.LogicalParentUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = DevType.Door, DeviceID = masterAp.ID });
            }
          }

          // Exclusive doors do not claim REX, contact or strike devices; only non-exclusive doors
          // re-parent those Devs.
          if (ap.APConfigType != AccessConfigType.Exclusive)
          {
            // Each REX input found in devList is switched to RequestToExit and attached to the
            // door; one that is not found is ignored.
            if (ap.Rex1 != null)
            {
              z = new Z9AddressUnid()
              {
                DeviceType = DevType.Sensor,
                SubControllerID = ap.Rex1.SubController,
                DeviceID = ap.Rex1.DeviceAddress
              };
              dnid = GetZ9Id(z);
              var ds = devList.FirstOrDefault(dv => dv.Unid == dnid);
              if (ds != null)
              {
                ds.DevUse = DevUse.RequestToExit;
                ds.LogicalParentUnid = dev.Unid;
              }

            }

            if (ap.Rex2 != null)
            {
              z = new Z9AddressUnid()
              {
                DeviceType = DevType.Sensor,
                SubControllerID = ap.Rex2.SubController,
                DeviceID = ap.Rex2.DeviceAddress
              };
              dnid = GetZ9Id(z);
              var ds = devList.FirstOrDefault(dv => dv.Unid == dnid);
              if (ds != null)
              {
                ds.DevUse = DevUse.RequestToExit;
                ds.LogicalParentUnid = dev.Unid;
              }
            }

            // The door contact is linked only when the treat-all-grants-as-used flag is clear,
            // matching the Latch choice above.
            if (ap.DoorContact != null && (ap.DoorFlags & UConstants.DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED) == 0)
            {
              z = new Z9AddressUnid()
              {
                DeviceType = DevType.Sensor,
                SubControllerID = ap.DoorContact.SubController,
                DeviceID = ap.DoorContact.DeviceAddress
              };
              dnid = GetZ9Id(z);
              var ds = devList.FirstOrDefault(dv => dv.Unid == dnid);
              if (ds != null)
              {
                ds.DevUse = DevUse.DoorPositionSwitch;
                ds.LogicalParentUnid = dev.Unid;
              }
            }

            // The strike output is attached to the door and its own DefaultPulse is cleared to 0,
            // leaving strike timing to DoorConfig.
            if (ap.DoorStrike != null)
            {
              z = new Z9AddressUnid()
              {
                DeviceType = DevType.Actuator,
                SubControllerID = ap.DoorStrike.SubController,
                DeviceID = ap.DoorStrike.DeviceAddress
              };
              dnid = GetZ9Id(z);
              var ds = devList.FirstOrDefault(dv => dv.Unid == dnid);
              if (ds != null)
              {
                ds.DevUse = DevUse.DomainNotUsed;
                ds.LogicalParentUnid = dev.Unid;
                ds.ExtActuator.ActuatorConfig.DefaultPulse = 0;
              }
            }
          }
        }
        // Door Devs and all device Devs are queued together in a single DbChange.
        db.Dev.AddRange(devList);
        QueueDbChange(db, UCommandType.DownloadHardware);
      }
      catch (Exception exp)
      {
        Logger.Error(exp);
      }
    } // void DownloadHardware
    /// <summary>
    /// Queues the privilege, credential template and admin credential first, then a state reset
    /// aimed at that same credential, and then raises an event carrying the chosen password.
    /// </summary>
    protected override void CreateAdminAccount()
    {
      /* Create Apollo admin for software to use
         Step 1: Create Priv with Admin flag
         Step 2: Create CredTemplate use APP_USER_PASS template
         Step 3: Create app login cred with valid password
         Step 4: Create DevActionReq to reset credential login states
      */
      var priv = CommonAppPrivs.ADMIN();
      // Privilege and template share unid 1000, and the credential is built to reference both.
      priv.Unid = 1000;

      var cTemplate = CommonCredTemplates.APP_USER_PASS();
      cTemplate.Unid = 1000;

      string macUpperTrimmed = MacAddress.ToLower().Replace(":", "");
      // The password is "ic-" plus the last six characters of the lowercased MAC with colons
      // removed. For example, "00:11:22:AA:BB:CC" becomes "001122aabbcc", then "ic-aabbcc". This
      // assumes the stripped MAC has at least six characters.
      string defaultPassword = string.Format("ic-{0}", macUpperTrimmed.Substring(macUpperTrimmed.Length - 6));
      // AdminPassword is used unless it is empty or exactly equals an entry of BAD_PASSWORDS
      // (case-sensitive Equals), in which case the derived default is used.
      string pinCode = string.IsNullOrEmpty(AdminPassword) || BAD_PASSWORDS.Any(z => z.Equals(AdminPassword)) ? defaultPassword : AdminPassword;
      Z9.Spcore.Proto.Cred adminCred = CommonCreds.ADMIN(cTemplate.Unid, priv.Unid, pinCode);
      // int.MaxValue is the unid the reset request below targets, so the two values must stay
      // equal.
      adminCred.Unid = int.MaxValue;

      DbChange db = new DbChange();
      db.Priv.Add(priv);
      db.CredTemplate.Add(cTemplate);
      db.Cred.Add(adminCred);
      // Queued before the device action, so the credential exists when its state reset is
      // processed.
      QueueDbChange(db, UCommandType.None);

      // Targets the root controller address (device 1, subcontroller left at its default).
      var credResettlement = new DevActionReq()
      {
        DevActionType = DevActionType.CredStateReset,
        DevUnid = GetZ9Id(new Z9AddressUnid()
        {
          DeviceType = DevType.Controller,
          DeviceID = 1,
        }),
      };
      credResettlement.DevActionParams =
        new DevActionParams()
        {
          Type = DevActionParamsType.ExtCredState,
        };
      SpCoreProtoUtil.InitRequired(credResettlement.DevActionParams);
      var ce = credResettlement.DevActionParams.ExtCredStateResetDevActionParams.CredExpression = new CredExpression();
      ce.Type = CredExpressionType.GeneralCredsSpecified;
      ce.CredRestriction = new GeneralCredRestriction();
      ce.CredRestriction.SpecificCredRestriction = new SpecificCredRestriction();
      ce.CredRestriction.SpecificCredRestriction.Invert = false;
      // The specific-credential restriction lists only the admin credential's unid, and Invert is
      // false, so only that credential is reset.
      ce.CredRestriction.SpecificCredRestriction.CredsUnid.Add(int.MaxValue);

      credResettlement.DevActionParams.ExtCredStateResetDevActionParams.ResetConsecutiveAccessDenieds = true;
      credResettlement.DevActionParams.ExtCredStateResetDevActionParams.ResetConsecutiveLoginPasswordErrors = true;

      QueueDevAction(credResettlement, UCommandType.None);
      // The chosen pinCode is sent as the event payload, tagged "PWD123".
      this.RaiseSingleEvent(ControllerID, 0, 0, EventSource.Hardware, "PWD123", pinCode);
    }
    /// <summary>
    /// Checks in order: a base image newer than BaseFirmwareVersion, then a main image newer than
    /// Z9FirmwareVersion, then per-subcontroller images. FirmwarePath keeps the untrimmed argument
    /// while a base or main upgrade is started and is cleared otherwise.
    /// </summary>
    protected override void UpgradeFirmware(uint subcontrollerId, string filePath)
    {
      try
      {
        this.FirmwarePath = filePath;
        // Quotes are stripped and the path is used as a directory to search for image files.
        filePath = filePath.Trim('"');
        string usedDeviceIdLocation = Path.GetFullPath(filePath);
        // Only the first file matching each pattern is used, in the order Directory.GetFiles
        // returns them.
        var baseIs = Directory.GetFiles(usedDeviceIdLocation, "azureBase_*").FirstOrDefault();
        var azZ9S = Directory.GetFiles(usedDeviceIdLocation, "azureZ9_*").FirstOrDefault();
        bool doBase = false;
        string filename = string.Empty;
        string extension = string.Empty;
        if (!string.IsNullOrEmpty(baseIs) && !string.IsNullOrEmpty(this.BaseFirmwareVersion))
        {
          // Substring(10) drops the ten characters of "azureBase_"; for example, "azureBase_1.2.3"
          // gives "1.2.3". A version that fails to parse stays null.
          var bVersion = Path.GetFileNameWithoutExtension(baseIs).Substring(10);
          Version? bFirmwareVersion = null;
          Version? oldVersion = null;
          Version.TryParse(bVersion, out bFirmwareVersion);
          Version.TryParse(this.BaseFirmwareVersion, out oldVersion);
          if (oldVersion < bFirmwareVersion)
          {
            doBase = true;
            filename = baseIs;
            extension = Path.GetExtension(path: baseIs);
          }
        }

        if (!string.IsNullOrEmpty(azZ9S) && !doBase)
        {
          // Substring(8) drops the eight characters of "azureZ9_". Version.Parse throws on a
          // malformed name or installed version; the catch then logs both installed versions.
          var zVersion = Version.Parse(Path.GetFileNameWithoutExtension(azZ9S).Substring(8));
          if (Version.Parse(Z9FirmwareVersion) < zVersion)
          {
            // The main image reuses the doBase flag, so it goes through the same upload and
            // upgrade step as the base image.
            doBase = true;
            filename = azZ9S;
            extension = Path.GetExtension(path: azZ9S);
          }
        }

        if (!doBase)
        {
          var azState = this.Controller.GetIdentification();
          azState.ToString();
          // Subcontroller images are checked only when neither the base nor the main image is
          // used. Only RI2M has a file pattern: undefined or GEN2 hardware uses ri2m_gen2*, GEN3
          // uses ri2m_gen3*, and other models find nothing.
          foreach (int key in this.SubcontrollerInfo.Keys)
          {
            var subInfo = this.SubcontrollerInfo[key];
            filename = string.Empty;
            switch (subInfo.PanelType)
            {
              case UnityPanelType.AzureRI2M:
                switch (subInfo.HardwareGeneration)
                {
                  case AzureHardwareGen.UNDEFINED:
                  case AzureHardwareGen.GEN2:
                    filename = Directory.GetFiles(usedDeviceIdLocation, "ri2m_gen2*").FirstOrDefault();
                    break;
                  case AzureHardwareGen.GEN3:
                    filename = Directory.GetFiles(usedDeviceIdLocation, "ri2m_gen3*").FirstOrDefault();
                    break;
                }
                break;

              case UnityPanelType.AzureRI4M:
                break;
            }
            Version? oldVersionRi2m = null;
            Version.TryParse(subInfo.FirmwareVersion, out oldVersionRi2m);

            if (!string.IsNullOrEmpty(filename))
            {
              // Substring(10) drops the first ten characters; for example, "ri2m_gen3_1.4.0" gives
              // "1.4.0".
              var nver = Version.Parse(Path.GetFileNameWithoutExtension(filename).Substring(10));
              // Upgrades when the installed version is unknown or older than the file's version.
              if (oldVersionRi2m == null || oldVersionRi2m < nver)
              {
                // Each subcontroller gets its own target name, for example key 2 gives
                // "sub_2.app". The upgrade targets that subcontroller's device-2 unid.
                string fname = string.Format("sub_{0}.app", key);
                this.UploadFile(filename, fname, FileCategory.FirmwareFile);

                var a = new UpgradeReq()
                {
                  Filename = fname,
                  DevUnid = GetZ9Id(new Z9AddressUnid() { DeviceType = DevType.Controller, SubControllerID = subInfo.SubcontrollerAddress, DeviceID = 2 })
                };
                this.Controller.Upgrade(a);
              }
            }
          }
        }

        if (doBase)
        {
          // The file is uploaded as "upgrade" plus its original extension, and the upgrade is
          // requested only if UploadFile returns true.
          string revisedName = "upgrade" + extension;
          if (this.UploadFile(filename, revisedName, FileCategory.FirmwareFile))
          {
            var a = new UpgradeReq() { Filename = revisedName };
            // With subcontrollerId 0 the request carries no DevUnid; a positive ID targets that
            // subcontroller's device-2 unid.
            if (subcontrollerId > 0)
            {
              var unid = GetZ9Id(new Z9AddressUnid() { DeviceType = DevType.Controller, SubControllerID = (int)subcontrollerId, DeviceID = 2 });
              a.DevUnid = unid;
            }
            this.Controller.Upgrade(a);
          }
        }
        else
        {
          this.FirmwarePath = string.Empty;
        }
      }
      catch (Exception exp)
      {
        Logger.Error(exp);
        Logger.Error("Base Firmware Version : [" + BaseFirmwareVersion + "], Z9FirmwareVersion : [" + Z9FirmwareVersion + "]");
      }
    }

    /// <summary>
    /// Maps the four credential-based reader modes to card-only, and Locked, Unlocked and
    /// FreeAccess to static modes. Any other ReaderMode returns null.
    /// </summary>
    public static Z9.Spcore.Proto.DoorMode ConvertOfflineDoorMode(ReaderMode uDoorMode)
    {
      //other not supported yet
      DoorMode mode = null;
      switch (uDoorMode)
      {
        case ReaderMode.Card_Only:
        case ReaderMode.PinOnly:
        case ReaderMode.CardThenPin:
        case ReaderMode.PinThenCard:
          mode = CommonDoorModes.CARD_ONLY();
          break;
        case ReaderMode.Locked:
          mode = CommonDoorModes.STATIC_STATE_LOCKED();
          break;
        case ReaderMode.Unlocked:
          mode = CommonDoorModes.STATIC_STATE_LOCKED_NO_REX();
          break;
        case ReaderMode.FreeAccess:
          mode = CommonDoorModes.STATIC_STATE_UNLOCKED();
          break;


      }
      return mode;
    }

    /// <summary>
    /// Does nothing when HasBranding is true. Otherwise it uploads the branding file if present and
    /// restarts the controller only after a successful upload. Exceptions are logged, not rethrown.
    /// </summary>
    protected override void SendBranding()
    {
      try
      {
        ConsoleLogger.Info(string.Format("Controller {0} is branded : {1}", this.ControllerID, this.HasBranding));
        if (!this.HasBranding)
        {
          // Upload branding file:
          // Check if file is available
          string brandingPath = string.Format("{0}\\Drivers\\{1}", UConstants.LocalPath, BRANDING_FILE);
          // When the file is missing, only a console message is written and no upload or restart
          // happens.
          if (File.Exists(brandingPath))
          {
            ConsoleLogger.Info("branding package found. Attempting to upload...");
            // The upload category is FileCategory.ApolloBrandingPackage, and the result decides
            // both the log message and whether the restart below runs.
            bool result = UploadFile(brandingPath, "branding.package.tar", FileCategory.ApolloBrandingPackage);
            ConsoleLogger.Info(result ? string.Format("Controller [{0}] - Branding uploaded successfully.", this.ControllerID) : string.Format("Controller [{0}] - Branding upload failed.", this.ControllerID));
            if (result)
            {
              ConsoleLogger.Info(string.Format("Branding Package sent. Restarting Controller [{0}].", this.ControllerID));
              //Trigger restart..
              this.Controller.Restart();
            }
          }
          else
          {
            ConsoleLogger.Info("Could not find branding package...");
          }
        }
      }
      catch (Exception exp)
      {
        Logger.Error(exp);
      }
    }
  }
}
