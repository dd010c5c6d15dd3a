/*
 * Accepts any MAC address, null included, and reports success without keeping it.
 */
using Z9.Protobuf;

namespace DalleMex.Z9SDK
{
    class SpCoreTakeoverStorage : ISpCoreTakeoverStorage
    {
        bool ISpCoreTakeoverStorage.StoreMacAddress(string macAddress)
        {
            return true;
        }
    }
}
