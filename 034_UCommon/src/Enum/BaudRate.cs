/*
 * Serial speeds; each value equals its baud number, and None is 0.
 */
using System;
namespace UCommon.Enum
{
    public enum BaudRate : int
    {
        None = 0,
        Baud_9600 = 9600,
        Baud_19200 = 19_200,
        Baud_38400 = 38_400,
        Baud_57600 = 57_600,
        Baud_115200 = 115_200,
        Baud_230400 = 230_400
    }
}
