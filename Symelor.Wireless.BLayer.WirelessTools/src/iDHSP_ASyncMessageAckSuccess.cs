/*
 * Represents a success acknowledgement with no payload: there is no attribute ID list, the item
 * count is zero, and both mapping methods return true without storing or producing data.
 */
using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Type 2: ESG->ACS  response only, no response type, no payload    
    /// </summary>
    [Serializable]
    public class iDHSP_ASyncMessageAckSuccess : iDHSP
    {
        public iDHSP_ASyncMessageAckSuccess(eEncoderMessageClass eMessageID) : base(eMessageID) 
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

        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            return true;
        }

        /// <summary>
        /// Leaves oData and AType exactly as the caller passed them and still returns true.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            return true;
        }
    } // iDHSP_ASyncMessageAckSuccess
} // Namespace
