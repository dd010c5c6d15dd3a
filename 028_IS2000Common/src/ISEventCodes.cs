namespace IS2000Common
{
    /// <summary>
    /// Event codes that lead the "CODE|date|controller|..." result strings sent to IS2000.
    /// </summary>
    public static class ISEventCodes
    {
        public const string PO001_ONLINE = "PO001";
        public const string PO003_OFFLINE = "PO003";
        public const string SE009_CONTROLLER_TIME = "SE009";
        public const string SE987_A1001_TIMEZONE_SYNC_FAILURE = "SE987";
    }
}
