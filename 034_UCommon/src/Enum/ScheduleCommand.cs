/*
 * Codes are 1 to 6 with no zero member, so default(ScheduleCommand) has no name. The later names
 * alias Enabled, Disabled and the two until-next-schedule commands.
 */
namespace UCommon.Enum
{
    public enum ScheduleCommand : int
    {
        DisabledUntilNextSchedule = 0x01, 
        EnabledUntilNextSchedule = 0x02,
        Disabled = 0x03, 
        Enabled = 0x04, 
        Release = 0x05, 
        Reset = 0x06,
        // Names the Z9 controller uses.
        EnableSchedule = Enabled,
        DisableSchedule = Disabled,
        UnlockSchedule = EnabledUntilNextSchedule,
        LockSchedule = DisabledUntilNextSchedule,
    }
}
