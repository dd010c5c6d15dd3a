/*
 * Process-wide logger that forwards messages to the VideoOS EnvironmentManager log under the
 * "SyteDex" tag. Exceptions are always written as errors. Text and byte dumps are written only
 * when both the message level and the configured LogLevel reach Information. Every method catches
 * its own failures, so a logging call never throws into its caller.
 */
extern alias VideoOS_Platform;
using System;
using System.Diagnostics;
using System.Text;

namespace SyteDex
{
    //Singleton
    sealed class Logger
    {
        /// <summary>
        /// Eagerly created shared instance; SyteDexSystem sets its LogLevel from the "debug"
        /// property.
        /// </summary>
        private static readonly Logger _instance = new Logger();
        public static Logger Instance => _instance;
        string currentLogFileName = string.Empty;
        private string key = string.Empty;

        private string _driverName = Process.GetCurrentProcess().ProcessName;
        private LoggingLevel _logLevel = LoggingLevel.Error; /*Default error level*/

        internal LoggingLevel LogLevel { get { return _logLevel; } set { _logLevel = value; } }

        public string DriverName { internal get { return _driverName; } set { _driverName = value; } }
        public Logger()
        {

        }

        /// <summary>
        /// Writes the message and the stack trace, joined by a newline, as an error entry whatever
        /// LogLevel is. Any failure inside logging is ignored.
        /// </summary>
        public void LogException(Exception ex)
        {
            try
            {
                VideoOS.Platform.EnvironmentManager.Instance.Log(true, "SyteDex", ex.Message + "\n" + ex.StackTrace);
            }
            catch
            {

            }
        }

        public void LoggerWriteLine(LoggingLevel msgLogLevel, string text = "")
        {
            try
            {
                // Two checks must both pass: the message must be at least Information in the
                // enum's ordering, and so must the configured level.
                if (msgLogLevel >= LoggingLevel.Information && _logLevel >= LoggingLevel.Information)
                {
                    VideoOS.Platform.EnvironmentManager.Instance.Log(false, "SyteDex", text);
                }
            }
            catch
            {

            }
        }

        public void LoggerWriteLine(LoggingLevel msgLogLevel, byte[] bytes)
        {
            try
            {
                // Each byte becomes two lowercase hex digits and a space, so {0x0A, 0xFF} gives
                // "0a ff ". The string is built before the level check, and a null array throws in
                // the loop and is swallowed.
                StringBuilder outStr = new StringBuilder();

                foreach (var item in bytes)
                {
                    outStr.Append(item.ToString("x2") + " ");
                }

                if (msgLogLevel >= LoggingLevel.Information && _logLevel >= LoggingLevel.Information)
                {
                    VideoOS.Platform.EnvironmentManager.Instance.Log(false, "SyteDex", outStr.ToString());
                }
            }
            catch
            {

            }
        }
    }
}
