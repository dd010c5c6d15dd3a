/*
 * Names three server versions, each valued at its own number.
 */
namespace DalleMex.AssaDSR
{
    /// <summary>
    /// An unset value is 0, which matches no member.
    /// </summary>
    enum DsrServerVersion 
    {
        Version7 = 7,
        Version8 = 8,
        Version9 = 9
    }
}
