/*
 * Holds the status of one sub-controller: its address, hardware and firmware versions, online
 * flag, panel type and hardware generation. FirmwareVersion starts empty rather than null.
 */
using System;
using UCommon.Auth;
using UCommon.AccessControl;
using UCommon.Base;
using DalleMex.Z9Driver;

namespace DalleMex.Z9SDK
{
    public class Z9SubControllerInfo
    {
        internal int SubcontrollerAddress { get; set; }
        internal uint HardwareVersion { get; set; }
        internal string FirmwareVersion { get; set; } = string.Empty;
        internal bool Online { get; set; }
        internal UCommon.Enum.UnityPanelType PanelType { get; set; }
        internal AzureHardwareGen HardwareGeneration { get; set; }
    }
}
