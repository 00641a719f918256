/*
 * Represents one Messenger VIP event message as a set of numbered attributes and converts between
 * those attributes and its own fields. Three overrides connect it to the base class:
 * ClassAttributeEnumType supplies the attribute IDs, MapToAttributs hands out the value and wire
 * type for an ID when sending, and MapFromAttributs stores a received payload for an ID when
 * parsing. The use flags decide which attributes MapToAttributs offers, while the properties and
 * helper methods fill the fields before sending and read them after parsing. Event flags build up
 * in a single bitmask, whereas the error code holds one value at a time.
 */
using System;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class XDHSP_MessengerVIPEvent : XDHSP
    {
        /// <summary>
        /// Attribute identifiers carried in the message; both map methods cast the incoming ushort
        /// ID to this enum, so an ID with no case in their switch is skipped when sending and
        /// ignored when parsing.
        /// </summary>
        public enum eZigbeeVIPEventAttributes
        {
            SetVIP_ID					=0x0001,
            KeyString					=0x0002,
            VIPEvents					=0x0003,
            VIPUID				=0x0004,
            ErrorCode					=0xF101,
            TransactionStatus			=0xF100,
            FloorLockdownStatus			=0x3003,
            FloorLockdownMask			=0x0301,
            ExtendedEvents				=0x4000,

        }
        public enum eExtendedEventType
        {
            BatteryDoorOpen            =0,
            BatteryDoorClose           =1,
            MagneticFieldDetected      =2,
            TamperDoorOpen             =3,
            TamperDoorClose            =4
        }
        /// <summary>
        /// Single-bit flags, apart from VIPEventNone, that are OR-ed together into m_VIPEvents;
        /// ExtendedEvents uses bit 0x4000, well above the low flags 1 to 64, so it never overlaps
        /// them.
        /// </summary>
        public enum eVIPEvents
        {
            VIPAccessGranted				=1,
            VIPFirstAccess					=2,
            VIPAccessDenied					=4,
            VIPNotInList					=8,
            VIPListCommandCompleted			=16,
            VIPListCommandNOTCompleted		=32,
            VIPAccessFromKeyCard			=64,
            ExtendedEvents					=0x4000,
            VIPEventNone					=0x0000,
        }

        /// <summary>
        /// Plain codes rather than flags: m_ErrorCode holds exactly one of them, and any other
        /// received value reads back as VIPNoErrors.
        /// </summary>
        public enum eVIPKeyErrors
        {
            VIPListFull						=1,
            VIPNotInList					=2,
            VIPNumberInvalidFormat			=3,
            VIPAlreadyInList				=4,
            VIPKeyNotProvided				=5,
            VIPKeyInvalid					=6,
            BatteryDoorOpen                 =7,
            BatteryDoorClose                =8,
            MagneticFieldDetected           =9,   
            VIPNoErrors						=0x00,
        }

        /// <summary>
        /// Raw error code as set or received; a parsed value outside eVIPKeyErrors is kept here but
        /// is hidden by GetVIPKeyError.
        /// </summary>
        private uint m_ErrorCode;
        private byte[] m_VIP_ID;
        private byte[] m_VIPUID;
        private byte[] m_KeyData;
        /// <summary>
        /// Bitmask of eVIPEvents values, for example 0x41 means VIPAccessGranted together with
        /// VIPAccessFromKeyCard.
        /// </summary>
        private uint m_VIPEvents;
        private uint m_FloorLockdownStatus;
        private byte[] m_FloorLockdownMask;
        private ushort m_ExtendedEvent;

        //these members are used for REPORT ALL
        private bool m_useSetVIP_ID = true;
        /// <summary>
        /// Every flag starts true, so MapToAttributs offers all attributes until a caller clears
        /// the ones to leave out.
        /// </summary>
        private bool m_useKeyString = true;
        private bool m_useVIPEvents = true;
        private bool m_useVIPUID = true;
        private bool m_useErrorCode = true;
        private bool m_useTransactionStatus = true;
        private bool m_useFloorLockdownStatus = true;
        private bool m_useFloorLockdownMask = true;
        private bool m_useExtendedEvents = true;

        public bool useSetVIP_ID
        {
            get { return m_useSetVIP_ID; }
            set { m_useSetVIP_ID = value; }
        }
        public bool useKeyString
        {
            get { return m_useKeyString; }
            set { m_useKeyString = value; }
        }
        public bool useVIPEvents
        {
            get { return m_useVIPEvents; }
            set { m_useVIPEvents = value; }
        }
        public bool useVIPUID
        {
            get { return m_useVIPUID; }
            set { m_useVIPUID = value; }
        }
        public bool useErrorCode
        {
            get { return m_useErrorCode; }
            set { m_useErrorCode = value; }
        }
        public bool useTransactionStatus
        {
            get { return m_useTransactionStatus; }
            set { m_useTransactionStatus = value; }
        }
        public bool useFloorLockdownStatus
        {
            get { return m_useFloorLockdownStatus; }
            set { m_useFloorLockdownStatus = value; }
        }
        public bool useFloorLockdownMask
        {
            get { return m_useFloorLockdownMask; }
            set { m_useFloorLockdownMask = value; }
        }
        public bool useExtendedEvents
        {
            get { return m_useExtendedEvents; }
            set { m_useExtendedEvents = value; }
        }

        /// <summary>
        /// Gives the base class the full list of attribute IDs for this message, in the ascending
        /// numeric order in which Enum.GetValues returns them.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            return Enum.GetValues(typeof(eZigbeeVIPEventAttributes));
        }

        /// <summary>
        /// Held as a byte where 0 means failure and anything else success; it starts at 1, so a
        /// message whose status was never set reports success.
        /// </summary>
        private byte m_VIPTransStatus=1; // true

        /// <summary>
        /// The message class comes from the caller, while the wireless technology is fixed to
        /// Messenger for this type.
        /// </summary>
        public XDHSP_MessengerVIPEvent(eMessageClass eMessageID): base(eMessageID, eWirelessTechnology.Messenger)
        {
            Init();
        }

        protected override void Init()
        {
            base.Init();		
        }

        /// <summary>
        /// Matches the argument against the defined members, so a cast from an arbitrary number
        /// such as (eVIPKeyErrors)99 leaves m_ErrorCode unchanged instead of storing it.
        /// </summary>
        public void SetVIPKeyError(eVIPKeyErrors NewKeyError)
        {
            foreach (eVIPKeyErrors KeyError in Enum.GetValues(typeof(eVIPKeyErrors)))
            {
                if (KeyError == NewKeyError)
                {
                    m_ErrorCode = (uint)NewKeyError;
                    break;
                }
            }

        }
        /// <summary>
        /// Maps the raw code back to a member; a received code without a member, such as 99,
        /// returns VIPNoErrors just like a code of 0.
        /// </summary>
        public eVIPKeyErrors GetVIPKeyError()
        {
            foreach (eVIPKeyErrors KeyError in Enum.GetValues(typeof(eVIPKeyErrors)))
            {
                if (m_ErrorCode == (uint)KeyError)
                {
                    return KeyError;
                }
            }
            return eVIPKeyErrors.VIPNoErrors;
        }

        /// <summary>
        /// Returns a fixed 32-slot array, with set flags packed at the front in ascending enum
        /// order and the remaining slots left as VIPEventNone. For m_VIPEvents = 0x05 the result
        /// starts VIPAccessGranted, VIPAccessDenied, then None. VIPEventNone itself is never
        /// matched because ANDing with 0 is never above 0, and bits that have no enum member are
        /// dropped.
        /// </summary>
        public eVIPEvents[] GetVIPEventList()
        {
            eVIPEvents[] thisVIPEvent = new eVIPEvents[32];
            for (int i = 0; i < 32; i++)
                thisVIPEvent[i] = eVIPEvents.VIPEventNone;
            int i2 = 0;
            foreach (eVIPEvents VIPEvent in Enum.GetValues(typeof(eVIPEvents)))
            {
                if ((m_VIPEvents & (uint)VIPEvent) > 0)
                {
                    thisVIPEvent[i2] = VIPEvent;
                    i2++;
                }
            }
            return thisVIPEvent;

        }
        /// <summary>
        /// VIPEventNone clears the whole mask rather than adding anything; for any other value,
        /// only a defined member is OR-ed in. Adding VIPAccessGranted and then VIPAccessDenied
        /// gives 0x05, and adding the same event twice leaves the mask unchanged.
        /// </summary>
        public void AddVIPEvent(eVIPEvents NewVIPEvent)
        {
            if (NewVIPEvent == eVIPEvents.VIPEventNone)
            {
                m_VIPEvents = 0x00;
                return;
            }
            foreach (eVIPEvents VIPEvent in Enum.GetValues(typeof(eVIPEvents)))
            {
                if (VIPEvent == NewVIPEvent)
                {
                    m_VIPEvents |= (uint)NewVIPEvent;
                    break;
                }
            }
        }

        /// <summary>
        /// The setter silently ignores null or anything shorter than 13 bytes, keeping the previous
        /// value, and it stores a copy so later changes to the caller's array do not reach the
        /// message; the getter returns the stored array itself.
        /// </summary>
        public byte[] VIP_ID
        {
            get { return m_VIP_ID; }
            set
            {
                if ((value != null) && (value.Length >= 13))
                {
                    m_VIP_ID = new byte[value.Length];
                    value.CopyTo(m_VIP_ID, 0);
                }
            }
        }

        /// <summary>
        /// Same pattern as VIP_ID, but with a minimum length of 7 bytes.
        /// </summary>
        public byte[] VIPUID
        {
            set
            {
                if ((value != null) && (value.Length >= 7))
                {
                    m_VIPUID = new byte[value.Length];
                    value.CopyTo(m_VIPUID, 0);
                }
            }
            get { return m_VIPUID; }
        }
        /// <summary>
        /// Only an array of exactly 24 bytes is accepted and copied; any other length leaves the
        /// previous key in place.
        /// </summary>
        public byte[] KeyData
        {
            set
            {
                if ((value != null) && (value.Length == 24))
                {
                    m_KeyData = new byte[value.Length];
                    value.CopyTo(m_KeyData, 0);
                }
            }
            get { return m_KeyData; }
        }

        /// <summary>
        /// Any nonzero status counts as success, so a received value of 2 also returns true.
        /// </summary>
        public bool IsTransactionSuccessfull()
        {
            if (m_VIPTransStatus == (byte)0)
                return false;
            return true;
        }

        public void SetVIPTransactionStatus(bool bSuccess)
        {
            if (bSuccess == true)
                m_VIPTransStatus = 1;
            else
                m_VIPTransStatus = 0;
        }

        public uint VIPEvents
        {
            get { return m_VIPEvents; }
            set { m_VIPEvents = value; }
        }

        public uint FloorLockDownStatus
        {
            get { return m_FloorLockdownStatus; }
            set { m_FloorLockdownStatus = value; }
        }
        /// <summary>
        /// Only an array of exactly 42 bytes is accepted and copied; any other length is ignored.
        /// </summary>
        public byte[] FloorLockDownMask
        {
            get { return m_FloorLockdownMask; }
            set
            {
                if ((value != null) && (value.Length == 42))
                {
                    m_FloorLockdownMask = new byte[value.Length];
                    value.CopyTo(m_FloorLockdownMask, 0);
                }
            }
        }
        public ushort ExtendedEvent
        {
            get { return m_ExtendedEvent; }
            set { m_ExtendedEvent = value; }
        }
        protected override int GetMessageItemCT()
        {
            return 1;
        }
        /// <summary>
        /// Decodes one received attribute into the matching field. Numeric attributes go through
        /// the base DeSerialize, sized by Marshal.SizeOf of the target field, while octet-string
        /// attributes are copied at whatever length they arrive, without the length checks the
        /// property setters apply. The result is true unless an exception is thrown.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bHaveData = true;
            try
            {
                // The transaction ID is tested before the switch and decoded into TransactionID
                // using that property's own size and type; the switch then still runs on the same
                // ID.
                if ((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID)
                {
                    byte[] bData = (byte[])oData;
                    object objValue = TransactionID;
                    DeSerialize(ref bData, System.Runtime.InteropServices.Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref objValue);
                    TransactionID = Convert.ToUInt32(objValue);
                    bHaveData = true;
                }
                eZigbeeVIPEventAttributes eZVIP = (eZigbeeVIPEventAttributes)ID;
                switch (eZVIP)
                {

                    case eZigbeeVIPEventAttributes.TransactionStatus:
                        {
                            byte[] bData = (byte[])oData;
                            // objValue carries the field's current value so DeSerialize knows the
                            // target type; the decoded value comes back boxed and is converted to
                            // a byte.
                            object objValue = m_VIPTransStatus;
                            DeSerialize(ref bData, System.Runtime.InteropServices.Marshal.SizeOf(m_VIPTransStatus), m_VIPTransStatus.GetType(), ref objValue);
                            m_VIPTransStatus = Convert.ToByte(objValue);
                            bHaveData = true;
                        }
                        break;
                    case eZigbeeVIPEventAttributes.SetVIP_ID:
                        {
                            byte[] bData = (byte[])oData;
                            // A fresh array is allocated so the field does not share storage with
                            // the caller's payload buffer.
                            m_VIP_ID = new byte[bData.Length];
                            bData.CopyTo(m_VIP_ID, 0);
                            bHaveData = true;
                        }
                        break;

                    case eZigbeeVIPEventAttributes.VIPUID:
                        {
                            byte[] bData = (byte[])oData;
                            m_VIPUID = new byte[bData.Length];
                            bData.CopyTo(m_VIPUID, 0);
                            bHaveData = true;
                        }
                        break;

                    case eZigbeeVIPEventAttributes.KeyString:
                        {
                            byte[] bData = (byte[])oData;
                            m_KeyData = new byte[bData.Length];
                            bData.CopyTo(m_KeyData, 0);
                            bHaveData = true;
                        }
                        break;
                    case eZigbeeVIPEventAttributes.VIPEvents:
                        {
                            byte[] bData = (byte[])oData;
                            object objValue = m_VIPEvents;
                            DeSerialize(ref bData, System.Runtime.InteropServices.Marshal.SizeOf(m_VIPEvents), m_VIPEvents.GetType(), ref objValue);
                            m_VIPEvents = Convert.ToUInt32(objValue);
                            bHaveData = true;
                        }
                        break;
                    case eZigbeeVIPEventAttributes.ErrorCode:
                        {
                            byte[] bData = (byte[])oData;
                            object objValue = m_ErrorCode;
                            DeSerialize(ref bData, System.Runtime.InteropServices.Marshal.SizeOf(m_ErrorCode), m_ErrorCode.GetType(), ref objValue);
                            m_ErrorCode = Convert.ToUInt32(objValue);
                            bHaveData = true;
                        }
                        break;
                    case eZigbeeVIPEventAttributes.FloorLockdownStatus:
                        {
                            byte[] bData = (byte[])oData;
                            object objValue = m_FloorLockdownStatus;
                            DeSerialize(ref bData, System.Runtime.InteropServices.Marshal.SizeOf(m_FloorLockdownStatus), m_ErrorCode.GetType(), ref objValue);
                            m_FloorLockdownStatus = Convert.ToUInt32(objValue);
                            bHaveData = true;
                        }
                        break;
                    case eZigbeeVIPEventAttributes.FloorLockdownMask:
                        {
                            byte[] bData = (byte[])oData;
                            m_FloorLockdownMask = new byte[bData.Length];
                            bData.CopyTo(m_FloorLockdownMask, 0);
                            bHaveData = true;
                        }
                        break;
                    case eZigbeeVIPEventAttributes.ExtendedEvents:
                        {
                            byte[] bData = (byte[])oData;
                            ushort ExtEvent=0;
                            object objValue = ExtEvent;
                            DeSerialize(ref bData, System.Runtime.InteropServices.Marshal.SizeOf(ExtEvent), ExtEvent.GetType(), ref objValue);
                            m_ExtendedEvent = Convert.ToUInt16(objValue);
                            // Receiving an extended event overwrites the whole bitmask with
                            // 0x4000, so a mask of 0x05 parsed earlier becomes 0x4000 and
                            // GetVIPEventList then yields ExtendedEvents alone.
                            m_VIPEvents = (uint)eVIPEvents.ExtendedEvents;
                            bHaveData = true;
                        }
                        break;

                    // Unknown IDs leave bHaveData true, so they are accepted without being stored.
                    default:
                        break;
                }
            }
            catch (Exception eX)
            {
                // Reached, for example, when oData is not a byte array and the cast throws; fields
                // assigned before the failure keep their new values, and the method reports false.
                bHaveData = false;
                (XDHSP.m_EventLog).LogError("XDHSP_MessengerVIPEvent:MapFromAttributs failed: ", eX);
            }
            return bHaveData;
        }
        /// <summary>
        /// Supplies the value and wire type for one attribute ID when the message is built.
        /// Returning false tells the caller there is nothing to send for this ID, either because
        /// the matching use flag is cleared or because the ID is unknown. The array fields are
        /// handed out by reference and are null if they were never set or parsed.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bHaveData = true;
            try
            {
                eZigbeeVIPEventAttributes eZVIP = (eZigbeeVIPEventAttributes)ID;
                switch (eZVIP)
                {
                    case eZigbeeVIPEventAttributes.TransactionStatus:
                        if (useTransactionStatus)
                        {
                            oData = m_VIPTransStatus;
                            // The transaction status goes out as an 8-bit enum, matching the byte
                            // it is stored in.
                            AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;
                    case eZigbeeVIPEventAttributes.ErrorCode:
                        if (useErrorCode)
                        {
                            oData = m_ErrorCode;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;
                    case eZigbeeVIPEventAttributes.SetVIP_ID:
                        if (useSetVIP_ID)
                        {
                            oData = m_VIP_ID;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;

                    case eZigbeeVIPEventAttributes.VIPUID:
                        if (useVIPUID)
                        {
                            oData = m_VIPUID;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;

                    case eZigbeeVIPEventAttributes.KeyString:
                        if (useKeyString)
                        {
                            oData = m_KeyData;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;
                    case eZigbeeVIPEventAttributes.VIPEvents:
                        if (useVIPEvents)
                        {
                            oData = m_VIPEvents;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;
                    case eZigbeeVIPEventAttributes.FloorLockdownStatus:
                        if (useFloorLockdownStatus)
                        {
                            oData = m_FloorLockdownStatus;
                            // Although the floor lockdown status is held as a uint like the error
                            // code, it is sent as generic 32-bit data rather than as an unsigned
                            // integer.
                            AType = eAttributeTypes.ZCL_DATA32_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;
                    case eZigbeeVIPEventAttributes.FloorLockdownMask:
                        if (useFloorLockdownMask)
                        {
                            oData = m_FloorLockdownMask;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;
                    case eZigbeeVIPEventAttributes.ExtendedEvents:
                        if (useExtendedEvents)
                        {
                            oData = m_ExtendedEvent;
                            // The extended event is sent as a 16-bit unsigned value, matching the
                            // ushort field.
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        else
                            bHaveData = false;
                        break;
                    default:
                        // An ID outside this message's attributes yields no data rather than an
                        // error.
                        bHaveData = false;
                        break;

                }
            }
            catch (Exception eX)
            {
                // Any exception while reading fields turns into a false result after it is logged,
                // so the attribute is treated as absent.
                bHaveData = false;
                (XDHSP.m_EventLog).LogError("eZigbeeVIPEventAttributes:MapToAttributs failed: ", eX);
            }
            return bHaveData;
        }
    }

} // namespace
