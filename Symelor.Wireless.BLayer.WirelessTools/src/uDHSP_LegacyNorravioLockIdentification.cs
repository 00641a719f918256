/*
 * Decodes and encodes a lock identification message built from attribute records. Deserialize
 * walks a received buffer as records of attribute ID, type byte and value. It checks an embedded
 * CRC32 record against the bytes before it, and passes every other record to MapFromAttributs,
 * which fills the typed properties. MapToAttributs runs the other way, returning one property as a
 * boxed value with its ZCL attribute type. The DataMember properties also form the JSON surface,
 * while CopyToBase and JsonDeserialization move values between uDHSP-derived types by reflection
 * or JSON.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// The DataContract name fixes the JSON root contract name independently of any later rename of
    /// the class.
    /// </summary>
    [Serializable]
    [DataContract(Name = "uDHSP_LegacyNorravioLockIdentification")]
    public class uDHSP_LegacyNorravioLockIdentification : uDHSP
    {
        #region enum
        /// <summary>
        /// Attribute IDs carried in the message; MapFromAttributs casts each incoming 16-bit record
        /// ID to this enum and switches on it.
        /// </summary>
        public enum eLegacyNorravioLockIdentificationAttributes
        {
            NORRAVIO_LOCK_ID_DEVICE_TYPE = 0,
            NORRAVIO_LOCK_ID_POLL_PERIOD = 1,
            NORRAVIO_LOCK_ID_PRODUCT_STR = 2,
            NORRAVIO_LOCK_ID_LOCK_FW_VER = 3,
            NORRAVIO_LOCK_ID_LOCK_BOOT_VER = 4,
            NORRAVIO_LOCK_ID_RF_FW_VER = 5,
            NORRAVIO_LOCK_ID_RF_BOOT_VER = 6,
            NORRAVIO_LOCK_ID_EMBER_VER = 7,
            NORRAVIO_LOCK_ID_QUANTUM_VER = 8,
            NORRAVIO_LOCK_ID_RSSI = 9,

            /// <summary>
            /// The ID jumps from 9 to 11 and then to 60. Neither mapping switch has a case for 11
            /// or 60: MapFromAttributs ignores those records and MapToAttributs returns false for
            /// them.
            /// </summary>
            NORRAVIO_LOCK_ID_DW1 = 11,
            NORRAVIO_LOCK_ID_DW2 = 60,
        }
        #endregion

        #region Member Variables
        private byte m_DeviceType = 0;
        private UInt16 m_PollPeriod = 0;
        private String m_ProductString = String.Empty;
        /// <summary>
        /// LockFwVersion, LockBootVersion and QuantumVersion start as null, unlike ProductString,
        /// until a record or setter fills them.
        /// </summary>
        private String m_LockFwVersion;
        private String m_LockBootVersion;
        private UInt16 m_RfVersion = 0;
        private UInt16 m_RfBootVersion = 0;
        private UInt16 m_EmberStackVersion = 0;
        private String m_QuantumVersion;
        /// <summary>
        /// Signed so the INT8S RSSI value keeps its sign through Convert.ToSByte in
        /// MapFromAttributs.
        /// </summary>
        private sbyte m_LockRssi = 0;
        /// <summary>
        /// m_Dw1 and m_Dw2 have no property or DataMember, so neither mapping nor JSON touches
        /// them.
        /// </summary>
        private UInt16 m_Dw1 = 0;
        private byte m_Dw2 = 0;
        #endregion Member Variables

        #region public variables

        /// <summary>
        /// Reports the attribute enum to the base class. The local only supplies the enum type;
        /// GetValues returns every member, including DW1 and DW2.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eLegacyNorravioLockIdentificationAttributes eACA = eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_POLL_PERIOD;
            return Enum.GetValues(eACA.GetType());
        }

        /// <summary>
        /// With EmitDefaultValue false, a zero numeric value or a null string is left out of the
        /// JSON rather than written.
        /// </summary>
        [DataMember(Name = "NorravioIdyDeviceType", EmitDefaultValue = false)]
        public byte NorravioIdyDeviceType
        {
            get { return m_DeviceType; }
            set { m_DeviceType = value; }
        }
         
        [DataMember(Name = "PollPeriod", EmitDefaultValue = false)]
        public UInt16 PollPeriod
        {
            get { return m_PollPeriod; }
            set {m_PollPeriod = value; }
        }

        [DataMember(Name = "ProductString", EmitDefaultValue = false)]
        public String ProductString
        {
            get { return m_ProductString; }
            set { m_ProductString = value; }
        }

        [DataMember(Name = "LockFwVersion", EmitDefaultValue = false)]
        public String LockFwVersion
        {
            get { return m_LockFwVersion; }
            set { m_LockFwVersion = value; }
        }

        [DataMember(Name = "LockBootVersion", EmitDefaultValue = false)]
        public String LockBootVersion
        {
            get { return m_LockBootVersion; }
            set { m_LockBootVersion = value; }
        }

        /// <summary>
        /// The JSON key is "RfVersion" even though the property is RfFwVersion, so JSON consumers
        /// must use the DataMember name.
        /// </summary>
        [DataMember(Name = "RfVersion", EmitDefaultValue = false)]
        public UInt16 RfFwVersion
        {
            get { return m_RfVersion; }
            set { m_RfVersion = value; }
        }

        [DataMember(Name = "RfBootVersion", EmitDefaultValue = false)]
        public UInt16 RfBootVersion
        {
            get { return m_RfBootVersion; }
            set { m_RfBootVersion = value; }
        }

        [DataMember(Name = "EmberStackVersion", EmitDefaultValue = false)]
        public UInt16 EmberStackVersion
        {
            get { return m_EmberStackVersion; }
            set { m_EmberStackVersion = value; }
        }

        [DataMember(Name = "QuantumVersion", EmitDefaultValue = false)]
        public String QuantumVersion
        {
            get { return m_QuantumVersion; }
            set { m_QuantumVersion = value; }
        }

        [DataMember(Name = "LockRssi", EmitDefaultValue = false)]
        public sbyte LockRssi
        {
            get { return m_LockRssi; }
            set { m_LockRssi = value; }
        }
        #endregion

        /// <summary>
        /// Passes the message class and wireless technology to the base constructor, then calls
        /// Init with the technology.
        /// </summary>
        public uDHSP_LegacyNorravioLockIdentification(eMultiSegmentMessageClass eMessageID, eWirelessTechnology eWTech)
            : base(eMessageID, eWTech) {
            Init(eWTech);
        }

        /// <summary>
        /// Adds nothing beyond forwarding to base.Init.
        /// </summary>
        protected override void Init(eWirelessTechnology eWTech)
        {
            base.Init(eWTech);
        }

        #region public functions
        /// <summary>
        /// Deserialize the incoming data
        /// </summary>
        /// <param name="RecvBuf"></param>
        /// <returns>bool</returns>
        public bool Deserialize(byte[] RecvBuf)
        {
            // Stays true unless a framing check returns false early. Any thrown exception leaves
            // through the outer catch instead.
            bool bRetVal = true;
            try
            {

                int iIndex = 0;
                UInt16 ArrayIndex = 0;
                // Records the start offset of the current record. When the CRC record is reached,
                // this is the length of the prefix the checksum covers.
                int iMessageSize = iIndex;

                //Crack the attribute ids from the buffer
                byte[] wBuf = new byte[2];
                byte bType = 0;
                UInt16 wAttr = 0;
                // Each record needs at least 3 bytes: 2 for the attribute ID and 1 for the type.
                // Fewer trailing bytes end the loop silently.
                while (iIndex + 3 <= RecvBuf.Length)
                {
                    //assume there is no Item Value for status returns, this will get set if its found
                    bool bZeroSizeOK = false;

                    // Saved before the header is consumed, so for a CRC record it excludes the CRC
                    // record's own header and value.
                    iMessageSize = iIndex;
                    wBuf[0] = RecvBuf[iIndex];
                    wBuf[1] = RecvBuf[iIndex + 1];
                    bType = RecvBuf[iIndex + 2]; //attribute Type
                    iIndex += 3;

                    // The two ID bytes are converted into a UInt16 by the base DeSerialize helper,
                    // which takes and returns the value boxed.
                    object oTmp = wAttr;
                    DeSerialize(ref wBuf, wBuf.Length, wAttr.GetType(), ref oTmp);
                    wAttr = Convert.ToUInt16(oTmp);

                    object oData = null;
                    // A non-negative result is a fixed value length for that type. The negative
                    // codes -1, -2 and -3 say the length is instead read from 1, 4 or 2 bytes
                    // after the type byte.
                    int iItemLength = ZigbeeAttribute.GetAttributeLength((eAttributeTypes)bType);
                    if (iItemLength < 0)
                    {
                        // One length byte follows, giving 0 to 255. A zero length marks a record
                        // with no value bytes, which the later null-data check allows.
                        if (iItemLength == -1)
                        {
                            //length is variable in length
                            iItemLength = Convert.ToInt16(RecvBuf[iIndex]);
                            iIndex++;
                            if (iItemLength == 0)
                                bZeroSizeOK = true; //no item value, that is okay
                        }
                        else if (iItemLength == -2)
                        {
                            //length of the item is in the 4 bytes that follow the attribute type
                            // this fits the spec for ZigBee items lengths
                            if (iIndex + 4 <= RecvBuf.Length)
                            {
                                // Copies the 4 length bytes so the base DeSerialize can decode
                                // them as a UInt32.
                                byte[] wTmpIL = new byte[4];
                                wTmpIL[0] = RecvBuf[iIndex];
                                wTmpIL[1] = RecvBuf[iIndex + 1];
                                wTmpIL[2] = RecvBuf[iIndex + 2];
                                wTmpIL[3] = RecvBuf[iIndex + 3];

                                UInt32 wtempIL32 = 0;
                                object oTmpIL = wtempIL32;
                                DeSerialize(ref wTmpIL, wTmpIL.Length, wtempIL32.GetType(), ref oTmpIL);
                                wtempIL32 = Convert.ToUInt32(oTmpIL);
                                // Convert.ToInt32 throws OverflowException above Int32.MaxValue,
                                // which the outer catch wraps.
                                iItemLength = Convert.ToInt32(wtempIL32);

                                iIndex += 4;
                            }
                            else
                                return false;
                        }
                        else if (iItemLength == -3)
                        {
                            //length of the item is in the 2 bytes that follow the attribute type
                            // this fits the spec for ZigBee items lengths
                            if (iIndex + 4 <= RecvBuf.Length)
                            {
                                // Only 2 length bytes are taken here, decoded through the UInt32
                                // path, and then narrowed to UInt16.
                                byte[] wTmpIL = new byte[2];
                                wTmpIL[0] = RecvBuf[iIndex];
                                wTmpIL[1] = RecvBuf[iIndex + 1];

                                UInt32 wtempIL32 = 0;
                                object oTmpIL = wtempIL32;
                                DeSerialize(ref wTmpIL, wTmpIL.Length, wtempIL32.GetType(), ref oTmpIL);
                                wtempIL32 = Convert.ToUInt16(oTmpIL);
                                iItemLength = Convert.ToInt32(wtempIL32);

                                // Steps past just the 2 length bytes, so the value starts right
                                // after them.
                                iIndex += 2;
                            }
                            else
                                return false;

                        }
                    }

                    // A zero length leaves oData null. The else branch below then decides whether
                    // that is acceptable.
                    if (iItemLength > 0)
                    {
                        // Rejects a declared length that runs past the buffer end. For example, 5
                        // bytes left with a length of 8 returns false rather than reading out of
                        // range.
                        if (iItemLength > RecvBuf.Length - iIndex)
                            return false;

                        //then get the data bytes
                        byte[] Buf = new byte[iItemLength];
                        // Copies the value bytes and advances iIndex to the next record header.
                        for (int i = 0; i < iItemLength; i++)
                        {
                            if (iIndex < RecvBuf.Length)
                            {
                                Buf[i] = RecvBuf[iIndex];
                                iIndex++;
                            }
                            else
                                return false;
                        }

                        oData = Buf;
                    }

                    // Counts each parsed record, including skipped zero-length ones, before it is
                    // passed on as the index argument.
                    ArrayIndex++;
                    // The CRC32 record is checked here rather than mapped. It compares the
                    // received CRC against a CRC computed over every byte before this record's
                    // header.
                    if ((ushort)eGlobalAttributes.ESGIP_CRC32 == wAttr)
                    {
                        UInt32 CRC = 0;
                        try
                        {
                            // A byte[] value is not IConvertible, so this throws
                            // InvalidCastException and falls to BitConverter. A null oData
                            // converts to 0.
                            CRC = Convert.ToUInt32(oData);
                        }
                        catch (InvalidCastException)
                        {
                            try
                            {
                                // Reads the first 4 value bytes in the machine's byte order. A
                                // value shorter than 4 bytes throws, and that exception is
                                // rethrown.
                                CRC = BitConverter.ToUInt32((byte[])oData, 0);
                            }
                            catch (System.Exception e)
                            {
                                bRetVal = false;
                                throw new Exception("uDHSP_LegacyNorravioLockIdentification:Deserialize BitConverter failed to convert oData to UInt32: " + e.ToString());
                            }
                        }
                        catch (System.Exception e)
                        {
                            bRetVal = false;
                            throw new Exception("uDHSP_LegacyNorravioLockIdentification:Deserialize failed to convert oData to UInt32: " + e.ToString());
                        }


                        // CRC
                        byte[] CrcBuf = new byte[iMessageSize];
                        // Copies bytes 0 to iMessageSize-1. For example, a CRC record starting at
                        // offset 40 checksums bytes 0 to 39.
                        for (int i = 0; i < iMessageSize; i++)
                        {
                            CrcBuf[i] = RecvBuf[i];
                        }

                        // Computed with seed 0 over the copied prefix; CrcBuf is passed by ref as
                        // the helper requires.
                        UInt32 wTemp = CRCFirmware32.computeCRC32(0, ref CrcBuf);


                        // A mismatch throws, and the outer catch wraps it, so callers get an
                        // exception rather than a false return.
                        if (wTemp != CRC)
                        {
                            throw new Exception("uDHSP_LegacyNorravioLockIdentification:CRC32 does not match : Calculated =" + wTemp.ToString() + " Received=" + CRC.ToString());
                        }
                    }
                    else
                    {
                        // A typed record with no value is skipped only when it carried an explicit
                        // zero length; otherwise the whole buffer is rejected. Type 0 records go
                        // to the mapper even with null data.
                        if (bType != 0 && oData == null)
                        {
                            if (bZeroSizeOK == false)
                                return false;
                            else
                                continue;
                        }
                        // The mapper casts oData to byte[] and decodes it by the attribute's own
                        // type, not by bType.
                        MapFromAttributs(wAttr, oData, ArrayIndex);
                    }
                }

                // After the last record, the mapper is called once more with ID 0xF0FF, null data
                // and the final record count. No enum case in this class equals 0xF0FF.
                MapFromAttributs(0xF0FF, null, ArrayIndex);
            }
            catch (Exception e)
            {
                // Every failure inside the try, including a CRC mismatch and mapper errors, leaves
                // as a wrapped Exception with the original as InnerException.
                throw new Exception("uDHSP_LegacyNorravioLockIdentification:Deserialize failed:", e);
            }
            return bRetVal;
        }

        /// <summary>
        /// Copies values by reflection: for each public property of OtherBase's runtime type, the
        /// value is set on this object when a writable property of the same name exists here.
        /// </summary>
        public void CopyToBase(uDHSP OtherBase)
        {
            // OtherBase's runtime type is used, not the declared uDHSP, so properties of its
            // subclass are included too.
            foreach (PropertyInfo pi in OtherBase.GetType().GetProperties())
            {
                PropertyInfo Other = this.GetType().GetProperty(pi.Name);
                // Properties missing here are skipped. A same-named property with an incompatible
                // type makes SetValue throw ArgumentException.
                if (this.GetType().GetProperty(pi.Name) != null)
                {
                    if (this.GetType().GetProperty(pi.Name).CanWrite == true)
                    {
                        // Reads through the source object's own PropertyInfo and writes through
                        // this type's PropertyInfo, so the two declarations can come from
                        // different classes.
                        Other.SetValue(this, pi.GetValue(OtherBase, null), null);
                    }
                }
            }
        }

        /// <summary>
        /// Writes this object as JSON using its DataContract and DataMember attributes.
        /// </summary>
        public string JsonSerialization()
        {
            string _json = string.Empty;
            try
            {
                using (var stream = new MemoryStream())
                {
                    // Built for the runtime type, so a subclass instance is serialized with its
                    // own contract.
                    DataContractJsonSerializer js = new DataContractJsonSerializer(this.GetType());
                    js.WriteObject(stream, this);
                    // The serializer's bytes are turned into a string with Encoding.Default.
                    _json = Encoding.Default.GetString(stream.ToArray());
                }
            }
            catch (Exception e)
            {
                throw new Exception("uDHSP_LegacyNorravioLockIdentification:JsonSerialization failed: ", e);
            }
            return _json;
        }

        /// <summary>
        /// Static helper that parses JSON into a uDHSP_LockIdentification, not into this class. The
        /// result uses that type's contract.
        /// </summary>
        public static uDHSP_LockIdentification JsonDeserialization(String jsonString)
        {
            uDHSP_LockIdentification jsonObjRet = null;
            try
            {
                // The byte buffer is sized by the string's character count, and the string is
                // encoded with Encoding.Default into it. A null jsonString throws here and is
                // wrapped.
                byte[] tmp = new byte[jsonString.Length];
                Encoding.Default.GetBytes(jsonString, 0, jsonString.Length, tmp, 0);
                using (MemoryStream stream = new MemoryStream(tmp))
                {
                    // Any parse or contract error from ReadObject surfaces through the catch as a
                    // wrapped Exception.
                    DataContractJsonSerializer deserializer = new DataContractJsonSerializer(typeof(uDHSP_LockIdentification));
                    jsonObjRet = (uDHSP_LockIdentification)deserializer.ReadObject(stream);
                }
            }
            catch (Exception e)
            {
                throw new Exception("uDHSP_LegacyNorravioLockIdentification:JsonDeserialization failed: ", e);
            }

            return jsonObjRet;
        }

        /// <summary>
        /// Get the number of attributs that make up this class
        /// </summary>
        /// <returns>int</returns>
        protected override int GetMessageItemCT()
        {
            // Returns 1 regardless of how many attributes the enum defines.
            return 1;
        }

        /// <summary>
        /// Packs the attribute values from their respective structures
        /// </summary>
        /// <param name="ID"></param>
        /// <param name="oData">contains the attribute's value</param>
        /// <param name="iIndex"></param>
        /// <returns>bool</returns>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            // Returns true for handled and unrecognized IDs alike. Errors are thrown, not returned
            // as false.
            bool bRetVal = true;
            try
            {
                // The global transaction-ID attribute is checked before the enum cast, because its
                // value is not one of this class's enum IDs.
                if ((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID)
                {
                    byte[] Buf = (byte[])oData;

                    object oTID = TransactionID;
                    // Decodes Marshal.SizeOf(uint), which is 4 bytes, from the record value into
                    // TransactionID.
                    DeSerialize(ref Buf, Marshal.SizeOf(typeof(uint)), TransactionID.GetType(), ref oTID);
                    TransactionID = Convert.ToUInt32(oTID);

                    bRetVal = true;
                }
                else
                {
                    // Any 16-bit ID casts to the enum. IDs with no matching case, such as 11, 60
                    // or 0xF0FF, fall through the switch with no effect.
                    eLegacyNorravioLockIdentificationAttributes eCSAttribute = (eLegacyNorravioLockIdentificationAttributes)ID;

                    switch (eCSAttribute)
                    {
                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_DEVICE_TYPE:
                            {
                                byte[] Buf = (byte[])oData;
                                object oTempVal_DEVICE_TYPE = NorravioIdyDeviceType;
                                // Decodes 1 byte, the size of byte, into the device type.
                                DeSerialize(ref Buf, Marshal.SizeOf(typeof(byte)), NorravioIdyDeviceType.GetType(), ref oTempVal_DEVICE_TYPE);
                                NorravioIdyDeviceType = Convert.ToByte(oTempVal_DEVICE_TYPE);
                            }
                            break;
                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_POLL_PERIOD:
                            {
                                byte[] Buf = (byte[])oData;
                                object oTempVal_POLL_PERIOD = PollPeriod;
                                // Decodes 2 bytes, the size of UInt16, into the poll period.
                                DeSerialize(ref Buf, Marshal.SizeOf(typeof(UInt16)), PollPeriod.GetType(), ref oTempVal_POLL_PERIOD);
                                PollPeriod = Convert.ToUInt16(oTempVal_POLL_PERIOD);
                            }
                            break;

                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_PRODUCT_STR:
                            {
                                byte[] Buf = (byte[])oData;

                                // Strips trailing zero padding before decoding. For bytes
                                // 'A','B',0,0, iCnt steps from 3 to 1, then becomes 2, so "AB" is
                                // kept. An all-zero value gives an empty string. A null oData
                                // throws here.
                                int iCnt = Buf.Length-1;
                                for (; iCnt >= 0 && Buf[iCnt] == 0; iCnt--) ;
                                iCnt++;

                                byte[] strBuf = new byte[iCnt];
                                for (int i=0; i < strBuf.Length; i++)
                                    strBuf[i] = Buf[i];
                                           
                            
                                // Zero bytes before the last non-zero byte are kept and decoded as
                                // U+0000 characters.
                                ProductString = Encoding.UTF8.GetString(strBuf);
                            }
                            break;

                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_LOCK_FW_VER:
                            {
                                // Same trailing-zero trim and UTF-8 decode as the product string.
                                byte[] Buf = (byte[])oData;
                                int iCnt = Buf.Length-1;
                                for (; iCnt >= 0 && Buf[iCnt] == 0; iCnt--) ;
                                iCnt++;

                                byte[] strBuf = new byte[iCnt];
                                for (int i=0; i < strBuf.Length; i++)
                                    strBuf[i] = Buf[i];


                                LockFwVersion = Encoding.UTF8.GetString(strBuf);
                            }
                            break;

                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_LOCK_BOOT_VER:
                            {
                                byte[] Buf = (byte[])oData;
                                int iCnt = Buf.Length - 1;
                                for (; iCnt >= 0 && Buf[iCnt] == 0; iCnt--) ;
                                iCnt++;

                                byte[] strBuf = new byte[iCnt];
                                for (int i = 0; i < strBuf.Length; i++)
                                    strBuf[i] = Buf[i];

                                // Same trim-then-decode steps; only the target property differs.
                                LockBootVersion = Encoding.UTF8.GetString(strBuf);
                            }
                            break;

                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_RF_FW_VER:
                            {
                                byte[] Buf = (byte[])oData;
                                object oTempVal_RF_VER = RfFwVersion;
                                // The RF firmware, RF boot and Ember stack versions each decode 2
                                // bytes as UInt16.
                                DeSerialize(ref Buf, Marshal.SizeOf(typeof(UInt16)), RfFwVersion.GetType(), ref oTempVal_RF_VER);
                                RfFwVersion = Convert.ToUInt16(oTempVal_RF_VER);
                            }
                            break;
                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_RF_BOOT_VER:
                            {
                                byte[] Buf = (byte[])oData;
                                object oTempVal_RF_BOOT_VER = RfBootVersion;
                                DeSerialize(ref Buf, Marshal.SizeOf(typeof(UInt16)), RfBootVersion.GetType(), ref oTempVal_RF_BOOT_VER);
                                RfBootVersion = Convert.ToUInt16(oTempVal_RF_BOOT_VER);
                            }
                            break;
                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_EMBER_VER:
                            {
                                byte[] Buf = (byte[])oData;
                                object oTempVal_EMBER_VERSION = EmberStackVersion;
                                DeSerialize(ref Buf, Marshal.SizeOf(typeof(UInt16)), EmberStackVersion.GetType(), ref oTempVal_EMBER_VERSION);
                                EmberStackVersion = Convert.ToUInt16(oTempVal_EMBER_VERSION);
                            }
                            break;
                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_QUANTUM_VER:
                            {
                                byte[] Buf = (byte[])oData;

                                int iCnt = Buf.Length - 1;
                                for (; iCnt >= 0 && Buf[iCnt] == 0; iCnt--) ;
                                iCnt++;

                                byte[] strBuf = new byte[iCnt];
                                for (int i = 0; i < strBuf.Length; i++)
                                    strBuf[i] = Buf[i];
                            

                                // Same trailing-zero trim and UTF-8 decode as the other string
                                // attributes.
                                QuantumVersion = Encoding.UTF8.GetString(strBuf);
                            }
                            break;
                        case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_RSSI:
                            {
                                byte[] Buf = (byte[])oData;
                                object oTempVal_LOCK_RSSI = LockRssi;
                                // Decodes a single signed byte, so a received 0xC4 becomes -60.
                                DeSerialize(ref Buf, Marshal.SizeOf(typeof(sbyte)), LockRssi.GetType(), ref oTempVal_LOCK_RSSI);
                                LockRssi = Convert.ToSByte(oTempVal_LOCK_RSSI);
                            }
                            break;                       
                    }
                }
            }
            catch (Exception e)
            {
                bRetVal = false;
                // Any cast, decode or conversion error is rethrown wrapped, so bRetVal = false is
                // never returned to the caller.
                throw new Exception("uDHSP_LegacyNorravioLockIdentification:MapFromAttributs failed: ", e);
            }
            return bRetVal;
        }

        /// <summary>
        /// Map the object's attributes into an object also return the attribute's type
        /// </summary>
        /// <param name="ID">Attribute ID</param>
        /// <param name="oData">return the attribute's value</param>
        /// <param name="AType"></param>
        /// <param name="iIndex">the index into the attribute parameter list</param>
        /// <returns>bool</returns>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bRetVal = true;
            try
            {
                // The reverse of MapFromAttributs: it returns one property as a boxed value plus
                // its ZCL type. The transaction ID and CRC are not handled here.
                eLegacyNorravioLockIdentificationAttributes eCSAttribute = (eLegacyNorravioLockIdentificationAttributes)ID;

                switch (eCSAttribute)
                {
                    // For an unknown ID the method returns false and leaves oData and AType
                    // unchanged.
                    default: //didn't find the attribute, return false
                        bRetVal = false;

                        break;
                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_DEVICE_TYPE:
                        {
                            // Numeric properties are returned as boxed values of their own type:
                            // byte, UInt16 or sbyte.
                            oData = NorravioIdyDeviceType;
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        }
                        break;
                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_POLL_PERIOD:
                        {
                            oData = PollPeriod;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        break;

                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_PRODUCT_STR:
                        {
                            // Strings are returned as raw UTF-8 bytes, with no length prefix or
                            // zero padding added here.
                            byte[] tempVal_PRODUCT_STR = Encoding.UTF8.GetBytes(ProductString);

                            oData = tempVal_PRODUCT_STR;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        }
                        break;

                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_LOCK_FW_VER:
                         {
                             // LockFwVersion, LockBootVersion and QuantumVersion start null, and
                             // Encoding.UTF8.GetBytes(null) throws ArgumentNullException. Mapping
                             // any of them before it is set therefore throws a wrapped exception.
                             byte[] tempVal_FW_VER = Encoding.UTF8.GetBytes(LockFwVersion);

                            oData = tempVal_FW_VER;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        }
                        break;

                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_LOCK_BOOT_VER:
                        {
                            byte[] tempVal_BOOT_VER = Encoding.UTF8.GetBytes(LockBootVersion);

                            oData = tempVal_BOOT_VER;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        }
                        break;

                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_RF_FW_VER:
                        {
                            // RfFwVersion is sent as INT16U, matching the 2-byte decode in
                            // MapFromAttributs.
                            oData = RfFwVersion;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        break;

                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_RF_BOOT_VER:
                        {
                            oData = RfBootVersion;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        break;

                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_EMBER_VER:
                        {
                            oData = EmberStackVersion;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        break;

                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_QUANTUM_VER:
                        {
                            // Same UTF-8 encoding as the other string attributes, typed as a ZCL
                            // character string.
                            byte[] tempVal_QUANTUM_VERSION = Encoding.UTF8.GetBytes(QuantumVersion);

                            oData = tempVal_QUANTUM_VERSION;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        }
                        break;
                    case eLegacyNorravioLockIdentificationAttributes.NORRAVIO_LOCK_ID_RSSI:
                        {
                            // RSSI is the only signed attribute, so it is typed INT8S.
                            oData = LockRssi;
                            AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        }
                        break;
                }
            }
            catch (Exception e)
            {
                bRetVal = false;
                // Any exception in the switch, such as a null string property, is rethrown wrapped
                // with this method's name.
                throw new Exception("uDHSP_LegacyNorravioLockIdentification:MapToAttributs failed: ", e);
            }

            // True when the ID matched a case; false only from the default branch.
            return bRetVal;
        }
        #endregion
    }
}
