/*
 * Kinds of floor map sent with SetMap; state 0 selects Source.
 */
namespace MCEDriver
{
    public enum MCEMapType
    {
        Source,
        Destination,
        Lock
    }
}
