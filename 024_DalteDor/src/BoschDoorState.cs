/// <summary>
/// Byte-sized door actions numbered 0 to 5, where 0 means no action.
/// </summary>
public enum BoschDoorState : byte
{
    NoAction = 0,
    Cycle = 1,
    UnlockDoor = 2,
    TerminateUnlockMode = 3,
    Secure = 4,
    TerminateSecure = 5
}
