/*
 * Writes leveled, tagged text lines to two daily files under LocalPath\Logs, a general log and a
 * performance log named after the process, and echoes the text to the console. A single shared
 * instance reads its level mask, retention days and path from the registry once, at construction.
 * Every write method takes one lock, calls NewDayLogFile to delete expired files and reopen
 * writers when the date changes, and then writes only if the message level passes the mask.
 * Failures inside any write are swallowed, so logging never throws to the caller.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net;
using IS2000Common.Enums;
using IS2000_Library;

namespace IS2000Common
{
    public sealed class Logger
    {
        /// <summary>
        /// Placeholder only; the constructor always overwrites it with the registry value.
        /// </summary>
        private ISLoggingLevel _level = ISLoggingLevel.CRITICAL;
        /// <summary>
        /// Writer for the general log; it is null until NewDayLogFile first opens a file, and it
        /// wraps the stream held in file.
        /// </summary>
        private StreamWriter commandLogger;
        /// <summary>
        /// Writer for the performance log, paired with _performanceFile in the same way.
        /// </summary>
        private StreamWriter _performanceLogger;
        private FileStream file;
        private FileStream _performanceFile;
        /// <summary>
        /// Starts empty, so the first NewDayLogFile call never matches today's prefix and opens a
        /// file.
        /// </summary>
        private string currentLogFileName = string.Empty;
        private string currentPerfLogFileName = string.Empty;
        /// <summary>
        /// Process name used as the prefix of both log file names; DriverName can replace it, and a
        /// change takes effect on the next write because the name check then fails and the files
        /// are reopened.
        /// </summary>
        private string _driverName = Process.GetCurrentProcess().ProcessName;
        /// <summary>
        /// One lock guards both writers and the file rollover; lock is reentrant per thread, so
        /// LogException can call LoggerWriteLine while holding it.
        /// </summary>
        private object _writeLock = new object();
        /// <summary>
        /// Must stay declared above _instance: static initializers run in text order, and the
        /// constructor of _instance reads the registry through this field, which would still be
        /// null if the order were swapped.
        /// </summary>
        private static LibFunctions _regFunctions = new LibFunctions();
        

        /// <summary>
        /// Shared instance created when the type initializes; LogException routes its output
        /// through it even when called on another Logger.
        /// </summary>
        private static readonly Logger _instance = new Logger();

        public static Logger Instance
        {
            get { return _instance; }
        }

        public string DriverName
        {
            // The getter is internal, so outside code can set the prefix but not read it back.
            internal get { return _driverName; }
            set { _driverName = value; }
        }

        /// <summary>
        /// Allows setting different levels of logging to be done.
        /// </summary>
        public ISLoggingLevel LogLevel
        {
            get
            {
                return _level;
            }
            set
            {
                _level = value;
            }
        }

        /// <summary>
        /// Root folder of the Logs directory, taken as-is from the registry with no default.
        /// </summary>
        public string LocalPath { get; private set;}

        /// <summary>
        /// Retention in days for NewDayLogFile; a zero or unparsable registry value becomes 1.
        /// </summary>
        public int DaysToKeep { get; private set; }

        /// <summary>
        /// Reads the logging level, the number of days to keep log files and the local path from the registry.
        /// </summary>
        public Logger()
        {
            // A missing or empty PerformanceLogging value is replaced by writing "1" and reading
            // it back, so the stored setting and LogLevel agree.
            string readLoglevel = _regFunctions.ReadSys1("OS", "PerformanceLogging");

            if (string.IsNullOrEmpty(readLoglevel))
            {
                // No setting in registry at all.
                // Set to 01 for IS2000
                _regFunctions.WriteSys1("OS", "PerformanceLogging", "1");
                // re-read from the registry
                readLoglevel = _regFunctions.ReadSys1("OS", "PerformanceLogging");
            }

            int readLogLevelInt = 0;
            // If parsing fails the result is 0, and that is cast to the enum unchanged.
            int.TryParse(readLoglevel, out readLogLevelInt);

            // The integer is used as a bit mask; the write methods test each message level against
            // it with a bitwise AND.
            LogLevel = (ISLoggingLevel) readLogLevelInt;

            string readDaysToKeep = _regFunctions.ReadSys1("OS", "PerformanceLoggingDaysToKeep");
            // Only a null value triggers the default of 5 here; an empty string skips the rewrite,
            // parses to 0 and ends up as 1 below.
            if (readDaysToKeep == null)
            {
                _regFunctions.WriteSys1("OS", "PerformanceLoggingDaysToKeep", "5");
                readDaysToKeep = _regFunctions.ReadSys1("OS", "PerformanceLoggingDaysToKeep");
            }
            int keepDays = 0;
            int.TryParse(readDaysToKeep, out keepDays);
            // Example: a stored 5 gives 5, while a stored "abc" gives 0 and thus 1.
            DaysToKeep = (keepDays == 0) ? 1 : keepDays;

            LocalPath = _regFunctions.ReadSys1("OS", "LocalPath");

        }

        /// <summary>
        /// Logs the exception message and stack trace at the given level. For a WebException with
        /// ConnectFailure or Timeout it first writes a short ERROR line and then falls through, so
        /// such errors produce two lines.
        /// </summary>
        public void LogException(ISLoggingLevel level, Exception ex)
        {
            try
            {
                lock (_writeLock)
                {
                    // Exact type comparison: a subclass of WebException skips the short-line
                    // switch and gets only the full line.
                    if (ex.GetType() == typeof (WebException))
                    {
                        switch (((WebException) ex).Status)
                        {
                            case WebExceptionStatus.ConnectFailure:
                                // Failure to connect. No stack trace.
                                Instance.LoggerWriteLine(ISLoggingLevel.ERROR,
                                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") +
                                    " - : Failure To Connect ");
                                break;
                            case WebExceptionStatus.Timeout:
                                // Timeout from an action on HTTP protocol basically.
                                Instance.LoggerWriteLine(ISLoggingLevel.ERROR,
                                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - : Timed Out");
                                break;
                        }
                    }

                    // The level filter is applied inside LoggerWriteLine, so this line appears
                    // only if level passes the mask, while the short line above depends on ERROR
                    // passing.
                    Instance.LoggerWriteLine(level, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + ex.Message +
                                             "\r\n" + ex.StackTrace);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Same as the other overload, but it puts the address and the caller's message after the
        /// timestamp and writes a single line per call.
        /// </summary>
        public void LogException(ISLoggingLevel level, string address, string message, Exception ex)
        {
            try
            {
                lock (_writeLock)
                {
                    // Connect failures and timeouts return inside this switch, so only other
                    // exceptions reach the detailed line with message and stack trace.
                    if (ex.GetType() == typeof (WebException))
                    {
                        switch (((WebException) ex).Status)
                        {
                            case WebExceptionStatus.ConnectFailure:
                                // Failure to connect. No stack trace.
                                Instance.LoggerWriteLine(ISLoggingLevel.ERROR,
                                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + address + " - " +
                                    message + " : Failure To Connect ");
                                return;
                            case WebExceptionStatus.Timeout:
                                // Timeout from an action on HTTP protocol basically.
                                Instance.LoggerWriteLine(ISLoggingLevel.ERROR,
                                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + address + " - " +
                                    message + " : Timed Out");
                                return;
                            default:
                                break;
                        }

                    }
                    // Line layout: timestamp - address - message - exception message, then CRLF
                    // and the stack trace on the following lines.
                    Instance.LoggerWriteLine(level, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + address + " - " +
                                             message + " - " + ex.Message +
                                             "\r\n" + ex.StackTrace);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes to the current log file the string value passed in.
        /// </summary>
        /// <param name="level">Level setting for the logger, will match logger settings to decider whether or not the item needs to be logged</param>
        /// <param name="text">string to put in log file</param>
        public void LoggerWrite(ISLoggingLevel level, string text)
        {
            // Writes the text with its level tag but no line ending, so a following LoggerWrite or
            // LoggerWriteLine continues the same line. NETWORK has no case here and is written
            // without a tag.
            try
            {
                lock (_writeLock)
                {
                    // Runs before the level test, so even a filtered-out message triggers pruning
                    // of old files and the date check.
                    NewDayLogFile();

                    // Passes only when every bit of level is also set in LogLevel; for example, if
                    // LogLevel holds exactly ERROR's bits, an ERROR message passes and a level
                    // with any other bit is dropped.
                    if ((LogLevel & level) == level)
                    {
                        switch (level)
                        {
                            case ISLoggingLevel.CRITICAL:
                                commandLogger.Write("[CRIT] - ");
                                break;
                            case ISLoggingLevel.ERROR:
                                commandLogger.Write("[ERRO] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE:
                                commandLogger.Write("[PER1] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE2:
                                commandLogger.Write("[PER2] - ");
                                break;
                            case ISLoggingLevel.INFO:
                                commandLogger.Write("[INFO] - ");
                                break;
                            case ISLoggingLevel.INFO2:
                                commandLogger.Write("[INF2] - ");
                                break;
                            case ISLoggingLevel.EVENT:
                                commandLogger.Write("[EVT1] - ");
                                break;
                            case ISLoggingLevel.EVENT2:
                                commandLogger.Write("[EVT2] - ");
                                break;
                        }

                        commandLogger.Write(text);
                        commandLogger.Flush();
                        // The console receives the text without the level tag.
                        Console.Write(text);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes to the current log file the string value passed in.  Adds a CRLF at end of string
        /// </summary>
        /// <param name="level">Level setting for the logger, will match logger settings to decider whether or not the item needs to be logged</param>
        /// <param name="text">string to put in log file</param>
        public void LoggerWriteLine(ISLoggingLevel level, string text = "")
        {
            // Same flow as LoggerWrite with CRLF appended; with the default empty text it writes
            // just the tag and a line break.
            try
            {
                lock (_writeLock)
                {
                    NewDayLogFile();

                    if ((LogLevel & level) == level)
                    {
                        switch (level)
                        {
                            case ISLoggingLevel.CRITICAL:
                                commandLogger.Write("[CRIT] - ");
                                break;
                            case ISLoggingLevel.ERROR:
                                commandLogger.Write("[ERRO] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE:
                                commandLogger.Write("[PER1] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE2:
                                commandLogger.Write("[PER2] - ");
                                break;
                            case ISLoggingLevel.INFO:
                                commandLogger.Write("[INFO] - ");
                                break;
                            case ISLoggingLevel.INFO2:
                                commandLogger.Write("[INF2] - ");
                                break;
                            case ISLoggingLevel.EVENT:
                                commandLogger.Write("[EVT1] - ");
                                break;
                            case ISLoggingLevel.EVENT2:
                                commandLogger.Write("[EVT2] - ");
                                break;
                            // NETWORK is tagged only in this overload; the other writers print
                            // NETWORK messages untagged.
                            case ISLoggingLevel.NETWORK:
                                commandLogger.Write("[NTWK] - ");
                                break;
                        }

                        commandLogger.Write(text + "\r\n");
                        commandLogger.Flush();
                        Console.Write(text + "\r\n");
                    }
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes to the current log file the string value passed in. Follows the string with the bytes as hex values.  Sends CRLF on end
        /// </summary>
        /// <param name="level">Level setting for the logger, will match logger settings to decider whether or not the item needs to be logged</param>
        /// <param name="text">string to put in log file</param>
        /// <param name="bytes">Bytes to write after the string in hexidecimal.</param>
        public void LoggerWriteLine(ISLoggingLevel level, string text, byte[] bytes)
        {
            // Writes the tag, the text, then each byte as two lowercase hex digits and a space,
            // ending with CRLF.
            try
            {
                lock (_writeLock)
                {
                    NewDayLogFile();

                    if ((LogLevel & level) == level)
                    {
                        switch (level)
                        {
                            case ISLoggingLevel.CRITICAL:
                                commandLogger.Write("[CRIT] - ");
                                break;
                            case ISLoggingLevel.ERROR:
                                commandLogger.Write("[ERRO] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE:
                                commandLogger.Write("[PER1] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE2:
                                commandLogger.Write("[PER2] - ");
                                break;
                            case ISLoggingLevel.INFO:
                                commandLogger.Write("[INFO] - ");
                                break;
                            case ISLoggingLevel.INFO2:
                                commandLogger.Write("[INF2] - ");
                                break;
                            case ISLoggingLevel.EVENT:
                                commandLogger.Write("[EVT1] - ");
                                break;
                            case ISLoggingLevel.EVENT2:
                                commandLogger.Write("[EVT2] - ");
                                break;
                        }

                        commandLogger.Write(text);
                        // Example: bytes {0x0A, 0xFF} after text "rx: " give "rx: 0a ff ". A null
                        // array throws here after the tag and text are already written, leaving
                        // that line without CRLF; the catch hides the exception.
                        foreach (byte b in bytes)
                        {
                            commandLogger.Write(b.ToString("x2") + " ");
                            Console.Write(b.ToString("x2") + " ");
                        }
                        commandLogger.Write("\r\n");
                        commandLogger.Flush();
                        Console.Write("\r\n");
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes to the current log file the bytes passed in as hex values.  Sends CRLF on end
        /// </summary>
        /// <param name="level">Level setting for the logger, will match logger settings to decider whether or not the item needs to be logged</param>
        /// <param name="bytes">Bytes to write in hexidecimal.</param>
        public void LoggerWriteLine(ISLoggingLevel level, byte[] bytes)
        {
            // Same as the overload with text, minus the text, so the line holds just the tag and
            // the hex bytes.
            try
            {
                lock (_writeLock)
                {
                    NewDayLogFile();
                    if ((LogLevel & level) == level)
                    {
                        switch (level)
                        {
                            case ISLoggingLevel.CRITICAL:
                                commandLogger.Write("[CRIT] - ");
                                break;
                            case ISLoggingLevel.ERROR:
                                commandLogger.Write("[ERRO] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE:
                                commandLogger.Write("[PER1] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE2:
                                commandLogger.Write("[PER2] - ");
                                break;
                            case ISLoggingLevel.INFO:
                                commandLogger.Write("[INFO] - ");
                                break;
                            case ISLoggingLevel.INFO2:
                                commandLogger.Write("[INF2] - ");
                                break;
                            case ISLoggingLevel.EVENT:
                                commandLogger.Write("[EVT1] - ");
                                break;
                            case ISLoggingLevel.EVENT2:
                                commandLogger.Write("[EVT2] - ");
                                break;
                        }

                        foreach (byte b in bytes)
                        {
                            commandLogger.Write(b.ToString("x2") + " ");
                            Console.Write(b.ToString("x2") + " ");
                        }

                        commandLogger.Write("\r\n");
                        commandLogger.Flush();
                        Console.Write("\r\n");
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Deletes log files older than DaysToKeep, then compares the current date with the current log file names.  If the names don't match then a new file is created.
        /// </summary>
        private void NewDayLogFile()
        {
            // Called under _writeLock by every writer, so the scan and deletion below run on each
            // logged call.
            DirectoryInfo di = new DirectoryInfo(String.Format(@"{0}\Logs\", LocalPath));
            // A missing Logs folder yields no files to prune; the folder itself is created later,
            // when a writer opens.
            FileInfo[] files = di.Exists ? di.GetFiles("*.txt") : new FileInfo[0];

            foreach (FileInfo fi in files)
            {
                try
                {
                    DateTime fileDate;
                    // The last 14 characters of a name written below are the MM-dd-yyyy date and
                    // ".txt", so this takes the 10-character date. Names shorter than 14
                    // characters or with no date there throw, and the catch skips them.
                    string s = fi.Name.Substring(fi.Name.Length - 14, 10);
                    // Parsed with the same MM-dd-yyyy pattern the names are written with,
                    // independent of the current culture.
                    fileDate = DateTime.ParseExact(s, "MM-dd-yyyy", CultureInfo.InvariantCulture);
                    // Today at midnight, so the difference is a whole number of days.
                    DateTime current = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day);
                    TimeSpan ts = current - fileDate;
                    // With DaysToKeep 5, a file dated 5 days ago stays and one dated 6 days ago is
                    // deleted, whichever log it belongs to, since every .txt in the folder is
                    // checked.
                    if (ts.TotalDays > DaysToKeep)
                    {
                        File.Delete(fi.FullName);
                    }
                }
                catch
                {
                }
            }

            // Reopens when the current name lacks today's prefix; the second half also retries
            // when an earlier attempt set today's name but failed before a writer was created.
            if (!currentLogFileName.StartsWith(DriverName + "-GeneralLog-" + DateTime.Now.ToString("MM-dd-yyyy")) || (commandLogger == null && LogLevel != ISLoggingLevel.NONE))
            {
                // With LogLevel NONE no file is opened or closed and the name stays unchanged, so
                // the check repeats on the next call.
                if (LogLevel != ISLoggingLevel.NONE)
                {
                    currentLogFileName = DriverName + "-GeneralLog-" + DateTime.Now.ToString("MM-dd-yyyy") + ".txt";

                    // The old day's writer and stream are closed before the variables are
                    // replaced, releasing the previous file.
                    if (commandLogger != null)
                    {
                        commandLogger.Flush();
                        commandLogger.Close();
                        commandLogger.Dispose();
                    }
                    if (file != null)
                    {
                        file.Close();
                        file.Dispose();
                    }
                    Directory.CreateDirectory(LocalPath + @"\Logs\");
                    // An existing file for today is appended to, so restarts on the same day keep
                    // earlier lines; FileShare.Read lets other programs read the log while it is
                    // open.
                    if (File.Exists(LocalPath + @"\Logs\" + currentLogFileName))
                    {
                        file = File.Open(LocalPath + @"\Logs\" + currentLogFileName, FileMode.Append, FileAccess.Write, FileShare.Read);
                    }
                    else
                    {
                        file = File.Open(LocalPath + @"\Logs\" + currentLogFileName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read);

                    }
                    // Writes are buffered in this writer; each write method calls Flush so the
                    // text reaches the file at once.
                    commandLogger = new StreamWriter(file);
                    
                }

            }


            // Same rollover for the performance log, with its own name, stream and writer but the
            // same rules.
            if (!currentPerfLogFileName.StartsWith(DriverName + "-PerfLog-" + DateTime.Now.ToString("MM-dd-yyyy")) || (_performanceLogger == null && LogLevel != ISLoggingLevel.NONE))
            {
                if (LogLevel != ISLoggingLevel.NONE)
                {
                    currentPerfLogFileName = DriverName + "-PerfLog-" + DateTime.Now.ToString("MM-dd-yyyy") + ".txt";

                    if (_performanceLogger != null)
                    {
                        _performanceLogger.Flush();
                        _performanceLogger.Close();
                        _performanceLogger.Dispose();
                    }
                    if (_performanceFile != null)
                    {
                        _performanceFile.Close();
                        _performanceFile.Dispose();
                    }
                    Directory.CreateDirectory(LocalPath + @"\Logs\");
                    if (File.Exists(LocalPath + @"\Logs\" + currentPerfLogFileName))
                    {
                        _performanceFile = File.Open(LocalPath + @"\Logs\" + currentPerfLogFileName, FileMode.Append,
                            FileAccess.Write, FileShare.Read);
                    }
                    else
                    {
                        _performanceFile = File.Open(LocalPath + @"\Logs\" + currentPerfLogFileName, FileMode.OpenOrCreate,
                            FileAccess.Write, FileShare.Read);

                    }
                    _performanceLogger = new StreamWriter(_performanceFile);
                }
            }
        }

        /// <summary>
        /// Writes a tagged line to the performance log instead of the general one, after the same
        /// pruning, rollover and level test; NETWORK gets no tag here.
        /// </summary>
        public void PerformanceWriteLine(ISLoggingLevel level, string text)
        {
            try
            {
                lock (_writeLock)
                {
                    NewDayLogFile();

                    if ((LogLevel & level) == level)
                    {
                        switch (level)
                        {
                            case ISLoggingLevel.CRITICAL:
                                _performanceLogger.Write("[CRIT] - ");
                                break;
                            case ISLoggingLevel.ERROR:
                                _performanceLogger.Write("[ERRO] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE:
                                _performanceLogger.Write("[PER1] - ");
                                break;
                            case ISLoggingLevel.PERFORMANCE2:
                                _performanceLogger.Write("[PER2] - ");
                                break;
                            case ISLoggingLevel.INFO:
                                _performanceLogger.Write("[INFO] - ");
                                break;
                            case ISLoggingLevel.INFO2:
                                _performanceLogger.Write("[INF2] - ");
                                break;
                            case ISLoggingLevel.EVENT:
                                _performanceLogger.Write("[EVT1] - ");
                                break;
                            case ISLoggingLevel.EVENT2:
                                _performanceLogger.Write("[EVT2] - ");
                                break;
                        }

                        _performanceLogger.Write(text + "\r\n");
                        _performanceLogger.Flush();
                        Console.Write(text + "\r\n");
                    }
                }
            }
            catch
            {
            }
        }
    }
}
