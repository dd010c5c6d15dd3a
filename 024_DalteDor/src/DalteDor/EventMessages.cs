using IS2000Common.Enums;

namespace DalteDor
{
    /// <summary>
    /// Command type of the messages that carry panel data replies (ParseDataResponse and the event parsers).
    /// </summary>
    public static class EventMessages
    {
        public const ISCommandType Type252 = (ISCommandType)252;
    }
}
