/*
 * Translates between this controller layer's panel and device identifiers and Z9 device addresses,
 * address spaces and door modes. A static table gives each supported DevMod three DevAddr arrays
 * for inputs, outputs and readers, and the address lookups index those arrays by device number.
 * DecodeZ9Id unpacks a packed integer id into device type, subcontroller and device number.
 * Separate switches map panel types to DevMod and back, and pick an address space for each panel
 * and device kind. Door lookups search CurrentConfiguration for the door that lists a packed
 * device id among its logical children.
 */
using Google.Protobuf;
using NLog;
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.ServiceModel;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using Z9.Protobuf;
using Z9.Spcore.Proto;

namespace DalleMex.Z9SDK
{
    public abstract partial class Z9Controller : UBaseAccessController, ISpCoreControllerStateObserver
    {
        #region OLD WAY

        /// <summary>
        /// Keyed by DevMod, not by UnityPanelType, so callers holding a UnityPanelType go through
        /// UnityPanelTypeToDevMod first. Position n in each array is the address of device number
        /// n. The DmodIO168 entry sets no ReaderMap, so that property stays null. DmodR4Io816
        /// reuses the IC4 output map; this matches UnityPanelTypeToAddrSpace, which gives RI4
        /// outputs the IC4 output space.
        /// </summary>
        internal static Dictionary<DevMod, ControllerDevMap> ControllerDeviceMapping { get; } = new Dictionary<DevMod, ControllerDevMap>
        {
            { DevMod.DmodIO84, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_IC2, OutputMap = Z9HardwareMaps.OUTPUT_MAP_IC2, ReaderMap = Z9HardwareMaps.READER_MAP_IC2 } },
            { DevMod.DmodIO816, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_IC4, OutputMap = Z9HardwareMaps.OUTPUT_MAP_IC4, ReaderMap = Z9HardwareMaps.READER_MAP_IC4 } },
            { DevMod.DmodR4Io84, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_RI2M, OutputMap = Z9HardwareMaps.OUTPUT_MAP_RI2M, ReaderMap = Z9HardwareMaps.READER_MAP_RI2M } },
            { DevMod.DmodR4Io816, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_RI4, OutputMap = Z9HardwareMaps.OUTPUT_MAP_IC4, ReaderMap = Z9HardwareMaps.READER_MAP_RI4 } },
            { DevMod.DmodIO168, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_IO168, OutputMap = Z9HardwareMaps.OUTPUT_MAP_IO168 } },
            { DevMod.DmodSc100, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_ZK_100, OutputMap = Z9HardwareMaps.OUTPUT_MAP_ZK_100, ReaderMap = Z9HardwareMaps.READER_MAP_ZK_100 } },
            { DevMod.DmodSc200, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_ZK_200, OutputMap = Z9HardwareMaps.OUTPUT_MAP_ZK_200, ReaderMap = Z9HardwareMaps.READER_MAP_ZK_200 } },
            { DevMod.DmodSc400, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_ZK_400, OutputMap = Z9HardwareMaps.OUTPUT_MAP_ZK_400, ReaderMap = Z9HardwareMaps.READER_MAP_ZK_400 } },
            { DevMod.DmodInbioF4, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_ZK_INBIO_100, OutputMap = Z9HardwareMaps.OUTPUT_MAP_ZK_INBIO_100, ReaderMap = Z9HardwareMaps.READER_MAP_ZK_INBIO_100 } },
            { DevMod.DmodInbioF8, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_ZK_INBIO_200, OutputMap = Z9HardwareMaps.OUTPUT_MAP_ZK_INBIO_200, ReaderMap = Z9HardwareMaps.READER_MAP_ZK_INBIO_200 } },
            { DevMod.DmodInbioF16, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_ZK_INBIO_400, OutputMap = Z9HardwareMaps.OUTPUT_MAP_ZK_INBIO_400, ReaderMap = Z9HardwareMaps.READER_MAP_ZK_INBIO_400 } },
            { DevMod.DmodOnvif, new ControllerDevMap { InputMap = Z9HardwareMaps.INPUT_MAP_MDI_DDC, OutputMap = Z9HardwareMaps.OUTPUT_MAP_MDI_DDC, ReaderMap = Z9HardwareMaps.READER_MAP_MDI_DDC } }
        };

        /// <summary>
        /// Static and shared by every controller instance; it holds a single entry, the literal
        /// text NULL.
        /// </summary>
        internal static readonly string[] BAD_PASSWORDS = new string[] { "NULL" };
        internal static readonly int TAMPER_UNID = 10;
        internal static readonly int POWER_UNID = 11;

        /// <summary>
        /// BitConverter.GetBytes follows machine byte order, so on a little-endian host byte 0 is
        /// the least significant. For example, id 0x03050007 gives bytes [07,00,05,03]: device type
        /// 5, subcontroller 3, device number 7. Enum.ToObject does not check the value, so a byte
        /// with no matching DevType passes through as an undefined enum value.
        /// </summary>
        protected Z9AddressUnid DecodeZ9Id(int id)
        {
            Z9AddressUnid decoded = new Z9AddressUnid();

            var idParts = BitConverter.GetBytes(id);
            decoded.DeviceType = (DevType)Enum.ToObject(typeof(DevType), idParts[2]); // 3rd byte is device type
            decoded.SubControllerID = idParts[3]; // last byte
            // ToInt16 reads in the same host byte order, so the two bytes rebuild the low 16 bits.
            // Device numbers above 32767 come out negative.
            decoded.DeviceID = BitConverter.ToInt16(new byte[] { idParts[0], idParts[1] }, 0); // first 2 bytes (combined) have the device number

            return decoded;
        }

        /// <summary>
        /// Returns null when pType has no table entry or when type is anything other than reader,
        /// output or input. Otherwise id is used directly as a zero-based array index, so an id
        /// outside the array's length throws IndexOutOfRangeException rather than returning null.
        /// </summary>
        protected DevAddr? GetZ9DevAddress(DevMod pType, DevType type, int id)
        {
            DevAddr? converted = null;
            ControllerDevMap devMap = null;
            ControllerDeviceMapping.TryGetValue(pType, out devMap);
            if (devMap != null)
            {
                switch (type)
                {
                    case DevType.DEVT_READER:
                        converted = devMap.ReaderMap[id];
                        break;
                    case DevType.DEVT_OUTPUT:
                        converted = devMap.OutputMap[id];
                        break;
                    case DevType.DEVT_INPUT:
                        converted = devMap.InputMap[id];
                        break;
                }
            }
            return converted;
        }

        /// <summary>
        /// Uses the panel type of this controller instance.
        /// </summary>
        protected DevAddr? GetZ9DevAddress(DevType type, int id)
        {
            return this.GetZ9DevAddress(this.PanelType, type, id);
        }

        /// <summary>
        /// Same lookup as the overload below, using this controller's own PanelType.
        /// </summary>
        protected string GetZ9Address(DevType type, int id)
        {
            return this.GetZ9Address(this.PanelType, type, id);
        }

        /// <summary>
        /// Same table lookup as GetZ9DevAddress, but it returns the address as text from
        /// DevAddrAuto.DevAddrToAddress. It returns an empty string in three cases: an unknown
        /// controller type, a device type other than reader, output or input, or a null map such as
        /// IO168 readers. An id out of the array's range still throws.
        /// </summary>
        protected string GetZ9Address(DevMod controllerType, DevType type, int id)
        {
            string ret = string.Empty;
            ControllerDevMap devMap = null;
            ControllerDeviceMapping.TryGetValue(controllerType, out devMap);
            if (devMap == null) return ret;

            switch (type)
            {
                case DevType.DEVT_READER:
                    ret = devMap.ReaderMap == null ? string.Empty : DevAddrAuto.DevAddrToAddress(devMap.ReaderMap[id]);
                    break;
                case DevType.DEVT_OUTPUT:
                    ret = devMap.OutputMap == null ? string.Empty : DevAddrAuto.DevAddrToAddress(devMap.OutputMap[id]);
                    break;
                case DevType.DEVT_INPUT:
                    ret = devMap.InputMap == null ? string.Empty : DevAddrAuto.DevAddrToAddress(devMap.InputMap[id]);
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Any panel type not listed stays Dmod__Invalid. That value has no entry in
        /// ControllerDeviceMapping, so later address lookups with it give null or an empty string.
        /// </summary>
        protected DevMod UnityPanelTypeToDevMod(UnityPanelType pType)
        {
            var ret = DevMod.Dmod__Invalid;

            switch (pType)
            {
                case UnityPanelType.ZK_100:
                    ret = DevMod.DmodSc100;
                    break;
                case UnityPanelType.ZK_200:
                    ret = DevMod.DmodSc200;
                    break;
                case UnityPanelType.ZK_400:
                    ret = DevMod.DmodSc400;
                    break;
                case UnityPanelType.ZK_400I:
                    ret = DevMod.DmodInbioF4;
                    break;
                case UnityPanelType.ZK_400II:
                    ret = DevMod.DmodInbioF8;
                    break;
                case UnityPanelType.ZK_400III:
                    ret = DevMod.DmodInbioF16;
                    break;
                case UnityPanelType.IC2:
                    ret = DevMod.DmodIO84;
                    break;
                case UnityPanelType.IC4:
                    ret = DevMod.DmodIO816;
                    break;
                case UnityPanelType.IO168:
                    ret = DevMod.DmodIO168;
                    break;
                case UnityPanelType.RI2M:
                    ret = DevMod.DmodR4Io84;
                    break;
                case UnityPanelType.RI4:
                    ret = DevMod.DmodR4Io816;
                    break;
                case UnityPanelType.MDI_DDC:
                    ret = DevMod.DmodOnvif;
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Not an exact inverse of UnityPanelTypeToDevMod: DmodMmc folds into IC2 and DmodR2Io16
        /// into IC4, so a round trip does not return those DevMods. A DevMod not listed yields
        /// default(UnityPanelType), the enum's zero value, not a dedicated invalid marker.
        /// </summary>
        protected UnityPanelType DevModToUnityPanelType(DevMod dm)
        {
            var ret = default(UnityPanelType);

            switch (dm)
            {
                case DevMod.DmodR4Io84:
                    ret = UnityPanelType.RI2M;
                    break;
                case DevMod.DmodR4Io816:
                    ret = UnityPanelType.RI4;
                    break;
                case DevMod.DmodIO84:
                // Falls through, so DmodMmc is reported as IC2 as well.
                case DevMod.DmodMmc:
                    ret = UnityPanelType.IC2;
                    break;
                case DevMod.DmodR2Io16:
                // DmodR2Io16 shares the IC4 mapping through this fall-through.
                case DevMod.DmodIO816:
                    ret = UnityPanelType.IC4;
                    break;
                case DevMod.DmodSc100:
                    ret = UnityPanelType.ZK_100;
                    break;
                case DevMod.DmodSc200:
                    ret = UnityPanelType.ZK_200;
                    break;
                case DevMod.DmodSc400:
                    ret = UnityPanelType.ZK_400;
                    break;
                case DevMod.DmodInbioF4:
                    ret = UnityPanelType.ZK_400I;
                    break;
                case DevMod.DmodInbioF16:
                    ret = UnityPanelType.ZK_400III;
                    break;
                case DevMod.DmodInbioF8:
                    ret = UnityPanelType.ZK_400II;
                    break;
                case DevMod.DmodOnvif:
                    ret = UnityPanelType.MDI_DDC;
                    break;
            }

            return ret;
        }

        /// <summary>
        /// The address space depends on both the panel family and the device kind. Any pair not
        /// matched below, such as IO168 readers or a device type other than input, output or
        /// reader, stays Das__Invalid.
        /// </summary>
        protected DevAddrSpace UnityPanelTypeToAddrSpace(UnityPanelType pType, DevType dType)
        {
            var ret = DevAddrSpace.Das__Invalid;

            switch (pType)
            {
                // The three ZK panels share one set of address spaces.
                case UnityPanelType.ZK_100:
                case UnityPanelType.ZK_200:
                case UnityPanelType.ZK_400:
                    switch (dType)
                    {
                        case DevType.DEVT_INPUT:
                            ret = DevAddrSpace.DasInputDs200Ds400;
                            break;
                        case DevType.DEVT_OUTPUT:
                            ret = DevAddrSpace.DasOutputDs200Ds400;
                            break;
                        case DevType.DEVT_READER:
                            ret = DevAddrSpace.DasReaderDs200Ds400;
                            break;
                    }
                    break;
                // All three InBio variants share the same address spaces, even though they map to
                // different DevMods and hardware tables.
                case UnityPanelType.ZK_400I:
                case UnityPanelType.ZK_400II:
                case UnityPanelType.ZK_400III:
                    switch (dType)
                    {
                        case DevType.DEVT_INPUT:
                            ret = DevAddrSpace.DasInputInbio16;
                            break;
                        case DevType.DEVT_OUTPUT:
                            ret = DevAddrSpace.DasOutputInbio16;
                            break;
                        case DevType.DEVT_READER:
                            ret = DevAddrSpace.DasReaderInbio16;
                            break;
                    }
                    break;
                case UnityPanelType.IC2:
                    switch (dType)
                    {
                        case DevType.DEVT_INPUT:
                            ret = DevAddrSpace.DasInputMmcr2Io84;
                            break;
                        case DevType.DEVT_OUTPUT:
                            ret = DevAddrSpace.DasOutputMmcr2Io84;
                            break;
                        case DevType.DEVT_READER:
                            ret = DevAddrSpace.DasReaderMmcr2Io84;
                            break;
                    }
                    break;
                case UnityPanelType.IC4:
                    switch (dType)
                    {
                        case DevType.DEVT_INPUT:
                            ret = DevAddrSpace.DasInputIc4;
                            break;
                        case DevType.DEVT_OUTPUT:
                            // IC4 outputs use the 8x2 output space, while RI4 further down uses
                            // the IC4 output space.
                            ret = DevAddrSpace.DasOutput8x2;
                            break;
                        case DevType.DEVT_READER:
                            ret = DevAddrSpace.DasReaderIc4;
                            break;
                    }
                    break;
                // IO168 has no reader case, consistent with its table entry having no ReaderMap.
                case UnityPanelType.IO168:
                    switch (dType)
                    {
                        case DevType.DEVT_INPUT:
                            ret = DevAddrSpace.DasInputZk200Io168;
                            break;
                        case DevType.DEVT_OUTPUT:
                            ret = DevAddrSpace.DasOutputZk200Io168;
                            break;
                    }
                    break;
                case UnityPanelType.RI2M:
                    switch (dType)
                    {
                        case DevType.DEVT_INPUT:
                            ret = DevAddrSpace.DasInputR2Io84;
                            break;
                        case DevType.DEVT_OUTPUT:
                            ret = DevAddrSpace.DasOutput2x2;
                            break;
                        case DevType.DEVT_READER:
                            ret = DevAddrSpace.DasReaderR2Io84;
                            break;
                    }
                    break;
                case UnityPanelType.RI4:
                    switch (dType)
                    {
                        case DevType.DEVT_INPUT:
                            ret = DevAddrSpace.DasInputR4Io816;
                            break;
                        case DevType.DEVT_OUTPUT:
                            ret = DevAddrSpace.DasOutputIc4;
                            break;
                        case DevType.DEVT_READER:
                            ret = DevAddrSpace.DasReaderR4Io816;
                            break;

                    }
                    break;
            }

            return ret;
        }
        #endregion

        /// <summary>
        /// Packs type and id through GetZ9Id, leaving the other Z9AddressUnid fields at their
        /// defaults. It then returns the Unid of the first door in CurrentConfiguration whose
        /// LogicalChildrenUnid contains that packed id, or -1 when no door claims it. The matched
        /// object held in the variable is a door.
        /// </summary>
        protected int GetDoorAddress(DevType type, int id)
        {
            int devId = this.GetZ9Id(new Z9AddressUnid { DeviceType = type, DeviceID = id});

            // FirstOrDefault keeps the first matching door in configuration order if more than one
            // lists the same child.
            Dev reader = this.CurrentConfiguration.FirstOrDefault(x => x.DevType == DevType.DEVT_DOOR && x.LogicalChildrenUnid.Contains(devId));

            if (reader != null)
            {
                return reader.Unid;
            }

            return -1;
        }

        /// <summary>
        /// Same search as the overload above, but the caller supplies the full Z9AddressUnid, so
        /// fields such as the subcontroller come from the caller instead of defaults.
        /// </summary>
        protected int GetDoorAddress(Z9AddressUnid unid)
        {
            int devId = this.GetZ9Id(unid);

            Dev reader = this.CurrentConfiguration.FirstOrDefault(x => x.DevType == DevType.DEVT_DOOR && x.LogicalChildrenUnid.Contains(devId));

            if (reader != null)
            {
                return reader.Unid;
            }

            return -1;
        }

        #region Convert UnityDoorMode to Z9
        /// <summary>
        /// Each listed ReaderMode picks one CommonDoorModes preset. Any other value, including
        /// modes added to ReaderMode later, falls to the default branch and becomes
        /// card-only-or-unique-PIN. Locked and Denied both lock the door; Denied uses the preset
        /// without REX.
        /// </summary>
        public Z9.Spcore.Proto.DoorMode ConvertDoorMode( ReaderMode uDoorMode )
		{
			Z9.Spcore.Proto.DoorMode stateSpecficationObject = null;
			switch (uDoorMode)
			{
				case ReaderMode.Card_Only:
					stateSpecficationObject = CommonDoorModes.CARD_ONLY();
					break;
				case ReaderMode.CardMore:
					stateSpecficationObject = CommonDoorModes.CARD_AND_CONFIRMING_PIN();
					break;
				case ReaderMode.SinglePinOnly:
					stateSpecficationObject = CommonDoorModes.UNIQUE_PIN_ONLY();
					break;
				case ReaderMode.Locked:
					stateSpecficationObject = CommonDoorModes.STATIC_STATE_LOCKED();
					break;
                case ReaderMode.Denied:
                    stateSpecficationObject = CommonDoorModes.STATIC_STATE_LOCKED_NO_REX();
                    break;
                case ReaderMode.Unlocked:
					stateSpecficationObject = CommonDoorModes.STATIC_STATE_UNLOCKED();
					break;
				case ReaderMode.CardAndFacilityCode:
					stateSpecficationObject = CommonDoorModes.FACILITY_CODE_ONLY();
					break;
				default:
					stateSpecficationObject = CommonDoorModes.CARD_ONLY_OR_UNIQUE_PIN();
					break;
			}

			return stateSpecficationObject;
		}
	    #endregion
        
        /// <summary>
        /// Builds and raises a controller-sourced event with code DO199, stamped with local time at
        /// call time. DeviceID carries the numeric value of pType rather than a device number, so
        /// handlers read the panel type from that field.
        /// </summary>
        protected void SubcontrollerOnlineMessage(uint subcontroller, UnityPanelType pType)
        {
            var capturedDate = System.DateTime.Now;
            UEventArgs e = new UEventArgs();
            e.ControllerID = ControllerID;
            e.SubControllerID = subcontroller;
            e.IPAddress = Address;
            e.DeviceID = (uint)pType;
            e.Source = EventSource.Controller;
            e.EventCode = "DO199";
            e.EventTime = capturedDate;
            RaiseEvent(e);
        }

        /// <summary>
        /// The base single-argument hook is overridden with an empty body, so only the two-argument
        /// overload above raises an event.
        /// </summary>
        protected override void SubcontrollerOnlineMessage(uint subcontroller)
        {
        }
    }

    /// <summary>
    /// Holds the per-model address tables used by ControllerDeviceMapping. The index into each
    /// array is the device number, and any of the three may be null when a model lacks that device
    /// kind.
    /// </summary>
    internal class ControllerDevMap
    {
        internal DevAddr[] InputMap { get; set; }
        internal DevAddr[] OutputMap { get; set; }
        internal DevAddr[] ReaderMap { get; set; }
    }
}
