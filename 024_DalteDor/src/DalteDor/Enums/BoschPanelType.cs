/*
 * Maps panel model codes, carried as a byte, to named models, with 0x00 for an unknown model. The
 * values are not in numeric order, so B3512 at 0xA8 sits among the 0xA0 to 0xAC codes.
 */
namespace DalteDor.Enums
{
    public enum BoschPanelType : byte
    {
        Unknown = 0x00,
        Solution_2000 = 0x20,
        Solution_3000 = 0x21,
        AMAX_2100 = 0x22,
        AMAX_3000 = 0x23,
        AMAX_4000 = 0x24,
        D7412GV4 = 0x79,
        D9412GV4 = 0x84,
        B3512 = 0xA8,
        B4512 = 0xA0,
        B5512 = 0xA4,
        B6512 = 0xA5,
        B8512G = 0xA6,
        B9512G = 0xA7,
        B3512E = 0xA9,
        B4512E = 0xAA,
        B5512E = 0xAB,
        B6512E = 0xAC
    }
}
