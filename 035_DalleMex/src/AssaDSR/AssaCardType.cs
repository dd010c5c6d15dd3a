namespace DalleMex.AssaDSR
{
    /// <summary>Card types of the IS2000 credential list that the locks read (mapped onto router credential formats).</summary>
    enum AssaCardType
    {
        Corporate_1000, Corporate_1000_48, Dallas, HID_Proprietary_33_bit, HID_Proprietary_34_bit, Magstripe, Magstripe_Track_2,
        Mifare_1K, Mifare_4K, Mifare_Desfire, Mifare_Ultralight, PIN, PROX_H10301, PROX_H10302, PROX_H10304, PROX_Raw,
        SID_0_CID_32, SID_0_CID_64, SID_32_CID_32, Solid_Dallas
    }
}
