/*
 * Describes one queued command: its target address and controller ID, the command type that
 * ProcessSingleCommand switches on, and named parameters.
 */
using System;
using System.Collections.Generic;

namespace UCommon.Base
{
    /// <summary>
    /// UNET Position Command
    /// </summary>
    public class UCommand
    {
        public String IPAddress { get; set; }

        public UInt32 ControllerID { get; set; }

        public UCommandType CommandType { get; set; }

        public Dictionary<String, object> Parameters { get; } = new Dictionary<string, object>();

    }
}
