using System;

namespace UCommon.Enum
{
    public enum ProgrammableType
    {
        None,
        Input,
        Output
    }
    /// <summary>
    /// There is no zero member, so default(PassbackMode) is 0 and matches neither Hard nor Soft.
    /// </summary>
    public enum PassbackMode
    {
        Hard = 1,
        Soft = 2,
    }

    public enum PassbackType
    {
        None = 0,
        Reader = 1,
        Area = 2,
        // Names the Z9 controllers use: soft/local passback is kept per reader, hard/global per area.
        Local = Reader,
        SoftAPB = Reader,
        AntiPassback = Reader,
        Global = Area,
        HardAPB = Area,
    }
}
