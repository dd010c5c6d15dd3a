// Stand-in for the platform's environment (VideoOS.Platform): only the log that plug-ins write to.
// Written from the callers in 030_SyteDex; the real host program is not rebuilt.
using System;

namespace VideoOS.Platform
{
    /// <summary>Host environment; Log writes "[time] source: text" to standard error (errors marked ERROR).</summary>
    public class EnvironmentManager
    {
        public static EnvironmentManager Instance { get; } = new EnvironmentManager();

        public void Log(bool error, string source, string text)
        {
            Console.Error.WriteLine("[{0:HH:mm:ss.fff}] {1}{2}: {3}", DateTime.Now, error ? "ERROR " : "", source, text);
        }
    }
}

// Namespaces that plug-ins import without using a type of them.
namespace VideoOS.Platform.Background { internal static class NamespaceMarker { } }
namespace VideoOS.Platform.Client { internal static class NamespaceMarker { } }
namespace VideoOS.Platform.UI { internal static class NamespaceMarker { } }
namespace VideoOS.Platform.Login { internal static class NamespaceMarker { } }
