/*
 * Converts one lock-event message between ZCL attribute values and typed fields. Four attribute
 * IDs from eLockStatusAttributes, plus the transaction ID, map to a raw 16-byte event record, a
 * 16-bit lock state, a battery-voltage string and an audit index. ClassAttributeEnumType and
 * GetMessageItemCT override base members to supply that ID list and a fixed item count of one.
 * MapFromAttributs fills the fields from incoming data, and MapToAttributs reads them back out
 * with a ZCL type tag. Both mapping methods catch any exception, log it through m_EventLog and
 * return false.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable()]
    public class eDHSP_LockEvent : eDHSP
    {
        #region Data members & properties
       
        #region Types

        // Define incoming messages in the structure.
        public enum eLockStatusAttributes
        {
            OSGIP_LOCK_EVENT = 0x2400,
            OSGIP_LOCK_STATE = 0x2401,
            OSGIP_BATTERY_VOLTAGE=0x2402,
            OSGIP_AUDIT_INDEX = 0x2403,
        }

        /// <summary>
        /// Lock State Attributes types
        /// </summary>
        public enum eLockEventType
        {
            LOCK_EVENT = 0,
            LOCK_STATE = 1,
            BATTERY_VOLTAGE = 2,
            LOCK_NONE = 3,
            AUDIT_INDEX=4,
        }
        #endregion
       
        private byte[] m_LockEvent;
        private Int16 m_LockState;
        private string m_BatteryVoltage;
        private Int16 m_AudiIndex;
        /// <summary>
        /// Fixed length of the buffer the LockEvent setter allocates; LockStateSize is not read in
        /// this class.
        /// </summary>
        public const int LockEventSize = 16;
        public const int LockStateSize = 16;

        /// <summary>
        /// Enum.GetValues on the enum type yields all four eLockStatusAttributes values; creating a
        /// default instance is only a way to reach its Type.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eLockStatusAttributes iType = new eLockStatusAttributes();
            return Enum.GetValues(iType.GetType());
        }


        public byte[] LockEvent
        {
            get { return m_LockEvent; }
            // Each assignment makes a new zeroed 16-byte buffer. A shorter input leaves trailing
            // zeros, a longer one makes CopyTo throw, and null also throws.
            set { 
                m_LockEvent = new byte[LockEventSize];
                value.CopyTo(m_LockEvent,0); 
                
            }
        }

        public Int16 LockState
        {
            get { return m_LockState; }
            set { m_LockState = Convert.ToInt16(value); }
        }

        public string BatteryVoltage
        {
            get { return m_BatteryVoltage; }
            set { m_BatteryVoltage = value; }
        }

        public Int16 AudiIndex
        {
            get { return m_AudiIndex; }
            set { m_AudiIndex = value; }
        }

        #endregion


        #region Contructor
		
		
        public eDHSP_LockEvent(eMessageClass eMessageID):base(eMessageID)
        {
            Init();
        }

        #endregion
		
		
        protected override void Init()
        {
            base.Init();
            
        }

        protected override int GetMessageItemCT()
        {
            return 1; // always one item for this message.
        }


        #region DataMapping BEGIN
        protected override bool MapFromAttributs(UInt16 ID, //Attribut ID
             Object oData,  //Atribut Data
             UInt16 iIndex  //Zcl Index
            )
        {
            bool bRet = true;
            try
            {


                // The transaction ID is checked before the switch because its ID is not one of the
                // eLockStatusAttributes values.
                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    // ZIGBEE Transaction ID.
                    Byte[] b = (Byte[])oData;
                    Object o = TransactionID;
                    // DeSerialize fills o from the bytes, using the current property's size and
                    // type as the template.
                    DeSerialize(ref b, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref o);
                    TransactionID = Convert.ToUInt32(o);
                    bRet = true;
                }
                else
                {
                    eLockStatusAttributes _Attribut = (eLockStatusAttributes)ID;
                    // An ID matching none of the cases leaves every field unchanged, and the
                    // method still returns true.
                    switch (_Attribut)
                    {
                        case eLockStatusAttributes.OSGIP_LOCK_EVENT:
                            {
                                Byte[] b = (Byte[])oData;
                                LockEvent = b;

                            }
                            break;
                        case eLockStatusAttributes.OSGIP_LOCK_STATE:
                            {
                                Byte[] b = (Byte[])oData;
                                Object o = LockState;
                                DeSerialize(ref b, Marshal.SizeOf(LockState), LockState.GetType(), ref o);
                                LockState = Convert.ToInt16(o);
                            }
                            break;
                        case eLockStatusAttributes.OSGIP_BATTERY_VOLTAGE:
                            {
                                Byte[] b = (Byte[])oData;
                                // Trailing zero padding is stripped before decoding. For example,
                                // bytes 33 2E 30 00 00 start the scan at index 4 and stop at 2.
                                // The increment gives a length of 3, which decodes as "3.0".
                                int nEndIndex = b.Length - 1;
                                // An empty or all-zero array drives the index below zero. The
                                // resulting exception is caught below, and false is returned.
                                for (; b[nEndIndex] == 0; nEndIndex--) ;
                                nEndIndex++;
                                byte[] truncOSGIP = new byte[nEndIndex];
                                for (int y = 0; y < truncOSGIP.Length; y++)
                                {
                                    truncOSGIP[y] = b[y];
                                }
                                Byte[] temp = truncOSGIP;
                                BatteryVoltage = Encoding.UTF8.GetString(temp);
                            }
                            break;
                        case eLockStatusAttributes.OSGIP_AUDIT_INDEX:
                            {
                                Byte[] b = (Byte[])oData;
                                Object o = AudiIndex;
                                DeSerialize(ref b, Marshal.SizeOf(AudiIndex), AudiIndex.GetType(), ref o);
                                AudiIndex = Convert.ToInt16(o);
                            }
                            break;
                    }
                }

            }
            catch (Exception Ex)
            {
                bRet = false;
                m_EventLog.LogError("eDHSP_LockEvent:MapFromAttributs failed: ", Ex);
            }
            return bRet;
        }

        protected override bool MapToAttributs(UInt16 ID, //Attribut ID
            ref Object oData,   //Atribut Data
            ref eAttributeTypes AType,    //Attribut Type
            UInt16 iIndex  //Zcl Message Index
            )
        {
            bool bRet = true;
            try
            {


                eLockStatusAttributes _Attribut = (eLockStatusAttributes)ID;
                switch (_Attribut)
                {
                    // The raw 16-byte record is returned as a structure-typed attribute, without
                    // being reinterpreted.
                    case eLockStatusAttributes.OSGIP_LOCK_EVENT:
                        oData = LockEvent;
                        AType = eAttributeTypes.ZCL_STRUCTURE_ATTRIBUTE_TYPE;
                        break;
                    case eLockStatusAttributes.OSGIP_LOCK_STATE:
                        oData = LockState;
                        AType = eAttributeTypes.ZCL_BITMAP16_ATTRIBUTE_TYPE;
                        break;
                    case eLockStatusAttributes.OSGIP_BATTERY_VOLTAGE:
                         {
                            // No length prefix or padding is added here; the raw UTF-8 bytes of
                            // the text are passed on as a character-string attribute.
                            byte[] myBytes = Encoding.UTF8.GetBytes(BatteryVoltage);
                            oData = myBytes;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        }
                        break;
                     case eLockStatusAttributes.OSGIP_AUDIT_INDEX:
                        oData = AudiIndex;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                     // Unlike MapFromAttributs, an ID that is not handled here reports false.
                     default:
                        bRet = false;
                        break;
                }
            }
            catch (Exception Ex)
            {
                bRet = false;
                m_EventLog.LogError("eDHSP_LockEvent:MapToAttributs failed: ", Ex);
            }
            return bRet;

        }
        #endregion 
    }
}
