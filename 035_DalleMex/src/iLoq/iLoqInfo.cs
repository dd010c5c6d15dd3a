/*
 * Holds a subcontroller ID and a serial number that defaults to empty.
 */
namespace DalleMex.iLoq
{
    class ILoqInfo
    {
        internal uint SubcontrollerID { get; set; }
        internal string SerialNumber { get; set; } = string.Empty;
    }
}
