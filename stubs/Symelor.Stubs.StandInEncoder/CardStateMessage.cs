// Stand-in (stubs/Symelor.Stubs.StandInEncoder): the encoder's side of the miscellaneous control message.
using Symelor.Wireless.BLayer.WirelessTools;

namespace Symelor.Stubs.StandInEncoder
{
    /// <summary>
    /// The miscellaneous control message as the encoder sends it back after a card presence or
    /// removal wait. The WirelessTools class reads the card attributes (detected, type, UID, Plus)
    /// but, being the server's side, writes only the request attributes; the encoder's side writes
    /// these too. Framing and serialization stay those of WirelessTools.
    /// </summary>
    internal sealed class CardStateMessage : iDHSP_MiscellaneousControl
    {
        public CardStateMessage() : base(eEncoderMessageClass.MiscellaneousControl)
        {
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            switch ((eMiscellaneousControlAttributes)ID)
            {
                case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_CARD_DETECTED:
                    oData = CardDetectedVal;
                    AType = eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE;
                    return true;
                case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_CARD_TYPE:
                    oData = CardType;
                    AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
                    return true;
                case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_CARD_UID:
                    if (CardUID == null || CardUID.Length == 0)
                    {
                        return false;
                    }

                    oData = CardUID;
                    AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                    return true;
                case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_CARD_ISPLUS:
                    oData = CardIsPlus;
                    AType = eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE;
                    return true;
                default:
                    return base.MapToAttributs(ID, ref oData, ref AType, iIndex);
            }
        }
    }
}
