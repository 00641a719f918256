/*
 * Carries a lock's radio connection state as a single byte under attribute ID 0x2900, alongside
 * the transaction ID. MapFromAttributs deserializes incoming bytes into LockRFState.
 * MapToAttributs returns that byte tagged as an 8-bit unsigned ZCL value. ClassAttributeEnumType
 * lists both LOCK_ONLINE and OSGIP_TRANSNONE, while only LOCK_ONLINE is mapped. Failures are
 * logged and reported as false.
 */
using System;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;


namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable()]
    public class eDHSP_LockRFState : eDHSP
    {
        #region Types
        /// <summary>
        /// Byte codes a LockRFState value can hold, each with a display label attached through
        /// StringValueAttribute.
        /// </summary>
        public enum eLockRFState
        {
            [StringValueAttribute("Offline")]
            OFFLINE = 0x00,
            [StringValueAttribute("Online")]
            ONLINE = 0x01,
            [StringValueAttribute("Deleted")]
            DELETE = 0x02,
            [StringValueAttribute("Undefined")]
            UNDEFINED = 0x63,
        }

        public enum eLockRFStateAttributs
        {
            LOCK_ONLINE = 0x2900,
            OSGIP_TRANSNONE = 0xffff,

        }

        #endregion

        #region Data members & properties
        /// <summary>
        /// Stored as a raw byte rather than as eLockRFState, so any value from 0 to 255 round-trips
        /// unchanged.
        /// </summary>
        private byte m_LockRFState;
        private UInt16 m_DeviceID;

        public byte LockRFState
        {
            get { return m_LockRFState; }
            set { m_LockRFState = value; }
        }

        /// <summary>
        /// Exposes m_DeviceID under another name; the mapping methods here do not read or write it.
        /// </summary>
        public UInt16 LockID
        {
            get { return m_DeviceID; }
            set { m_DeviceID = value; }
        }

        #endregion

        #region Contructor


        public eDHSP_LockRFState(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        #endregion


        protected override void Init()
        {
            base.Init();

        }

        protected override Array ClassAttributeEnumType()
        {
            eLockRFStateAttributs iType = new eLockRFStateAttributs();
            return Enum.GetValues(iType.GetType());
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

                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    // ZIGBEE Transaction ID.
                    Byte[] b = (Byte[])oData;
                    Object o = TransactionID;
                    DeSerialize(ref b, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref o);
                    TransactionID = Convert.ToUInt32(o);
                    bRet = true;
                }
                else if((eLockRFStateAttributs)ID==eLockRFStateAttributs.LOCK_ONLINE)
                {
                    Byte[] b = (Byte[])oData;
                    Object o = LockRFState;
                    // The size comes from the byte-typed property, so one byte of the input is
                    // read.
                    DeSerialize(ref b, Marshal.SizeOf(LockRFState), LockRFState.GetType(), ref o);

                    // Convert.ToByte throws on values outside 0 to 255. The exception is caught,
                    // and false is returned.
                    LockRFState = Convert.ToByte(o);
                }

            }
            catch (Exception Ex)
            {
                bRet = false;
                m_EventLog.LogError("eDHSP_LockRFState:MapFromAttributs failed: ", Ex);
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
 
                // The transaction ID and OSGIP_TRANSNONE are not produced here and yield false.
                if ((eLockRFStateAttributs)ID==eLockRFStateAttributs.LOCK_ONLINE)
                {
                    AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                    oData = LockRFState;
                    bRet = true;

                }
                else
                {
                    bRet = false;
                }
            }
            catch (Exception Ex)
            {
                bRet = false;
                m_EventLog.LogError("eDHSP_LockRFState:MapToAttributs failed: ", Ex);
            }
            return bRet;

        }
        #endregion 
    }
}
