/*
 * Sets the reader LED color for each door state: blue when normal, green when unlocked, granted or
 * waiting for a PIN, and red when access is denied.
 */
namespace UCommon.AccessControl
{
    public class OSDPColorConfiguration
    {
        public string NormalState { get; set; } = "Blue";
        public string UnlockedState { get; set; } = "Green";
        public string AccessGrantState { get; set; } = "Green";
        public string AccessDenyState { get; set; } = "Red";
        public string AccessGrantPendingPin { get; set; } = "Green";
    }
}
