/*
 * Defines where an event comes from and how it is to be logged; the aliases give one EventSource
 * code or EventLogLevel bit several names.
 */
using System;

namespace UCommon
{
    /// <summary>
    /// There are only nine distinct codes, 0x00 to 0x08. Many names resolve to Controller (0x01),
    /// so converting such a value to text can give any of them.
    /// </summary>
    public enum EventSource : int
    {
        Driver = 0x00,
        Controller = 0x01,
        SubController = 0x02,
        Reader = 0x03,
        Door = 0x04,
        Monitor = 0x05,
        Control = 0x06,
        Camera = 0x07,
        Manager = 0x08,
        System = Driver,
        SubControllerVideo = Controller,
        Device = SubController,
        EntryReader = Reader,
        AuxInput = Monitor,
        Host = Driver,
        // Names the Axis driver uses.
        AccessController = Controller,
        AUX_IO = Monitor,
        OUTPUT = Control,
        SYSTEM_EVENT = Driver,
        // Names the Z9 controllers use.
        ControllerSystem = Controller,
        Database = Controller,
        EC = Controller,
        Gateway = Controller,
        Hardware = Controller,
        SoftwareInstallationConfiguration = Controller,
        esPanel = SubController,
        esInput = Monitor,
        IO = Monitor,
        esOutput = Control,
        MOS = Door,
    }

    /// <summary>
    /// Flags: LOG, DISPLAY and ALARM combine, so LOG|ALARM = 0x0005. NONE and Unknown are both 0,
    /// and HasFlag with a zero value always returns true.
    /// </summary>
    [Flags]
    public enum EventLogLevel : int
    {
        NONE = 0x0000,
        LOG = 0x0001,
        DISPLAY = 0x0002,
        ALARM = 0x0004,
        Unknown = NONE,
        LogToDatabase = LOG,
        EVENT = LOG,
        DisplayInEventManager = DISPLAY,
        INFORMATIONAL = DISPLAY,
        LogAlarm = ALARM,
    }
}
