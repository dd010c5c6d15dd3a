/*
 * Flags combine bitwise; for example, Pan|Zoom = 0x0005, and None (0) means no capability.
 */
namespace UCommon.Enum
{
    [System.Flags]
    public enum PtzCapabilities : int
    {
        None = 0x0000,
        Pan = 0x0001, 
        Tilt = 0x0002, 
        Zoom = 0x0004
    }
}
