using Symelor.Framework.Toolbox;
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Message with a single attribute that carries a fixed value; nothing received besides the
    /// transaction ID is stored.
    /// </summary>
    [Serializable]
    public class iDHSP_ReadMIFAREExpress : iDHSP
    {
        /// <summary>
        /// Data to be returned back when reading express Command is successful.
        /// </summary>
        const uint m_ConstReadMIFAREData = 0x15041938;

        private uint m_ReadMIFAREData;

        public uint ReadMIFAREData
        {
            set { m_ReadMIFAREData = value; }
            get { return m_ReadMIFAREData; }
        }

        public uint ConstReadMIFAREData
        {
            get { return m_ConstReadMIFAREData; }
        }
        
        /// <summary>
        /// ctor
        /// </summary>
        public iDHSP_ReadMIFAREExpress(eEncoderMessageClass eMessageID) : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// This assigns the enumerated type of this class to its base.
        /// It is this type of enumeration which defines what is this classes attributes.
        /// </summary>        
        protected override Array ClassAttributeEnumType()
        {
            eReadMIFAREExpressAttributes enumTypes = eReadMIFAREExpressAttributes.OSGIP_READ_MIFARE_EXPRESS_READ_COMMAND;
            return Enum.GetValues(enumTypes.GetType());
        }

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Evaulates how many attributes contained in this class.
        /// </summary>
        /// <returns>Number of attributes</returns>
        protected override int GetMessageItemCT()
        {
            // The message always has exactly one item group, since it carries only one attribute.
            return 1;
        }

        /// <summary>
        /// Maps the specified attribute to its class object.
        /// </summary>
        /// <param name="ID">The OSGIP attribute id.</param>
        /// <param name="oData">The attribute value.</param>
        /// <returns>true iff successful.</returns>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bResult = false;
            try
            {
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID) //0xf000 = Transacion ID
                {
                    byte[] byTransactionID = (byte[])oData;
                    object oValue = TransactionID;
                    // The transaction ID is decoded at the size of the uint field, 4 bytes.
                    DeSerialize(ref byTransactionID, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oValue);
                    TransactionID = Convert.ToUInt32(oValue);
                    bResult = true;
                }
                else
                {
                    // Any other attribute ID is accepted and ignored, so unknown IDs never fail
                    // parsing.
                    bResult = true; //No actual data in this Message is mapped, nonetheless return true.
                }
            }
            catch (Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("iDHSP_ReadMIFAREExpress:MapFromAttributs failed: ", ex);
            }

            return bResult;
        }

        /// <summary>
        /// Maps the specified attribute to its class object.
        /// </summary>
        /// <param name="ID">The OSGIP attribute id.</param>
        /// <param name="oData">The attribute value.</param>
        /// <returns>true iff successful.</returns>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bResult = false;
            try
            {
                //NOTE: 1 message class only contains a single attribute
                switch ((eReadMIFAREExpressAttributes)ID)
                {
                    case eReadMIFAREExpressAttributes.OSGIP_READ_MIFARE_EXPRESS_READ_COMMAND:
                        // The constant is sent as a 32-bit unsigned integer on every call,
                        // whatever the index.
                        oData = m_ConstReadMIFAREData;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bResult = true;
                        break;
                    default:
                        bResult = false;
                        break;
                }
            }
            catch (Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("iDHSP_ReadMIFAREExpress:MapToAttributs failed: ", ex);
            }


            return bResult;
        }

       /// <summary>
        /// Emumeration of supported attributes for class id OSGIP_READ_MIFARE_EXPRESS
        /// </summary>
        public enum eReadMIFAREExpressAttributes : int
        {
            ///
            /// Range 0x500 - 0x5FF attributes
            ///
            /// <summary>
            /// ReadMIFAREExpressAttributes start
            /// </summary>
            OSGIP_READ_MIFARE_EXPRESS_READ_COMMAND = 0x500
        }
       
    }
}
