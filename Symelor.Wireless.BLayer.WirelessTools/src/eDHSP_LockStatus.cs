/*
 * Holds the status of one or more locks, each with a serial number, a lock state bitmap, a battery
 * level text and a lock time, and converts it to and from message attributes. When decoding,
 * MapFromAttributs adds a new lock record each time a serial number attribute arrives, and later
 * attributes fill in that record. When encoding, a serial number request for index N selects the
 * Nth stored lock, and the state, time and battery requests that follow read from it. The public
 * properties always act on the lock currently selected in _LockStatusInfo, so the order of calls
 * decides which lock they touch.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Runtime.InteropServices;
using System.Text;

namespace Symelor.Wireless.BLayer.WirelessTools
{

    /// <summary>
    /// A message class that can carry a list of locks, where most message classes carry one item;
    /// GetMessageItemCT reports the list size so each index can be encoded.
    /// </summary>
    [Serializable]
    public class eDHSP_LockStatus : eDHSP
    {
        /// <summary>
        /// The attribute IDs this message understands; ClassAttributeEnumType returns every value,
        /// including OSGIP_TRANSNONE.
        /// </summary>
        public enum LockStatusAttributs
        {
            OSGIP_LOCK_ID_LOCK_SERIALNO = 0x3000, /*Structure*/
            OSGIP_BATTERY_LEVEL = 0x3001,
            OSGIP_LOCK_STATE = 0x3002,
            OSGIP_LOCK_TIME = 0x3003,
            OSGIP_TRANSNONE = 0xFFFF,
        };

        /// <summary>
        /// One lock's record; the same object can be both the current selection and an entry in the
        /// list.
        /// </summary>
        [Serializable]
        public class LockStatusInfo
        {
            /// <summary>
            /// Starts as five zero bytes, but MapFromAttributs replaces it with the received array,
            /// so its length then matches the incoming data.
            /// </summary>
            public byte[] m_LockSerialNumber = new byte[5];
            public Int16 m_LockState; //BITMAP
            /// <summary>
            /// Text decoded from UTF-8 after trailing zero bytes are removed; MapToAttributs sends
            /// "0.0" when it is null or empty.
            /// </summary>
            public string m_BatteryLevel; //Battery Level
            public UInt32 m_LockTime; //Lock time seconds since 2000 UTC

            public LockStatusInfo() { }
        }

        #region public attrs

        /// <summary>
        /// Setting null makes GetMessageItemCT return 1 and MapToAttributs skip list selection,
        /// while a received serial number then throws on Add and the decode returns false.
        /// </summary>
        public List<LockStatusInfo> LockList
        {
            get { return this._LockList; }
            set { this._LockList = value; }
        }

        /// <summary>
        /// The setter stores the array reference itself, so the record shares the caller's array.
        /// </summary>
        public byte[] IdentLockSerialNumber
        {
            get { return this._LockStatusInfo.m_LockSerialNumber; }
            set { this._LockStatusInfo.m_LockSerialNumber = value; }
        }

        public Int16 LockState
        {
            get { return this._LockStatusInfo.m_LockState; }
            set { this._LockStatusInfo.m_LockState = value; }
        }
        public string BatteryLevel
        {
            get { return this._LockStatusInfo.m_BatteryLevel; }
            set { this._LockStatusInfo.m_BatteryLevel = value; }
        }

        public UInt32 LockTime
        {
            get { return this._LockStatusInfo.m_LockTime; }
            set { this._LockStatusInfo.m_LockTime = value; }
        }

        #endregion

        #region internal Attrs
        /// <summary>
        /// The current lock that all public properties read and write; at first it is a standalone
        /// record that is not in the list.
        /// </summary>
        private LockStatusInfo _LockStatusInfo = new LockStatusInfo();
        /// <summary>
        /// Filled by MapFromAttributs, by AddToList, or by whole replacement through LockList.
        /// </summary>
        private List<LockStatusInfo> _LockList = new List<LockStatusInfo>();
        #endregion
        #region functions


        public eDHSP_LockStatus( eMessageClass eMessageID ) : base(eMessageID)
        {
            this.Init();
        }

        /// <summary>
        /// The read-only wrapper still shows entries added later, because it wraps the live list.
        /// </summary>
        public IList<LockStatusInfo> GetLockList()
        {
            return this._LockList.AsReadOnly();
        }

        /// <summary>
        /// Adds a copy of the current lock, so later edits through the properties do not change the
        /// stored entry. The serial bytes are copied into a new five-byte array: a shorter serial
        /// leaves zeros at the end, while a longer one throws, which is logged and returns false
        /// with nothing added.
        /// </summary>
        public bool AddToList()
        {
            try
            {
                LockStatusInfo tempInfo = new LockStatusInfo();
                this._LockStatusInfo.m_LockSerialNumber.CopyTo(tempInfo.m_LockSerialNumber, 0);
                tempInfo.m_LockState = this._LockStatusInfo.m_LockState;
                tempInfo.m_BatteryLevel = this._LockStatusInfo.m_BatteryLevel;
                tempInfo.m_LockTime = this._LockStatusInfo.m_LockTime;
                this._LockList.Add(tempInfo);
                return true;
            }
            catch ( Exception e )
            {
                m_EventLog.LogError("eDHSP_LockStatus:AddToList failed: ", e);
                return false;
            }
        }


        protected override void Init()
        {
            base.Init();
        }


        /// <summary>
        /// The local variable only supplies the enum type; Enum.GetValues returns all five IDs,
        /// sorted by value.
        /// </summary>
        protected override System.Array ClassAttributeEnumType()
        {
            LockStatusAttributs tempEnum = LockStatusAttributs.OSGIP_TRANSNONE;
            return Enum.GetValues(tempEnum.GetType());
        }

        /// <summary>
        /// Returns 0 for an empty list, so a fresh object reports no items.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            if (_LockList != null)
                return _LockList.Count;
            else
                return 1;
        }

        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            bool retResult = true;

            try
            {
                // The transaction ID is checked before the lock attributes because it is not one
                // of this enum's values.
                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    /* transaction ID  */
                    byte[] pData = (byte[])oData;

                    object oTemp;
                    oTemp = TransactionID;

                    // The field's size, here four bytes for a UInt32, and its type are passed so
                    // DeSerialize can read the right amount; the result comes back boxed in oTemp.
                    DeSerialize(ref pData,
                                Marshal.SizeOf(TransactionID),
                                TransactionID.GetType(),
                                ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);

                    retResult = true;
                }
                else if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_OBJPTR == ID)
                {
                    //skip object pointer attribute, already read in cDHSP.MapFromDataAttribs
                }
                else
                {
                    // IDs that match no case fall through the switch without change, and the
                    // method still returns true.
                    LockStatusAttributs iAttr = (LockStatusAttributs)ID;

                    switch (iAttr)
                    {
                        // A serial number starts a new lock. The new record is added to the list
                        // first and then becomes current, so the state, battery and time
                        // attributes that follow update this list entry. Attributes that arrive
                        // before any serial number go into the record that is not in the list.
                        case LockStatusAttributs.OSGIP_LOCK_ID_LOCK_SERIALNO:
                            {
                                this._LockStatusInfo = new LockStatusInfo();

                                this._LockList.Add(this._LockStatusInfo);

                                IdentLockSerialNumber = (byte[])oData;
                            } break;
                        case LockStatusAttributs.OSGIP_LOCK_STATE:
                            {
                                // Read as two bytes, the size of Int16, then converted back to
                                // Int16.
                                byte[] pData = (byte[])oData;

                                object oTemp = LockState;

                                DeSerialize(ref pData,
                                            Marshal.SizeOf(LockState),
                                            LockState.GetType(),
                                            ref oTemp);

                                LockState = Convert.ToInt16(oTemp);

                            } break;
                        case LockStatusAttributs.OSGIP_BATTERY_LEVEL:
                            {
                                byte[] pData_Temp = (byte[])oData;
                                // Scans from the end past zero padding. Example: bytes 33 2E 31 00
                                // 00 give i = 2, then 3 after the increment, so three bytes decode
                                // to "3.1". An array that is all zeros or empty gives an empty
                                // string.
                                int i = pData_Temp.Length - 1;
                                while (i >= 0 && pData_Temp[i] == 0) --i;
                                i=i+1;
                                byte[] pData = new byte[i];

                                for (int j = 0; j < pData.Length; j++)
                                {
                                    pData[j] = pData_Temp[j];
                                }

                                BatteryLevel = System.Text.Encoding.UTF8.GetString(pData);
                            } break;
                        case LockStatusAttributs.OSGIP_LOCK_TIME:
                            {
                                byte[] pData = (byte[])oData;


                                // Only a four-byte value is decoded as a UInt32; any other length
                                // is logged together with the gateway MAC, and the fallback below
                                // is used.
                                if (pData.Length == 4)
                                {
                                    object oTemp = LockTime;

                                    DeSerialize(ref pData,
                                                Marshal.SizeOf(LockTime),
                                                LockTime.GetType(),
                                                ref oTemp);

                                    LockTime = Convert.ToUInt32(oTemp);
                                }
                                else
                                {
                                    m_EventLog.LogWarning("The size of Lock Time is different than what's expected.  Size: " + pData.Length + "\r\n Verify your Hub FW version. Normal error for Hub FW 0.18/0.19\r\nHub MAC: " + BitConverter.ToString(GatewayMAC).Replace("-", ""));

                                    //Don't know what this value should really be, this is likely just a hack to keep things functioning.
                                    LockTime = Convert.ToUInt32(DateTime.Now.TimeOfDay.TotalSeconds);
                                }
                            } break;
                    }
                }
            }
            catch (Exception e)
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_LockStatus:MapFromAttributs failed: ", e);
            }

            return retResult;
        }

        /// <param name="ID">attribute ID</param>
        /// <param name="oData">data</param>
        /// <param name="AType">attribute type</param>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool retResult = true;

            try
            {
                LockStatusAttributs iAttr = (LockStatusAttributs)ID;

                switch (iAttr)
                {
                    case LockStatusAttributs.OSGIP_LOCK_ID_LOCK_SERIALNO:
                        {
                            // A serial request selects the lock at iIndex as current, so the time,
                            // state and battery requests for that index must come after it. An
                            // index beyond the list keeps the previous selection.
                            if ((null != _LockList) && (_LockList.Count > iIndex))
                            {
                                _LockStatusInfo = _LockList[iIndex];
                            }
                            oData = IdentLockSerialNumber;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        } break;
                    case LockStatusAttributs.OSGIP_LOCK_TIME:
                        {
                            oData = LockTime;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        } break;
                    case LockStatusAttributs.OSGIP_LOCK_STATE:
                        {
                            oData = LockState;
                            AType = eAttributeTypes.ZCL_BITMAP16_ATTRIBUTE_TYPE;
                        } break;
                    case LockStatusAttributs.OSGIP_BATTERY_LEVEL:
                        {
                            // This default is written into the current lock record, not just into
                            // the outgoing data.
                            if (String.IsNullOrEmpty(BatteryLevel))
                            {
                                BatteryLevel = "0.0";
                            }

                            // Sent as UTF-8 bytes without a terminating zero.
                            byte[] tempData = System.Text.Encoding.UTF8.GetBytes(BatteryLevel);

                            oData = tempData;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        } break;
                    // Unknown IDs, OSGIP_TRANSNONE included, produce no attribute.
                    default:
                        {
                            retResult = false;
                        } break;
                }
            }
            catch (Exception e)
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_LockStatus:MapToAttributs failed: ", e);
            }

            return retResult;
        }



        /// <summary>
        /// Each overload unpacks the bytes in oDataSrc as a field of MyValue's size and type and
        /// writes the result back through the ref parameter; a non-byte[] source throws
        /// InvalidCastException, which is not caught here.
        /// </summary>
        private void AssignValue(object oDataSrc, ref UInt16 MyValue)
        {
            /* xfer uint16 data in oData to uint16 attribute */
            byte[] pData = (byte[])oDataSrc;

            object oTemp;
            oTemp = MyValue;

            DeSerialize(ref pData,
                        Marshal.SizeOf(MyValue),
                        MyValue.GetType(),
                        ref oTemp);

            MyValue = Convert.ToUInt16(oTemp);

        }

        /// <summary>
        /// Same pattern for a four-byte unsigned value.
        /// </summary>
        private void AssignValue(object oDataSrc, ref UInt32 MyValue)
        {
            /* xfer uint32 data in oData to uint32 attribute */
            byte[] pData = (byte[])oDataSrc;

            object oTemp;
            oTemp = MyValue;

            DeSerialize(ref pData,
                        Marshal.SizeOf(MyValue),
                        MyValue.GetType(),
                        ref oTemp);

            MyValue = Convert.ToUInt32(oTemp);

        }

        /// <summary>
        /// Same pattern for a single byte.
        /// </summary>
        private void AssignValue(object oDataSrc, ref byte MyValue)
        {
            /* xfer byte data in oData to byte attribute */
            byte[] pData = (byte[])oDataSrc;

            object oTemp;
            oTemp = MyValue;

            DeSerialize(ref pData,
                        Marshal.SizeOf(MyValue),
                        MyValue.GetType(),
                        ref oTemp);

            MyValue = Convert.ToByte(oTemp);

        }
        #endregion
    }
}
