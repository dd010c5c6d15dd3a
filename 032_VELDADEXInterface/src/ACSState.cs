/*
 * Access-control states; CONTROL_ON and CONTROL_OFF are aliases with the same values as Online and
 * Offline.
 */
namespace VELDADEXInterface
{
    public enum ACSState
    {
        Online,
        Offline,
        Both,
        CONTROL_ON = Online,
        CONTROL_OFF = Offline
    }
}
