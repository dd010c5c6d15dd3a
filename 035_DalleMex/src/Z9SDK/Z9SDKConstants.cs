/*
 * Hardware generations keep their own numbers; actuators count from zero.
 */
namespace DalleMex.Z9SDK
{
    internal enum AzureHardwareGen
    {
        UNDEFINED = 0,
        GEN2 = 2,
        GEN3 = 3
    }

    internal enum Z9ReaderActuator
    {
        Red,
        Green,
        Beeper
    }
}
