using System.Diagnostics;

namespace SyteDex
{
    /// <summary>
    /// Levels are ordered by verbosity, so a check such as level at least Debug also covers
    /// Performance and Trace.
    /// </summary>
    enum LoggingLevel
    {
        None,          // There will be no logging
        Error,         // Only Errors are reported
        Normal,        // Normal operation: no debug lines
        Information,   // Debug switched on: Debug, Performance and Trace lines are written
        Debug,         // Debug message as written out
        Performance,   // Debug message plus performance stats
        Trace          // Debug messages with method enter and exit
    }
}
