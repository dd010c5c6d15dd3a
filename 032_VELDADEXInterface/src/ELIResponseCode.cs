/*
 * Response codes; OK is first and so has the value zero, followed by nine further codes.
 */
namespace VELDADEXInterface
{
    public enum ELIResponseCode
    {
        OK,
        BackupGroup,
        IllegalDOPID,
        IllegalDOPFloor,
        IllegalNumFloors,
        IllegalTimeout,
        IllegalNumCalls,
        IllegalSystemState,
        IllegalValue,
        MessageNotAccepted
    }
}
