namespace DalteDor.Enums
{
    /// <summary>
    /// Values start at 1, so default(BoschAreaMode), which is 0, is not a named member. Each value
    /// fits in one byte.
    /// </summary>
    public enum BoschAreaMode : byte
    {
        Disarm = 1,
        Master_Instant_Arm = 2,
        Master_Delay_Arm = 3,
        //Perimeter arm = Stay arm on AMAX systems
        Perimeter_Instant_Arm_ = 4,
        Perimeter_Delay_Arm = 5,
        Force_Master_Delay_Arm = 6,
        Force_Master_Instant_Arm = 7,
        Force_Perimeter_Delay_Arm = 8,
        Force_Perimeter_Instant_Arm = 9,
        //Stay1 arm - stay arm on AMAX systems
        Stay_1_Arm = 10,
        //Not supported on AMAX systems
        Stay_2_Arm = 11,
        //Not supported on AMAX systems
        Away_Arm = 12,
        //Not supported on AMAX systems
        Force_Stay_1_Arm = 13,
        //Not supported on AMAX systems
        Force_Stay_2_Arm = 14,
        //Not supported on AMAX systems
        Force_Away_Arm = 15,
        // The names the service's 324 command passes
        ExitArea = Master_Delay_Arm,
        PerimeterDelayExit = Perimeter_Delay_Arm,
        PerimeterInstantAlarm = Perimeter_Instant_Arm_,
    }
}
