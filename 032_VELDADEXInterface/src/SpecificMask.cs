/*
 * Holds a state and mask pair that SpecificDOPMask resets to Both with no mask.
 */
namespace VELDADEXInterface
{
    class SpecificMask
    {
        internal ACSState State { get; set; }
        internal VELDADEXMask Mask { get; set; }
        internal void SpecificDOPMask()
        {
            State = ACSState.Both;
            Mask = null;
        }
    }
}
