// Seer base library (the maker's own, in no registry): logging used by 037_SecurityLib. Writes to Trace.
using System;
using System.Diagnostics;

namespace Seer.BaseLibCS
{
    /// <summary>
    /// Flags lets a mask combine levels. The short aliases share their values with the log* names,
    /// so for example Error and logERROR are the same bit.
    /// </summary>
    [Flags]
    public enum LogLevels
    {
        None = 0, logERROR = 1, logWARNING = 2, logMINIMAL = 4, logLOW = 8, logMEDIUM = 16, logINFORMATION = 32,
        logIPC = 64, logUSER = 128, logVERBOSE = 256, logDETAILED = 512, logDBUG = 1024, logDBUG3 = 2048,
        Error = logERROR, Warning = logWARNING, Info = logINFORMATION, Init = logMINIMAL, Trace = logVERBOSE,
        Detailed = logDETAILED, Debug = logDBUG, DebugVerbose = logDBUG3
    }

    public enum FunctionalArea { Security, SecurityAdmin, DataAccess, FA_DATABASE }

    public class Logger
    {
        /// <summary>Levels written; set SEER_LOG_LEVEL (an int mask) to see more.</summary>
        public static LogLevels Enabled = (LogLevels)int.Parse(Environment.GetEnvironmentVariable("SEER_LOG_LEVEL") ?? "3");
        private readonly string m_source;

        public Logger(object owner, FunctionalArea area) : this(owner, null, area) { }

        public Logger(object owner, string name, FunctionalArea area)
        {
            // For area Security, an owner of type Foo and name "x", the source is
            // "Security/Foo[x]"; a null owner and a null name give "Security/".
            m_source = area + "/" + (owner == null ? "" : owner.GetType().Name) + (name == null ? "" : "[" + name + "]");
        }

        public void Log(LogLevels level, string method, string format, params object[] args)
        {
            // A message is written when its level shares any bit with Enabled. The default mask 3
            // is logERROR plus logWARNING, so info and debug messages are dropped unless
            // SEER_LOG_LEVEL widens the mask.
            if ((level & Enabled) == 0) return;
            // With no args the format is written as it is, so braces in a plain message do not
            // break string.Format.
            Trace.WriteLine(string.Format("{0} {1} {2}.{3}: {4}", DateTime.Now.ToString("HH:mm:ss.fff"), level, m_source, method,
                args == null || args.Length == 0 ? format : string.Format(format, args)));
        }

        public void BasicInfo(string message)
        {
            // The message is passed as the format with no args, so it is written unchanged.
            Log(LogLevels.logINFORMATION, "", message);
        }
    }

    public static class AILog
    {
        private static readonly Logger s_logger = new Logger(null, "AILog", FunctionalArea.Security);
        /// <summary>
        /// The message goes in as the argument of "{0}", so braces in it are kept literally.
        /// </summary>
        public static void Log(LogLevels level, string message) { s_logger.Log(level, "", "{0}", message); }
        public static void Log(LogLevels level, string method, string message) { s_logger.Log(level, method, "{0}", message); }
        public static void Log(Exception e) { s_logger.Log(LogLevels.logERROR, "", "{0}", e); }
    }

    public enum EventLogSource { SecurityManager }

    public static class EventLogLogger
    {
        public static void LogToEventLog(EventLogSource source, string message, EventLogEntryType type)
        {
            // Writes only to Trace; the Windows event log is not touched.
            Trace.WriteLine(string.Format("{0} {1}: {2}", source, type, message));
        }
    }

    public static class ReflectionUtilities
    {
        public static string GetCurrentMethodName()
        {
            // StackFrame(1) skips this method itself, so the name returned is that of the method
            // that called it.
            var frame = new StackFrame(1);
            var m = frame.GetMethod();
            return m == null ? "" : m.Name;
        }
    }
}
