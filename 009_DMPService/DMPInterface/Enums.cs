namespace DMPInterface.Enums
{
    /// <summary>
    /// How an output is switched: ON_PULSE and Steady turn it on, OFF turns it off.
    /// </summary>
    public enum DMPOutputMode
    {
        ON_PULSE,
        OFF,
        Steady
    }

    /// <summary>
    /// What ArmArea does to an area: Disarm disarms it, every other mode arms it.
    /// </summary>
    public enum DmpAreaMode
    {
        Arm,
        ForceArm,
        Disarm,
        Away,
        Home
    }
}
