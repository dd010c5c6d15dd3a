namespace IS2000Common
{
    /// <summary>
    /// Pair of zone abbreviations, one for standard time and one for daylight time.
    /// </summary>
    class ISTimeAbbrevation
    {
        //Eastern Standard Time is -5, Eastern Daylight Saving Time is -4.
        //Central Standard Time is -6, Central Daylight Saving Time is -5.
        //Mountain Standard Time is -7, Mountain Daylight Saving Time is -6.
        //Pacific Standard Time is -8, Pacific Daylight Saving Time is -7.
        internal string StandardTime;
        internal string DaylightTime;
    }
}
