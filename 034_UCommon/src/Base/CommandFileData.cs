/*
 * Holds the data for one command file: four full-download flags, of which only hardware starts
 * set, an optional controller ID with its own set flag, lists of access-control and hardware
 * configuration items, and lists of procedure IDs and credentials to remove. Every list starts
 * empty rather than null, so code in this class can add to or iterate any of them without a null
 * check.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using UCommon.AccessControl;
using UCommon.Base;

namespace UCommon.Base
{
    public class CommandFileData
    {
        bool FullDownloadHardware { get; set; } = true;
        bool FullDownloadTS { get; set; }
        bool FullDownloadACL { get; set; }
        bool FullDownloadPersonnel { get; set; }

        /// <summary>
        /// Nullable, so having no controller ID is distinct from an ID of 0.
        /// </summary>
        UInt32? ControllerId { get; set; }
        bool ControllerSet { get; set; }

        List<CardFormat> CardFormats { get; set; } = new List<CardFormat>();
        List<TimeSchedule> Schedules { get; set; } = new List<TimeSchedule>();
        List<AccessLevel> AccessLevels { get; set; } = new List<AccessLevel>();
        List<Personnel> Personnel { get; set; } = new List<Personnel>();
        List<Holiday> Holidays { get; set; } = new List<Holiday>();

        List<AccessPoint> Doors { get; set; } = new List<AccessPoint>();
        List<Input> InputConfig { get; set; } = new List<Input>();
        List<Output> OutputConfig { get; set; } = new List<Output>();
        List<Reader> ReaderConfig { get; set; } = new List<Reader>();

        List<string> DstTable { get; set; } = new List<string>();

        List<Trigger> Triggers { get; set; } = new List<Trigger>();
        List<Procedure> Procedures { get; set; } = new List<Procedure>();
        List<int> ProceduresToRemove { get; set; } = new List<int>();
        List<AccessCredential> CredsToRemove { get; set; } = new List<AccessCredential>();


        
    }

}
