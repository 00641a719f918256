/*
 * Represents an acknowledgement for an unsupported message; it has no attribute enumeration,
 * reports zero items, and accepts every mapping request with true while holding no data of its
 * own.
 */
using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
   /// <summary>
    /// Type 6: ESG->ACS  request only, no response type, no payload    
    /// </summary>
    [Serializable]
    public class iDHSP_ASyncMessageAckUnsupported : iDHSP
    {
        public iDHSP_ASyncMessageAckUnsupported(eEncoderMessageClass eMessageID) : base(eMessageID)
        {
            Init();
        }

        protected override void Init()
        {
            base.Init();
        }

        protected override Array ClassAttributeEnumType()
        {
            return null;
        }

        protected override int GetMessageItemCT()
        {
            return 0;
        }

        /// <summary>
        /// Any ID and any oData, including null, give true; nothing is decoded or kept.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            return true;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            return true;
        }
    } // iDHSP_ASyncMessageAckUnsupported
} // namespace
