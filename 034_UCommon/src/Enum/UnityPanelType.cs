namespace UCommon.Enum
{
    /// <summary>
    /// Declaration order does not follow value order: A1210 is 29200 but A1610 is 29100. Compare by
    /// value, not position.
    /// </summary>
    public enum UnityPanelType
    {
        UNDEFINED = 0,
        A1210 = 29200,
        A1610 = 29100,

        IC2 = 22102,
        IC4 = 22104,

        IO168 = 22105,

        RI2M = 22112,
        RI4 = 22114,

        Atlas100 = 22301,
        Atlas200 = 22302,
        Atlas400 = 22304,

        AtlasInbio100 = 22311,
        AtlasInbio200 = 22312,
        AtlasInbio400 = 22314,

        AHEB0808 = 22388,

        MdiITrust = 22502,

        AperioAH40 = 22600,
        // Names the Axis driver uses: IS2100 selects the A16x controller, IS2200 the A12x one. The one-door
        // variants below only need to differ from each other (their model numbers are not in the repository).
        IS2100 = A1610,
        AxisA1601 = A1610,
        IS2200 = A1210,
        A1210Network = A1210,
        A1010P = 29010,
        A1020P = 29020,
        AXIS_A1SL1 = 29301,
        AXIS_A1SK1 = 29302,
    }
}
