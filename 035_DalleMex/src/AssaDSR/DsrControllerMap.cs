/*
 * Holds a controller id, a DSRAddress string and a thread-safe string-to-string LockMap that is
 * created with each instance.
 */
using System.Collections.Concurrent;

namespace DalleMex.AssaDSR
{
    class DsrControllerMap
    {
        internal uint ControllerId { get; set; }
        internal string DSRAddress { get; set; } = string.Empty;
        internal ConcurrentDictionary<string, string> LockMap { get; } = new ConcurrentDictionary<string, string>();
    }
}
