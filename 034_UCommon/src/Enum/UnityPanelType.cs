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
        // Names the Z9 driver uses. The Azure boards are the IC/RI/IO boards above; the other model
        // numbers are not in the repository, so these only need to differ from each other.
        AzureIC2 = IC2,
        AzureIC4 = IC4,
        AzureIO168M = IO168,
        AzureRI2M = RI2M,
        AzureRI4M = RI4,
        ucNetAltera1Door = 31001,
        ucNetAltera2Door = 31002,
        ucNetAltera1DoorIO = 31003,
        ucNetAltera2DoorIO = 31004,
        ucNetAltera4Door = 31005,
        ucNetOsdpALT1DoorIO = 31006,
        ucNetOsdpALT2DoorIO = 31007,
        ucNetOsdpALT4Door = 31008,
        ucNetMDIALT = 31009,
        Cp341 = 31101,
        Cp343 = 31102,
        Sp334 = 31103,
        Sp341 = 31104,
        Sp342 = 31105,
        Sp344 = 31106,
        Sp351 = 31107,
        Sp352 = 31108,
        Sp353 = 31109,
        Sp365 = 31110,
        ZK_100 = 31201,
        ZK_200 = 31202,
        ZK_400 = 31203,
        ZK_400I = 31204,
        ZK_400II = 31205,
        ZK_400III = 31206,
        MDI_DDC = 31301,
        AxessNXAPro = 31401,
        AxessNXAXess64 = 31402,
        UnityExtenderOutput = 31501,
        UnityExtenderRelay = 31502,
        UnityExtenderSupervision = 31503,
    }
}
