/*
 * Computes the unmanaged byte sizes of several fixed-layout message structs when an instance is
 * built, and offers debugging probes that check whether interop structs can be sized or
 * round-tripped through unmanaged memory. It also handles key-used messages in both directions.
 * CreateFromMetaDataKEYUSEDMsg reads a meta-attribute message that carries a VIP event and decodes
 * the event's key bytes into a key-used struct. It then fills a new instance with this instance's
 * header values plus the decoded fields. CreateKeyUsedMessage packs caller-supplied key values
 * into a struct and stores it in the DHSPMsg field. The shown methods report failure by returning
 * false instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;


namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region Common DHSP Classes

    [Serializable]
    [StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential)]
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable, IDHSP
    {
        //To Find size of DHSP Structures
        MHAL_DHSP_SER DHSPMsgSize;
        /// <summary>
        /// These fields keep their default values and exist so the constructor can hand instances
        /// to Marshal.SizeOf.
        /// </summary>
        MHAL_DHSP_BULK_SER_DEVICES DHSPBulkDevicesMsgSize;
        MHAL_DHSP_SER_FIRMWARE_STATUS DHSPBulkFirmwareStatusMsgSize;
        MHAL_DHSP_SER_FIRMWARE DHSPBulkFirmwareMsgSize;
        MHAL_DHSP_BULK_SER_AUDITS DHSPBulkAuditsMsgSize;
        /// <summary>
        /// Holds the unmanaged byte sizes that the constructor computes once per instance.
        /// </summary>
        public int M_DHSP_MSG_SIZE;
        public int M_DHSP_BULK_SIZE_DEVICES;
        public int M_DHSP_BULK_SIZE_FIRMWARE;
        public int M_DHSP_BULK_SIZE_FIRMWARE_STATUS;
        public int M_DHSP_BULK_SIZE_AUDITS;

        MHAL_DHSP_BULK_AUDITS objMHAL_DHSP_BULK_AUDITS;

        byte[] EXTHeaderPayload;
        byte[] Payload;
        byte[] EXTPayload;

        ///<summary>
        ///DHSP messages 
        ///</summary>
        MHAL_DHSP DHSPMsg;
        MHAL_DHSP_EXT_HEADER DHSPMsgExtendedHdr;
        M_XDHSP M_XDHSP_Obj;

        #region Private Variables
        DateTime m_serverTime = DateTime.MinValue;        
        string sKeyName = string.Empty;
        string sOwnerName=string.Empty;

        #endregion
        ///<summary>
        ///Class Constructor
        ///</summary>
        public CM_DHSP()
        {
            // Marshal.SizeOf measures the type's unmanaged layout, so a type that cannot be
            // marshaled makes it throw and the constructor fail.
            M_DHSP_MSG_SIZE = Marshal.SizeOf(DHSPMsgSize);
            M_DHSP_BULK_SIZE_DEVICES = Marshal.SizeOf(DHSPBulkDevicesMsgSize);
            M_DHSP_BULK_SIZE_FIRMWARE = Marshal.SizeOf(DHSPBulkFirmwareMsgSize);
            M_DHSP_BULK_SIZE_FIRMWARE_STATUS = Marshal.SizeOf(DHSPBulkFirmwareStatusMsgSize);
            M_DHSP_BULK_SIZE_AUDITS = Marshal.SizeOf(DHSPBulkAuditsMsgSize);
        }

        ///<summary>
        ///Method to Test MHAL_DHSP_MSGTYPE_UNION -- For Debugging Only
        ///</summary>
        public bool TestMHAL_DHSP_MSGTYPE_UNION()
        {
            // The size in Ret is discarded, so this probe only proves the layout can be computed,
            // and it logs the exception otherwise.
            try
            {
                MHAL_DHSP_MSGTYPE_UNION MHAL_dhsp_Msg_Union = new MHAL_DHSP_MSGTYPE_UNION();

                int Ret = Marshal.SizeOf(MHAL_dhsp_Msg_Union);

                return (true);
            }
            catch (Exception objException)
            {
                LogExceptionMsg(objException);
            }

            return false;
        }

        ///<summary>
        ///Method to Test MHAL_DHSP_MSG_UNION -- For Debugging Only
        ///</summary>
        public bool TestMHAL_DHSP_MSG_UNION()
        {
            try
            {
                MHAL_DHSP_MSG_UNION MHAL_dhsp_Msg_Union = new MHAL_DHSP_MSG_UNION();

                int Ret = Marshal.SizeOf(MHAL_dhsp_Msg_Union);

                return (true);
            }
            catch (Exception objException)
            {
                LogExceptionMsg(objException);
            }

            return false;
        }

        ///<summary>
        ///Method to Test MHAL_HUB_COMMISSION -- For Debugging Only
        ///</summary>
        public bool TestMHAL_HUB_COMMISSION()
        {
            try
            {
                MHAL_HUB_COMMISSION MHAL_Hub_Com = new MHAL_HUB_COMMISSION();

                int Ret = Marshal.SizeOf(MHAL_Hub_Com);

                return (true);
            }
            catch (Exception objException)
            {
                LogExceptionMsg(objException);
            }

            return false;
        }

        ///<summary>
        ///Method to Test MHAL_KEYDATA -- For Debugging Only
        ///</summary>
        public bool TestMHAL_KEYDATA()
        {
            try
            {
                MHAL_KEYDATA MHAL_KeyData = new MHAL_KEYDATA();
                // keyLen gets a nonzero value so the marshaled bytes contain a set field before
                // the round trip.
                MHAL_KeyData.keyLen = 99;


                int Ret1 = Marshal.SizeOf(MHAL_KeyData);
                // Round trip: struct to unmanaged block to byte array, then back through a second
                // block into a struct; fDeleteOld is false because the fresh block holds no
                // earlier structure to release.
                IntPtr intPtrMHAL = Marshal.AllocHGlobal(Ret1);
                Marshal.StructureToPtr(MHAL_KeyData, intPtrMHAL, false);
                byte[] payload = new byte[Ret1];
                Marshal.Copy(intPtrMHAL, payload, 0, Ret1);

                MHAL_KEYDATA MHAL_KeyDataOut = new MHAL_KEYDATA();

                int Ret2 = Marshal.SizeOf(MHAL_KeyDataOut);
                IntPtr NewMHAL = Marshal.AllocHGlobal(Ret2);
                // Ret2 equals Ret1 because both values are the same type, so the copy covers the
                // whole payload.
                Marshal.Copy(payload, 0, NewMHAL, Ret2);
                // The rebuilt struct is not compared with the input, so the probe passes whenever
                // no marshaling call throws.
                MHAL_KeyDataOut = (MHAL_KEYDATA)Marshal.PtrToStructure(NewMHAL, MHAL_KeyDataOut.GetType());

                return (true);
            }
            catch (Exception objException)
            {
                LogExceptionMsg(objException);
            }

            return false;
        }

        ///<summary>
        ///Method to Test Header -- For Debugging Only
        ///</summary>
        public bool TestMHALHeader()
        {
            try
            {
                MHAL_HEADER MHAL_HdrTest = new MHAL_HEADER();
                // Only Marshal.SizeOf follows, so these values do not change the result.
                MHAL_HdrTest.deviceID = 11;
                MHAL_HdrTest.deviceType = 77;
                MHAL_HdrTest.expiryTime = 88;

                int Ret = Marshal.SizeOf(MHAL_HdrTest);

                return (true);
            }
            catch (Exception objException)
            {
                LogExceptionMsg(objException);
            }

            return false;

        }

        ///<summary>
        ///Method to Test MHAL_DHSP_BULK_MSG_UNION -- For Debugging Only
        ///</summary>
        public bool TestMHAL_DHSP_BULK_MSG_UNION()
        {
            try
            {

                MHAL_DHSP_BULK_MSG_UNION MHAL_dhsp_Msg = new MHAL_DHSP_BULK_MSG_UNION();

                int Ret = Marshal.SizeOf(MHAL_dhsp_Msg);

                return (true);
            }
            catch (Exception objException)
            {
                LogExceptionMsg(objException);
            }

            return false;

        }

        ///<summary>
        ///Method to Test DHSP Bulk -- For Debugging Only
        ///</summary>
        public bool TestDHSPBulkStucture()
        {
            try
            {
                MHAL_DHSP_BULK DHSPStructTest = new MHAL_DHSP_BULK();
                DHSPStructTest.MHAL_hdr.deviceID = 11;
                DHSPStructTest.MHAL_hdr.deviceType = 77;
                DHSPStructTest.MHAL_hdr.expiryTime = 88;

                // Marshal.SizeOf(object) uses the declared type layout, so this 18-element array
                // does not change the size it reports.
                DHSPStructTest.MHAL_msg.auditData.records = new MHAL_AUDITREC[18];

                int Ret = Marshal.SizeOf(DHSPStructTest);

                return (true);
            }
            catch (Exception objException)
            {
                LogExceptionMsg(objException);
            }

            return false;

        }
        ///<summary>
        ///Method to Test DHSP Structures -- For Debugging Only
        ///</summary>
        public bool TestDHSPStructure()
        {
            try
            {
                MHAL_DHSP_MSG DHSPStructTest = new MHAL_DHSP_MSG();
                DHSPStructTest.MHAL_hdr.deviceID = 11;
                DHSPStructTest.MHAL_hdr.deviceType = 77;
                DHSPStructTest.MHAL_hdr.expiryTime = 88;

                int iRet = Marshal.SizeOf(DHSPStructTest);

                IntPtr intPtrDHSPMSG = Marshal.AllocHGlobal(iRet);
                // This follows the same struct, bytes and struct round trip as TestMHAL_KEYDATA,
                // for the full DHSP message.
                Marshal.StructureToPtr(DHSPStructTest, intPtrDHSPMSG, false);
                byte[] payload = new byte[iRet];
                Marshal.Copy(intPtrDHSPMSG, payload, 0, iRet);

                MHAL_DHSP_MSG OutputStruct = new MHAL_DHSP_MSG();

                int iRet2 = Marshal.SizeOf(OutputStruct);
                IntPtr OutPutDHSPMSG = Marshal.AllocHGlobal(iRet2);
                Marshal.Copy(payload, 0, OutPutDHSPMSG, iRet2);
                OutputStruct = (MHAL_DHSP_MSG)Marshal.PtrToStructure(OutPutDHSPMSG, OutputStruct.GetType());

                return true;
            }
            catch (Exception objException)
            {
                LogExceptionMsg(objException);
            }
            return false;
        }

        #region DHSP key Used 
        public bool CreateFromMetaDataKEYUSEDMsg(ref CM_DHSP KeyUsedMsg)
        {
            try
            {
                // Only a meta-attribute message whose class is VIP event is converted; otherwise
                // false is returned and the caller's reference is left as it was.
                if (eMessageType != eMHAL_MSG_TYPE.MHAL_MSG_CLASS_META_ATTRIBUTS)
                    return false;

                if (MetaDataMessage.GetMessageClass() != eMessageClass.VIPMessageEvent)
                    return false;

                // A payload of another type makes this cast throw, and the catch below turns that
                // into false.
                XDHSP_MessengerVIPEvent objXDHSP_MessengerVIPEvent = (XDHSP_MessengerVIPEvent)MetaDataMessage.GetMessage();

                MHAL_KEYUSED MHAL_KeyUsed = new MHAL_KEYUSED();

                // Key data shorter than the key-used struct is rejected. Longer data is accepted,
                // and the struct size is passed as the length to deserialize.
                if (objXDHSP_MessengerVIPEvent.KeyData == null || objXDHSP_MessengerVIPEvent.KeyData.Length < Marshal.SizeOf(MHAL_KeyUsed))
                    return false;

                // The caller's reference now points at the new instance, so if a later step
                // throws, the caller keeps this partly filled object even though false is
                // returned.
                KeyUsedMsg = new CM_DHSP();

                // The struct is held in an object variable so DeSerialize can hand back a filled
                // value through ref, which is then cast back below.
                object MHAL_KeyUsedInfo = MHAL_KeyUsed;

                // DeSerialize receives a copy, so any reassignment or change to the array passed
                // by ref leaves the event's own key data untouched.
                byte[] KeyData = new byte[objXDHSP_MessengerVIPEvent.KeyData.Length];
                objXDHSP_MessengerVIPEvent.KeyData.CopyTo(KeyData, 0);
                DeSerialize(ref KeyData, Marshal.SizeOf(MHAL_KeyUsed), MHAL_KeyUsed.GetType(), ref MHAL_KeyUsedInfo);
                MHAL_KeyUsed = (MHAL_KEYUSED)MHAL_KeyUsedInfo;

                // The new message copies this message's routing and timing fields but carries the
                // key-used message type.
                KeyUsedMsg.eMessageType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED;
                KeyUsedMsg.TransactionID = TransactionID;
                KeyUsedMsg.HubID = HubID;
                KeyUsedMsg.DeviceID = DeviceID;
                KeyUsedMsg.DeviceType = DeviceType;
                KeyUsedMsg.eHubClass = this.eHubClass;
                KeyUsedMsg.MessageTag = MessageTag;
                KeyUsedMsg.dtMsgTimestamp = this.dtMsgTimestamp;
                KeyUsedMsg.dtMsgExpiryTimestamp = this.dtMsgExpiryTimestamp;
                KeyUsedMsg.Priority = Priority;
                KeyUsedMsg.ExternalDeviceID = ExternalDeviceID;
                // The MAC is copied into a new array so the two instances never share one buffer;
                // when it is null here, the new instance keeps its constructed value.
                if (HubMACAddress != null)
                {
                    KeyUsedMsg.HubMACAddress = new byte[HubMACAddress.Length];
                    HubMACAddress.CopyTo(KeyUsedMsg.HubMACAddress, 0);
                }

                // Every decoded key-used field, including the error code and message sequence, is
                // moved onto the new instance's properties.
                KeyUsedMsg.KeyUsed_Err = MHAL_KeyUsed.keyErr;
                KeyUsedMsg.KeyUsed_ID = MHAL_KeyUsed.keyID;
                KeyUsedMsg.KeyUsed_Index = MHAL_KeyUsed.keyIndex;
                KeyUsedMsg.KeyUsed_Level = MHAL_KeyUsed.keyLevel;
                KeyUsedMsg.KeyUsed_Seq = MHAL_KeyUsed.keySeq;
                KeyUsedMsg.KeyUsed_Type = MHAL_KeyUsed.keyType;
                KeyUsedMsg.KeyUsed_lockEvent1 = MHAL_KeyUsed.MHAL_lockEvent1;
                KeyUsedMsg.KeyUsed_newkeyTime = MHAL_KeyUsed.newkeyTime;
                KeyUsedMsg.KeyUsed_usedTime = MHAL_KeyUsed.usedTime;
                KeyUsedMsg.KeyUsed_PropertyID = MHAL_KeyUsed.propertyID;
                KeyUsedMsg.KeyUsed_MsgSeq = MHAL_KeyUsed.MsgSeq;

                return true;
            }
            catch (Exception)
            {
                // Any failure, such as a bad cast or a deserialization error, becomes false with
                // nothing logged.
                return false;
            }

        }
        public bool CreateKeyUsedMessage(byte keyID
                            , ushort keyIndex
                            , byte keyLevel
                            , ushort keySeq
                            , byte keyType
                            , uint lockEvent1
                            , uint newKeyTime
                            , uint UsedTime
                            , ushort propertyID)
        {
            try
            {
                //Initialize a new MHAL message
                MHAL_KEYUSED MHAL_KeyUsed = new MHAL_KEYUSED();

                #region MHAL_KeyUsed

                // keyErr is fixed at zero, and MsgSeq is never assigned, so it keeps the struct's
                // default value.
                MHAL_KeyUsed.keyErr = 0;
                MHAL_KeyUsed.keyID = keyID;
                MHAL_KeyUsed.keyIndex = keyIndex;
                MHAL_KeyUsed.keyLevel = keyLevel;
                MHAL_KeyUsed.keySeq = keySeq;
                MHAL_KeyUsed.keyType = keyType;
                MHAL_KeyUsed.MHAL_lockEvent1 = lockEvent1;
                MHAL_KeyUsed.newkeyTime = newKeyTime;
                MHAL_KeyUsed.propertyID = propertyID;
                MHAL_KeyUsed.usedTime = UsedTime;

                #endregion

                // The union carries the key-used record; the header is new and none of its fields
                // are assigned.
                MHAL_DHSP_MSG_UNION MHAL_msg_un = new MHAL_DHSP_MSG_UNION();
                MHAL_msg_un.keyUsed = MHAL_KeyUsed;

                MHAL_DHSP_MSG MHALMsg = new MHAL_DHSP_MSG();
                MHAL_HEADER MHALHdr = new MHAL_HEADER();
                MHALMsg.MHAL_hdr = MHALHdr;
                MHALMsg.MHAL_msg = MHAL_msg_un;

                // The result only lands in the DHSPMsg field; nothing here serializes or sends it,
                // and it overwrites any message already stored there.
                DHSPMsg.MHAL_msg.msg = MHALMsg;

                return true;

            }
            catch (Exception)
            {
                // A failure while building the struct returns false with nothing logged.
                return false;
            }
        }

        #endregion
    }
    #endregion

}
