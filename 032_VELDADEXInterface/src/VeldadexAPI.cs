/*
 * Names the two connections, RCGIF and ELI, that have separate endpoints.
 */
namespace VELDADEXInterface
{
    enum VeldadexAPI
    {
        RCGIF,
        ELI
    }
}
