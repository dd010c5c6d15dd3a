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

        AperioAH40 = 22600
    }
}
