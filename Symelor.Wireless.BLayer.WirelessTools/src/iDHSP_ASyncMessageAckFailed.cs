/*
 * Stands for an acknowledgement message that carries no attributes: it reports no attribute
 * enumeration and zero items, and both mapping methods succeed without reading or writing
 * anything.
 */
using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Type 3: ESG->ACS  request only, no response type, no payload     
    /// </summary>
    [Serializable]
    public class iDHSP_ASyncMessageAckFailed : iDHSP
    {
        public iDHSP_ASyncMessageAckFailed(eEncoderMessageClass eMessageID) : base(eMessageID)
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
        /// Returns true for any ID without touching oData, so received attributes are accepted and
        /// discarded.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            return true;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            return true;
        }
    } // iDHSP_ASyncMessageAckFailed
} // Namespace
