namespace DalleMex.AssaDSR
{
    /// <summary>
    /// Numbered command lines of the IS2000 GUI that the door service router driver runs (first field of the line), and
    /// the reader mode numbers of a PULSE_READER line. The numbers the driver's comments give (108-120, 307-311, 910)
    /// are kept (1120: 008 writes 121 for its areas); the others are numbered here.
    /// </summary>
    enum UDLGuiCommands
    {
        ARM_SCHEDULE = 1,
        DISARM_SCHEDULE = 2,
        UNLOCK_SCHEDULE = 3,
        ARM = 4,
        DISARM = 5,
        UNLOCK = 6,
        LOCK = 7,
        DISABLE_APB = 8,
        READER_ARMED_MOMENTARY_UNLOCK = 100,
        SHUTDOWN = 101,
        SYNC_DOOR = 108,
        CONFIRM_DOOR = 109,
        REMOVE_DOOR = 110,
        SET_UNLOCK_SCHEDULE = 120,
        DOWNLOAD_DOOR_SCHEDULE = 1120,
        RESET_RELAY_SCHEDULES = 122,
        ACTIVATE_BUTTON = 307,
        PULSE_READER = 308,
        DSR_REFRESH = 309,
        SIMULATE_READ_CARD = 311,
        SET_CARDTYPE_LIST = 910
    }

    /// <summary>Lock state values written to the states table (sync, confirmation, power).</summary>
    enum KeypadStatus
    {
        OFFLINE = 0,
        ONLINE = 1,
        UNKNOWN = 2,
        OUT_OF_SYNC = 3,
        PENDING = 4,
        SYNCED = 5
    }
}
