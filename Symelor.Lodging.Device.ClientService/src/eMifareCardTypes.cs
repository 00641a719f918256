namespace Symelor.Lodging.Device.ClientService
{
    /// <summary>
    /// The card type byte the encoder reports with a detected card (iDHSP_MiscellaneousControl.CardType).
    /// The standard types carry the numbers of the read result's card types
    /// (iDHSP_ReadMIFAREResult.eMFCardType: UltraLight 0, 1K 8, Mini 9, 4K 24, 2K Plus 253); the
    /// blank-card and Ultralight variants are numbered beside them.
    /// </summary>
    public enum eMifareCardTypes : byte
    {
        MIFARE_ULTRALITE = 0x00,
        MIFARE_ULTRALITE_C = 0x01,
        MIFARE_ULTRALITE_EV1 = 0x02,
        MIFARE_1K_STANDARD = 0x08,
        MIFARE_MINI_STANDARD = 0x09,
        MIFARE_4K_STANDARD = 0x18,
        MIFARE_1K_AS_VIRGIN = 0x88,
        MIFARE_4K_AS_VIRGIN = 0x98,
        MIFARE_PLUS_2K = 0xFD,
        MIFARE_UNKNOWN = 0xFF
    }
}
