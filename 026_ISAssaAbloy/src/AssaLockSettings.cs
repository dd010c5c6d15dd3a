using System.Collections.Generic;

namespace ISAssaAbloy
{
    /// <summary>
    /// Lock configuration sent to one door (DSRManager.UpdateLockSettings / SetCustomConfiguration): the lock's
    /// configuration parameters by number. A bool value goes out as BOOL, an integer as INT, anything else as STRING.
    /// </summary>
    public class AssaLockSettings
    {
        public Dictionary<int, object> Parameters { get; } = new Dictionary<int, object>();
    }
}
