/*
 * Names the kinds of video management system and, for Hanwha cameras, the pan-tilt-zoom features a
 * camera reports. UNKNOWN is zero, so it is the default VmsType. HanwhaPtz is a bit-flag set: each
 * member is one bit, and a camera's features are combined with bitwise OR.
 */
using System;

namespace DalleMex.Video
{
    public enum VmsType
    {
        UNKNOWN,
        VivotekVast,
        VivotekVortex,
        HanwhaWisenet,
        HanwhaCloud,
        Arcules
    }

    /// <summary>
    /// Flags makes ToString print combined values as a comma-separated list of member names.
    /// </summary>
    [Flags]
    internal enum HanwhaPtz
    {
        /// <summary>
        /// Zero sets no bits, so HasFlag(NoPtzCapabilities) returns true for every value.
        /// </summary>
        NoPtzCapabilities = 0,
        ContinuousPanCapability = 1,
        ContinuousTiltCapability = 2,
        ContinuousZoomCapability = 4,
        ContinuousFocusCapability = 8,
        AbsolutePanCapability = 16, 
        AbsoluteTiltCapability = 32,
        AbsoluteZoomCapability = 64,
        ViewportPtzCapability = 128,
        FlipPtzCapability = 256,
        LimitsPtzCapability = 512,
        RelativePanCapability = 1024,
        RelativeTiltCapability = 2048,
        DevicePositioningPtzCapability = 4096,
        LogicalPositioningPtzCapability = 8192,
        RelativeZoomCapability = 16384,
        RelativeRotationCapability = 32768,
        PresetsPtzCapability = 65536,
        ToursPtzCapability = 131072,
        ActivityPtzCapability = 262144,
        HomePtzCapability = 524288,
        AsynchronousPtzCapability = 1048576,
        SynchronizedPtzCapability = 2097152,
        VirtualPtzCapability = 4194304,
        RelativeFocusCapability = 8388608,
        /// <summary>
        /// The bits run in order from 1 up to 16777216 (bit 24). Bits 25, 26 and 28 have no member.
        /// </summary>
        AuxiliaryPtzCapability = 16777216,
        ContinuousRotationCapability = 536870912,
        AbsoluteRotationCapability = 1073741824,
        /// <summary>
        /// 134217728 is bit 27, listed after bits 29 and 30.
        /// </summary>
        NativePresetsPtzCapability = 134217728
    }
}
