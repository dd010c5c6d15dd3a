namespace ISAssaAbloy
{
    /// <summary>
    /// Версия ПО Dsr
    /// </summary>
    public enum DsrType
    {
        /// <summary>
        /// DSR V7
        /// </summary>
        Version7,
        /// <summary>
        /// DSR V8
        /// </summary>
        Version8,
        /// <summary>
        /// DSR V9
        /// </summary>
        Version9
    };

    /// <summary>
    /// Kinds of records exchanged with the server. Members have implicit values, so
    /// default(AssaAbloyIDType) is User, not Unknown.
    /// </summary>
    internal enum AssaAbloyIDType
    {
        User,
        AuthorityLevel,
        DoubleTapLevel,
        VipAuthorityLevel,
        DoubleTapVipAuthorityLevel,
        DayPeriod,
        Schedule,
        Holiday,
        HolidayGroup,
        AccessPointMode,
        ReaderMode,
        /// <summary>
        /// Unknown is last, so inserting members before it shifts its numeric value.
        /// </summary>
        Unknown
    }


}
