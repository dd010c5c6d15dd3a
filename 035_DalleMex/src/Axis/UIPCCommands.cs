namespace DalleMex.Axis
{
    /// <summary>
    /// Numbered command lines of IS2000 that the Axis driver runs itself (first field of the line, before the
    /// base class reads it). The number is not in the repository; it is numbered here after the program-record
    /// codes of CommandType (1102-1105), so it takes no line another code uses.
    /// </summary>
    enum UIPCCommands
    {
        COMMAND_PROGRAM_SUBTRACTIVE_SCHEDULE = 1106
    }
}
