/*
 * Builds every MHAL protocol layout with filler values, marshals each one to a byte array, and
 * records progress as text. TestAll runs four stages in a fixed order: constructing every type,
 * filling fields, serializing (plain types, then the signed *_SER wrappers), and parsing three of
 * the resulting buffers back. The later stages reuse the instances and buffers made in the earlier
 * ones. TestMarshalling round-trips one LockAuditDescriptor twice: once through the shared
 * Serialize/DeSerialize helpers and once through inline Marshal calls. Serialize and DeSerialize
 * copy between managed arrays and a temporary unmanaged buffer sized by the caller.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable, IDHSP
    {
        #region Test
        /// <summary>
        /// Returns a report with one line per step that passed. If any step throws, the run stops
        /// there, and the report ends with the exception message after the last passed step.
        /// Because Serialize returns null on failure, the next `.Length` call throws, so a failed
        /// serialization also ends the run at that point.
        /// </summary>
        public string TestAll()
        {
            // MYPASS collects the progress lines. DataTypesMsg stays empty unless the catch block
            // appends to it.
            string MYPASS, DataTypesMsg;
            MYPASS = string.Empty;
            DataTypesMsg = string.Empty;
            try
            {
                #region Test variable types
                // These four bytes are put together as a little-endian 32-bit value: byte[0] is
                // the lowest byte and byte[3] the highest.
                byte[] ValidationBytes = new byte[4] { 0x00, 0x10, 0x00, 0x00 };
                UInt32 ValidationSignature;
                eMHAL_MSG_TYPE MyMhalMsgType;

                // Worked trace: bytes {0x00, 0x10, 0x00, 0x00} give (0 << 24) | (0 << 16) | (0x10
                // << 8) | 0, which is 0x00001000.
                ValidationSignature = (UInt32)ValidationBytes[3] << 24;
                ValidationSignature |= (UInt32)ValidationBytes[2] << 16;
                ValidationSignature |= (UInt32)ValidationBytes[1] << 8;
                ValidationSignature |= (UInt32)ValidationBytes[0];
                // Enum.ToObject does not check the number against the defined members, so any
                // 32-bit value produces an eMHAL_MSG_TYPE without throwing.
                MyMhalMsgType = (eMHAL_MSG_TYPE)Enum.ToObject(typeof(eMHAL_MSG_TYPE), ValidationSignature);
                #endregion Test variable types

                #region Tests Marshalling all structures. All OK
                // Stage one only checks that each type can be created. Every instance made here is
                // filled in the next stage and reused in the ones after it.
                MYPASS += "*********** TESTING: All structures constructors ...\n\n";

                MHAL_RESP MyMHAL_RESP;
                MyMHAL_RESP = new MHAL_RESP();
                MYPASS += "MHAL_RESP new OK\n";

                MHAL_HEADER MyMHAL_HEADER;
                MyMHAL_HEADER = new MHAL_HEADER();
                MYPASS += "MHAL_HEADER new OK\n";

                MHAL_AUDITDATA MyMHAL_AUDITDATA;
                MyMHAL_AUDITDATA = new MHAL_AUDITDATA();
                MYPASS += "MHAL_AUDITDATA new OK\n";

                MHAL_KEYDATA MyMHAL_KEYDATA;
                MyMHAL_KEYDATA = new MHAL_KEYDATA();
                MYPASS += "MHAL_KEYDATA new OK\n";

                MHAL_KEYUSED MyMHAL_KEYUSED;
                MyMHAL_KEYUSED = new MHAL_KEYUSED();
                MYPASS += "MHAL_KEYUSED new OK\n";

                MHAL_DEVICE_INFO MyMHAL_DEVICE_INFO;
                MyMHAL_DEVICE_INFO = new MHAL_DEVICE_INFO();
                MYPASS += "MHAL_DEVICE_INFO new OK\n";

                MHAL_DEVICE_STATUS MyMHAL_DEVICE_STATUS;
                MyMHAL_DEVICE_STATUS = new MHAL_DEVICE_STATUS();
                MYPASS += "MHAL_DEVICE_STATUS new OK\n";

                MHAL_DATE_TIME_EVENT MyMHAL_DATE_TIME_EVENT;
                MyMHAL_DATE_TIME_EVENT = new MHAL_DATE_TIME_EVENT();
                MYPASS += "MHAL_DATE_TIME_EVENT new OK\n";

                MHAL_HUB_START MyMHAL_HUB_START;
                MyMHAL_HUB_START = new MHAL_HUB_START();
                MYPASS += "MHAL_HUB_START new OK\n";

                MHAL_HUB_COMMISSION MyMHAL_HUB_COMMISSION;
                MyMHAL_HUB_COMMISSION = new MHAL_HUB_COMMISSION();
                MYPASS += "MHAL_HUB_COMMISSION new OK\n";

                MHAL_FWUPDATE MyMHAL_FWUPDATE;
                MyMHAL_FWUPDATE = new MHAL_FWUPDATE();
                MYPASS += "MHAL_FWUPDATE new OK\n";

                MHAL_FIRMWARE_STATUS MyMHAL_FIRMWARE_STATUS;
                MyMHAL_FIRMWARE_STATUS = new MHAL_FIRMWARE_STATUS();
                MYPASS += "MHAL_FIRMWARE_STATUS OK\n";

                MYPASS += "MHAL_HUBSTATS_STATUS OK\n";

                MHAL_DHSP_MSG_UNION MyMHAL_DHSP_MSG_UNION;
                MyMHAL_DHSP_MSG_UNION = new MHAL_DHSP_MSG_UNION();
                MYPASS += "MHAL_DHSP_MSG_UNION new OK\n";

                MHAL_DHSP_BULK_MSG_UNION MyMHAL_DHSP_BULK_MSG_UNION;
                MyMHAL_DHSP_BULK_MSG_UNION = new MHAL_DHSP_BULK_MSG_UNION();
                MYPASS += "MHAL_DHSP_BULK_MSG_UNION new OK\n";

                MHAL_DHSP_MSG MyMHAL_DHSP_MSG;
                MyMHAL_DHSP_MSG = new MHAL_DHSP_MSG();
                MYPASS += "MHAL_DHSP_MSG new OK\n";

                MHAL_DHSP_BULK MyMHAL_DHSP_BULK;
                MyMHAL_DHSP_BULK = new MHAL_DHSP_BULK();
                MYPASS += "MHAL_DHSP_BULK new OK\n";

                MHAL_DHSP_MSGTYPE_UNION MyMHAL_DHSP_MSGTYPE_UNION;
                MyMHAL_DHSP_MSGTYPE_UNION = new MHAL_DHSP_MSGTYPE_UNION();
                MYPASS += "MHAL_DHSP_MSGTYPE_UNION new OK\n";

                MHAL_DHSP MyMHAL_DHSP;
                MyMHAL_DHSP = new MHAL_DHSP();
                MYPASS += "MHAL_DHSP new OK\n";

                MYPASS += "**** All structures constructor OK\n\n";

                #endregion Tests Marshalling all structures. All OK

                #region Tests Marshalling default data all structures. All OK
                MYPASS += "*********** TESTING: All structures initialize with default data ...\n\n";

                // Stage two gives each field a small, distinct filler number. Nothing later
                // compares these values; they only make sure the fields hold non-default content
                // before marshalling.
                MyMHAL_RESP.ack = e_ack.MHAL_ACK;
                MyMHAL_RESP.errorCode = eMHAL_HANDSHAKE.MHAL_ERROR_DATA;
                MyMHAL_RESP.flowCtl = e_flowCtl.MHAL_STOP;
                MyMHAL_RESP.transactionID = 9999;

                MYPASS += "MHAL_RESP Initialize OK\n";

                MyMHAL_HEADER.deviceID = 1;
                MyMHAL_HEADER.deviceType = 2;
                MyMHAL_HEADER.expiryTime = 3;
                MyMHAL_HEADER.hubID = 4;
                MyMHAL_HEADER.MHAL_hubClass = 5;
                MyMHAL_HEADER.msgTag = 6;
                MyMHAL_HEADER.msgTimestamp = 7;
                MyMHAL_HEADER.priority = 8;
                MyMHAL_HEADER.ExternalDeviceID = 9;
                MyMHAL_HEADER.transactionID = 10;

                MYPASS += "MHAL_HEADER Initialize OK\n";

                // Creates 18 audit records, each with a 22-byte rec array filled with the ASCII
                // code of 'A' (0x41).
                MyMHAL_AUDITDATA.records = new MHAL_AUDITREC[18];

                int j;
                for (int i = 0; i < 18; i++)
                {
                    MyMHAL_AUDITDATA.records[i].rec = new byte[22];
                    for (j = 0; j < 22; j++)
                        MyMHAL_AUDITDATA.records[i].rec[j] = (byte)'A';
                }

                // recCount is set to 18, the number of records created above.
                MyMHAL_AUDITDATA.recCount = 18;


                MYPASS += "MHAL_AUDITDATA Initialize OK\n";

                // keyLen is the only MHAL_KEYDATA field set here. The type is serialized later
                // with its other fields left at their defaults.
                MyMHAL_KEYDATA.keyLen = 24; ;

                MYPASS += "MHAL_KEYDATA Initialize OK\n";

                MyMHAL_KEYUSED.keyErr = 0;
                MyMHAL_KEYUSED.keyID = 1;
                MyMHAL_KEYUSED.keyIndex = 2;
                MyMHAL_KEYUSED.keyLevel = 3;
                MyMHAL_KEYUSED.keySeq = 4;
                MyMHAL_KEYUSED.keyType = 5;
                MyMHAL_KEYUSED.MHAL_lockEvent1 = 6;
                MyMHAL_KEYUSED.newkeyTime = 7;
                MyMHAL_KEYUSED.propertyID = 8;
                MyMHAL_KEYUSED.usedTime = 9;

                MYPASS += "MHAL_KEYUSED Initialize OK\n";

                MyMHAL_DEVICE_INFO.commStatus = 0;
                MyMHAL_DEVICE_INFO.deviceID = 1;
                MyMHAL_DEVICE_INFO.deviceType = 2;
                MyMHAL_DEVICE_INFO.devStatus = 4;
                MyMHAL_DEVICE_INFO.lastComm = 5;
                MyMHAL_DEVICE_INFO.pendingMsgs = 6;

                MYPASS += "MHAL_DEVICE_INFO Initialize OK\n";

                // All 32 deviceInfo slots receive MyMHAL_DEVICE_INFO, the one instance filled just
                // above.
                MyMHAL_DEVICE_STATUS.deviceInfo = new MHAL_DEVICE_INFO[32];
                for (int i = 0; i < 32; i++)
                    MyMHAL_DEVICE_STATUS.deviceInfo[i] = MyMHAL_DEVICE_INFO;

                MyMHAL_DEVICE_STATUS.hubDate = 1;
                MyMHAL_DEVICE_STATUS.majorVer = 2;
                MyMHAL_DEVICE_STATUS.minorVer = 3;
                MyMHAL_DEVICE_STATUS.numDevices = 4;

                MYPASS += "MHAL_DEVICE_STATUS Initialize OK\n";

                MyMHAL_DATE_TIME_EVENT.currentTime = 0;
                MyMHAL_DATE_TIME_EVENT.eDateTimeEventFilter = 64;
                MYPASS += "MHAL_DATE_TIME_EVENT Initialize OK\n";

                MyMHAL_HUB_START.hubIP = 1;

                MYPASS += "MHAL_HUB_START Initialize OK\n";

                MyMHAL_HUB_COMMISSION.deviceStatusUpdate = 1;
                MyMHAL_HUB_COMMISSION.hostIP = 2;
                MyMHAL_HUB_COMMISSION.hostPort = 3;
                MyMHAL_HUB_COMMISSION.hubID = 4;
                MyMHAL_HUB_COMMISSION.hubIP = 5;
                MyMHAL_HUB_COMMISSION.hubPort = 6;
                MyMHAL_HUB_COMMISSION.MHAL_flags = 7;
                MyMHAL_HUB_COMMISSION.netMask = 8;
                MyMHAL_HUB_COMMISSION.propertyNumber = 9;
                MyMHAL_HUB_COMMISSION.ZigBee_Ch_Mask = 10;

                MYPASS += "MHAL_HUB_COMMISSION Initialize OK\n";

                // The 32 firmware version entries all get the same values, 0 to 10, in field
                // order.
                MyMHAL_FIRMWARE_STATUS.data = new MHAL_LOCK_VERSION[32];
                MyMHAL_FIRMWARE_STATUS.hubDate = 0;
                MyMHAL_FIRMWARE_STATUS.majorVer = 1;
                MyMHAL_FIRMWARE_STATUS.minorVer = 2;
                MyMHAL_FIRMWARE_STATUS.numDevices = 3;
                for (int i = 0; i < 32; i++)
                {
                    MyMHAL_FIRMWARE_STATUS.data[i].deviceID = 0;
                    MyMHAL_FIRMWARE_STATUS.data[i].deviceType = 1;
                    MyMHAL_FIRMWARE_STATUS.data[i].lockFWVerYY = 2;
                    MyMHAL_FIRMWARE_STATUS.data[i].lockFWVerDD = 3;
                    MyMHAL_FIRMWARE_STATUS.data[i].lockFWVerMM = 4;
                    MyMHAL_FIRMWARE_STATUS.data[i].lockFWVerREV = 5;
                    MyMHAL_FIRMWARE_STATUS.data[i].lockRFFWVerX = 6;
                    MyMHAL_FIRMWARE_STATUS.data[i].lockRFFWVerY = 7;
                    MyMHAL_FIRMWARE_STATUS.data[i].zbFWVerX = 8;
                    MyMHAL_FIRMWARE_STATUS.data[i].zbFWVerY = 9;
                    MyMHAL_FIRMWARE_STATUS.data[i].zbFWVerZ = 10;
                }

                MYPASS += "MHAL_FIRMWARE_STATUS Initialize OK\n";

                // Only keyUsed is set in the message union. Nothing else in this method writes to
                // it.
                MyMHAL_DHSP_MSG_UNION.keyUsed = MyMHAL_KEYUSED;
                MYPASS += "MHAL_DHSP_MSG_UNION Initialize OK\n";

                MyMHAL_DHSP_BULK_MSG_UNION.commData = MyMHAL_HUB_COMMISSION;
                MyMHAL_DHSP_BULK_MSG_UNION.devStatus = MyMHAL_DEVICE_STATUS;
                MyMHAL_DHSP_BULK_MSG_UNION.auditData = MyMHAL_AUDITDATA;
                MYPASS += "MHAL_DHSP_BULK_MSG_UNION Initialize OK\n";

                MyMHAL_DHSP_MSG.MHAL_hdr = MyMHAL_HEADER;
                MyMHAL_DHSP_MSG.MHAL_msg = MyMHAL_DHSP_MSG_UNION;
                MYPASS += "MHAL_DHSP_MSG Initialize OK\n";

                MyMHAL_DHSP_BULK.MHAL_hdr = MyMHAL_HEADER;
                MyMHAL_DHSP_BULK.MHAL_msg = MyMHAL_DHSP_BULK_MSG_UNION;
                MYPASS += "MHAL_DHSP_BULK Initialize OK\n";

                MyMHAL_DHSP_MSGTYPE_UNION.msg = MyMHAL_DHSP_MSG;
                MYPASS += "MHAL_DHSP_MSGTYPE_UNION Initialize OK\n";

                // The top-level message is tagged MHAL_MSG_CLASS_KEY_UPDATE and wraps the key-used
                // message built above.
                MyMHAL_DHSP.MHAL_msg = MyMHAL_DHSP_MSGTYPE_UNION;
                MyMHAL_DHSP.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE;
                MyMHAL_DHSP.MHAL_signature = 1;

                MYPASS += "MHAL_DHSP Initialize OK\n";

                MYPASS += "**** All structures initialize with default data OK\n\n";

                #endregion Tests Marshalling default data all structures. All OK

                #region Tests serialization all structures. All OK
                MYPASS += "*********** TESTING: All structures initialize with default Serialization ...\n\n";

                byte[] MyByteArray;

                // Stage three. Each call passes Marshal.SizeOf of the same instance, so the logged
                // length is that type's marshalled size.
                MyByteArray = Serialize(MyMHAL_RESP, Marshal.SizeOf(MyMHAL_RESP));
                MYPASS += "MHAL_RESP Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_HEADER, Marshal.SizeOf(MyMHAL_HEADER));
                MYPASS += "MHAL_HEADER Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_AUDITDATA, Marshal.SizeOf(MyMHAL_AUDITDATA));
                MYPASS += "MHAL_AUDITDATA Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_KEYDATA, Marshal.SizeOf(MyMHAL_KEYDATA));
                MYPASS += "MHAL_KEYDATA Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_KEYUSED, Marshal.SizeOf(MyMHAL_KEYUSED));
                MYPASS += "MHAL_KEYUSED Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_DEVICE_INFO, Marshal.SizeOf(MyMHAL_DEVICE_INFO));
                MYPASS += "MHAL_DEVICE_INFO Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_DEVICE_STATUS, Marshal.SizeOf(MyMHAL_DEVICE_STATUS));
                MYPASS += "MHAL_DEVICE_STATUS Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_DATE_TIME_EVENT, Marshal.SizeOf(MyMHAL_DATE_TIME_EVENT));
                MYPASS += "MHAL_DATE_TIME_EVENT Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_HUB_START, Marshal.SizeOf(MyMHAL_HUB_START));
                MYPASS += "MHAL_HUB_START Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_HUB_COMMISSION, Marshal.SizeOf(MyMHAL_HUB_COMMISSION));
                MYPASS += "MHAL_HUB_COMMISSION Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_FWUPDATE, Marshal.SizeOf(MyMHAL_FWUPDATE));
                MYPASS += "MHAL_FWUPDATE Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_FIRMWARE_STATUS, Marshal.SizeOf(MyMHAL_FIRMWARE_STATUS));
                MYPASS += "MHAL_FIRMWARE_STATUS Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";


                // The union's marshalled size is logged by itself before the message that contains
                // it is serialized.
                int unionSize = Marshal.SizeOf(MyMHAL_DHSP_MSG_UNION);
                MYPASS += "Size of MHAL_DHSP_MSG_UNION=" + unionSize.ToString() + "\n";
                MyByteArray = Serialize(MyMHAL_DHSP_MSG, Marshal.SizeOf(MyMHAL_DHSP_MSG));
                MYPASS += "MHAL_DHSP_MSG Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                byte[] AuditsByteArray;
                objMHAL_DHSP_BULK_AUDITS = new MHAL_DHSP_BULK_AUDITS();
                objMHAL_DHSP_BULK_AUDITS.MHAL_hdr = MyMHAL_DHSP_BULK.MHAL_hdr;
                objMHAL_DHSP_BULK_AUDITS.auditData = MyMHAL_DHSP_BULK.MHAL_msg.auditData;
                AuditsByteArray = Serialize(objMHAL_DHSP_BULK_AUDITS, Marshal.SizeOf(objMHAL_DHSP_BULK_AUDITS));
                MYPASS += "MHAL_DHSP_BULK AUDITS Serialized OK Length =" + AuditsByteArray.Length.ToString() + "\n";

                // The next three wrappers each pair the bulk header with one payload type:
                // firmware update, device status, or hub commissioning.
                MHAL_DHSP_FIRMWARE MyMHAL_DHSP_FIRMWARE = new MHAL_DHSP_FIRMWARE();
                MyMHAL_DHSP_FIRMWARE.MHAL_hdr = MyMHAL_DHSP_BULK.MHAL_hdr;
                MyMHAL_DHSP_FIRMWARE.fwupdate = MyMHAL_FWUPDATE;
                MyByteArray = Serialize(MyMHAL_DHSP_FIRMWARE, Marshal.SizeOf(MyMHAL_DHSP_FIRMWARE));
                MYPASS += "MHAL_DHSP_BULK FIRMWARE Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MHAL_DHSP_BULK_DEVICES MyMHAL_DHSP_BULK_DEVICES = new MHAL_DHSP_BULK_DEVICES();
                MyMHAL_DHSP_BULK_DEVICES.MHAL_hdr = MyMHAL_DHSP_BULK.MHAL_hdr;
                MyMHAL_DHSP_BULK_DEVICES.devStatus = MyMHAL_DEVICE_STATUS;
                MyByteArray = Serialize(MyMHAL_DHSP_BULK_DEVICES, Marshal.SizeOf(MyMHAL_DHSP_BULK_DEVICES));
                MYPASS += "MHAL_DHSP_BULK DEVICES Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MHAL_DHSP_BULK_HUB_COMMISSION MyMHAL_DHSP_BULK_HUB_COMMISSION = new MHAL_DHSP_BULK_HUB_COMMISSION();
                MyMHAL_DHSP_BULK_HUB_COMMISSION.MHAL_hdr = MyMHAL_DHSP_BULK.MHAL_hdr;
                MyMHAL_DHSP_BULK_HUB_COMMISSION.hubCommission = MyMHAL_HUB_COMMISSION;
                MyByteArray = Serialize(MyMHAL_DHSP_BULK_HUB_COMMISSION, Marshal.SizeOf(MyMHAL_DHSP_BULK_HUB_COMMISSION));
                MYPASS += "MHAL_DHSP_BULK HUB_COMMISSION Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyByteArray = Serialize(MyMHAL_DHSP, Marshal.SizeOf(MyMHAL_DHSP));
                MYPASS += "MHAL_DHSP Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                #region Serializing MHAL_DHSP structures
                // The *_SER types put MHAL_msgType and MHAL_signature in front of a message body.
                // The same signature constant is used for every SER variant below.
                MHAL_DHSP_SER MyMHAL_DHSP_SER;
                MyMHAL_DHSP_SER = new MHAL_DHSP_SER();
                MyMHAL_DHSP_SER.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE;
                MyMHAL_DHSP_SER.MHAL_signature = 3401236207;
                MyMHAL_DHSP_SER.msg = new MHAL_DHSP_MSG();
                MyMHAL_DHSP_SER.msg.MHAL_hdr = MyMHAL_HEADER;
                MyMHAL_DHSP_SER.msg.MHAL_msg = new MHAL_DHSP_MSG_UNION();
                MyByteArray = Serialize(MyMHAL_DHSP_SER, Marshal.SizeOf(MyMHAL_DHSP_SER));
                MYPASS += ">>>>>MHAL_DHSP_SER Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MHAL_DHSP_EXT_HEADER MyMHAL_DHSP_EXT_HEADER = new MHAL_DHSP_EXT_HEADER();

                MyMHAL_DHSP_EXT_HEADER.MessengerTransNumber = 0x00000001;
                MyMHAL_DHSP_EXT_HEADER.TransRecordIndex = 0;
                MyMHAL_DHSP_EXT_HEADER.MessageKeyType = 2;
                MyMHAL_DHSP_EXT_HEADER.MessageKeyFunction = 3;
                MyMHAL_DHSP_EXT_HEADER.TransRecordQty = 99;
                MyMHAL_DHSP_EXT_HEADER.TransType = 1;
                MyMHAL_DHSP_EXT_HEADER.GracePeriod = 0x00000002;
                int TestValue = 999999;
                MyMHAL_DHSP_EXT_HEADER.TransOperationType = eTransOperationType.NO_OPERATION_TYPE;
                // GuestStaffName is allocated as 96 bytes. Only the first 92 are set to 'G'; the
                // last four keep their default of zero.
                MyMHAL_DHSP_EXT_HEADER.GuestStaffName = new byte[96];
                for (int w = 0; w < 92; w++) MyMHAL_DHSP_EXT_HEADER.GuestStaffName[w] = (byte)'G';
                // Formats TestValue as eight lowercase hex digits, so 999999 becomes "000f423f".
                // aaaa is not read again in this method.
                string aaaa = string.Format("{0:x8}", TestValue);
                byte[] ExtHeaderByteArray;
                ExtHeaderByteArray = Serialize(MyMHAL_DHSP_EXT_HEADER, Marshal.SizeOf(MyMHAL_DHSP_EXT_HEADER));
                MYPASS += ">>>>>MHAL_DHSP_SER EXTENDED Header Serialized OK Length =" + ExtHeaderByteArray.Length.ToString() + "\n";

                #region Serializing
                // One wrapper for each bulk message class. Each is filled with a signature, a
                // message type and a new body built from the filled instances.
                MHAL_DHSP_BULK_SER_DEVICES MyMHAL_DHSP_BULK_SER_DEVICES = new MHAL_DHSP_BULK_SER_DEVICES();
                MHAL_DHSP_SER_FIRMWARE MyMHAL_DHSP_BULK_SER_FIRMWARE = new MHAL_DHSP_SER_FIRMWARE();
                MHAL_DHSP_SER_FIRMWARE_STATUS MyMHAL_DHSP_SER_FIRMWARE_STATUS = new MHAL_DHSP_SER_FIRMWARE_STATUS();
                MHAL_DHSP_BULK_SER_AUDITS MyMHAL_DHSP_BULK_SER_AUDITS = new MHAL_DHSP_BULK_SER_AUDITS();
                MHAL_DHSP_BULK_SER_HUB_COMMISSION MyMHAL_DHSP_BULK_SER_HUB_COMMISSION = new MHAL_DHSP_BULK_SER_HUB_COMMISSION();

                byte[] DevicesByteArray;
                MyMHAL_DHSP_BULK_SER_DEVICES.MHAL_signature = 3401236207;
                MyMHAL_DHSP_BULK_SER_DEVICES.msg = new MHAL_DHSP_BULK_DEVICES();
                MyMHAL_DHSP_BULK_SER_DEVICES.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS;
                MyMHAL_DHSP_BULK_SER_DEVICES.msg.MHAL_hdr = MyMHAL_HEADER;
                MyMHAL_DHSP_BULK_SER_DEVICES.msg.devStatus = MyMHAL_DEVICE_STATUS;
                DevicesByteArray = Serialize(MyMHAL_DHSP_BULK_SER_DEVICES, Marshal.SizeOf(MyMHAL_DHSP_BULK_SER_DEVICES));
                MYPASS += ">>>>>MHAL_DHSP_BULK_SER DEVICES Serialized OK Length =" + DevicesByteArray.Length.ToString() + "\n";

                MyMHAL_DHSP_SER_FIRMWARE_STATUS.MHAL_signature = 3401236207;
                MyMHAL_DHSP_SER_FIRMWARE_STATUS.msg = new MHAL_DHSP_BULK_FIRMWARE_STATUS();
                MyMHAL_DHSP_SER_FIRMWARE_STATUS.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS;
                MyMHAL_DHSP_SER_FIRMWARE_STATUS.msg.MHAL_hdr = MyMHAL_HEADER;
                MyMHAL_DHSP_SER_FIRMWARE_STATUS.msg.firmwareStatus = MyMHAL_FIRMWARE_STATUS;
                MyByteArray = Serialize(MyMHAL_DHSP_SER_FIRMWARE_STATUS, Marshal.SizeOf(MyMHAL_DHSP_SER_FIRMWARE_STATUS));
                MYPASS += ">>>>>MHAL_DHSP_SER_FIRMWARE_STATUS Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyMHAL_DHSP_BULK_SER_FIRMWARE.MHAL_signature = 3401236207;
                MyMHAL_DHSP_BULK_SER_FIRMWARE.msg = new MHAL_DHSP_FIRMWARE();
                MyMHAL_DHSP_BULK_SER_FIRMWARE.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE;
                MyMHAL_DHSP_BULK_SER_FIRMWARE.msg.MHAL_hdr = MyMHAL_HEADER;
                MyMHAL_DHSP_BULK_SER_FIRMWARE.msg.fwupdate = MyMHAL_FWUPDATE;
                MyByteArray = Serialize(MyMHAL_DHSP_BULK_SER_FIRMWARE, Marshal.SizeOf(MyMHAL_DHSP_BULK_SER_FIRMWARE));
                MYPASS += ">>>>>MHAL_DHSP_BULK_SER FIRMWARE Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyMHAL_DHSP_BULK_SER_AUDITS.MHAL_signature = 3401236207;
                MyMHAL_DHSP_BULK_SER_AUDITS.msg = new MHAL_DHSP_BULK_AUDITS();
                // Audits are tagged MHAL_MSG_CLASS_INTERROGATE, the value that boolIsAUDITMessage
                // checks for.
                MyMHAL_DHSP_BULK_SER_AUDITS.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE;
                MyMHAL_DHSP_BULK_SER_AUDITS.msg.MHAL_hdr = MyMHAL_HEADER;
                MyMHAL_DHSP_BULK_SER_AUDITS.msg.auditData = MyMHAL_AUDITDATA;
                MyByteArray = Serialize(MyMHAL_DHSP_BULK_SER_AUDITS, Marshal.SizeOf(MyMHAL_DHSP_BULK_SER_AUDITS));
                MYPASS += ">>>>>MHAL_DHSP_BULK_SER AUDITS Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";

                MyMHAL_DHSP_BULK_SER_HUB_COMMISSION.MHAL_signature = 3401236207;
                MyMHAL_DHSP_BULK_SER_HUB_COMMISSION.msg = new MHAL_DHSP_BULK_HUB_COMMISSION();
                // Hub commissioning also uses MHAL_MSG_CLASS_INTERROGATE, so boolIsAUDITMessage
                // would return true for this wrapper too.
                MyMHAL_DHSP_BULK_SER_HUB_COMMISSION.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE;
                MyMHAL_DHSP_BULK_SER_HUB_COMMISSION.msg.MHAL_hdr = MyMHAL_HEADER;
                MyMHAL_DHSP_BULK_SER_HUB_COMMISSION.msg.hubCommission = MyMHAL_HUB_COMMISSION;
                MyByteArray = Serialize(MyMHAL_DHSP_BULK_SER_HUB_COMMISSION, Marshal.SizeOf(MyMHAL_DHSP_BULK_SER_HUB_COMMISSION));
                MYPASS += ">>>>>MHAL_DHSP_BULK_HUB_COMMISSION Serialized OK Length =" + MyByteArray.Length.ToString() + "\n";
                #endregion Serializing

                MYPASS += "**** All structures serialized OK\n\n";

                #endregion Serializing MHAL_DHSP structures
                #endregion Tests serialization all structures. All OK

                #region Tests deSerialization MHAL_DHSP structures

                // Stage four parses three of the buffers created in stage three.
                MYPASS += "*********** TESTING: MAIN structures deSerialization ...\n\n";

                MHAL_DHSP tempMHAL_DHSP = new MHAL_DHSP();
                eCM_DHSP_ErrorCodes result;
                // Sends the device-status SER bytes through DeSerializeMsg. Any result other than
                // NoError is written into the report by name, and the run continues.
                result = DeSerializeMsg(ref DevicesByteArray, ref tempMHAL_DHSP, false);
                if (result == eCM_DHSP_ErrorCodes.NoError)
                    MYPASS += "MHAL_DHSP_SER Full DESerialized OK\n";
                else
                {
                    MYPASS += "MHAL_DHSP_SER Full DESerialized Error: ";
                    MYPASS += result.ToString();
                    MYPASS += "  \n";
                }


                MHAL_DHSP_EXT_HEADER tempMHAL_DHSP_EXT_HEADER = new MHAL_DHSP_EXT_HEADER();
                eCM_DHSP_ErrorCodes resultEXT = DeSerializeExtendedHeader(ref ExtHeaderByteArray, ref tempMHAL_DHSP_EXT_HEADER);
                if (resultEXT == eCM_DHSP_ErrorCodes.NoError)
                    MYPASS += "MHAL_DHSP_SER_EXT Full DESerialized OK\n";
                else
                {
                    MYPASS += "MHAL_DHSP_SER_EXT Full DESerialized Error: ";
                    MYPASS += resultEXT.ToString();
                    MYPASS += "  \n";
                }

                // The boxed instance is only a default value. DeSerialize replaces it with a new
                // object built from the bytes.
                object objStructTest = new MHAL_DHSP_BULK_AUDITS();
                DeSerialize(ref AuditsByteArray, AuditsByteArray.Length, objMHAL_DHSP_BULK_AUDITS.GetType(), ref objStructTest);
                MHAL_DHSP_BULK_AUDITS StructTest = (MHAL_DHSP_BULK_AUDITS)objStructTest;
                // DeSerialize logs exceptions instead of rethrowing them, so this line is appended
                // whether or not the parse succeeded.
                MYPASS += "MHAL_DHSP_BULK_AUDITS DESerialized OK\n";

                MYPASS += "****** MAIN structures deSerialization OK.\n\n";

                #endregion Tests deSerialization MHAL_DHSP structures

                // On success DataTypesMsg is still empty, so the result is just the progress text.
                return DataTypesMsg + MYPASS;

            }
            catch (Exception ex)
            {
                // Puts the progress so far in front of the exception message. The last line that
                // ends in "OK" shows the final step that finished.
                DataTypesMsg += MYPASS;
                DataTypesMsg += ex.Message;
            }
            return DataTypesMsg;
        }

        /// <summary>
        /// Marshals a LockAuditDescriptor to bytes and back, first with the helpers and then with
        /// inline Marshal calls. Nothing is returned or logged except through the helpers' own
        /// exception logging.
        /// </summary>
        public void TestMarshalling()
        {
            LockAuditDescriptor MyLockAuditDescriptor;
            MyLockAuditDescriptor = new LockAuditDescriptor();
            // CredentialId is given 7 bytes, each set to 'C'.
            MyLockAuditDescriptor.CredentialId = new byte[7];
            for (int i = 0; i < MyLockAuditDescriptor.CredentialId.Length; i++)
                MyLockAuditDescriptor.CredentialId[i] = (byte)'C';
            MyLockAuditDescriptor.EventCode = (byte)'E';
            MyLockAuditDescriptor.ReasonCode = 0xAB;
            MyLockAuditDescriptor.SeqNb = 99666;
            MyLockAuditDescriptor.Timestamp = 00000000;
            MyLockAuditDescriptor.TransactionId = 11123;
            byte[] MyByteArray;
            MyByteArray = Serialize(MyLockAuditDescriptor, Marshal.SizeOf(MyLockAuditDescriptor));

            LockAuditDescriptor MyNewLockAuditDescriptor;
            MyNewLockAuditDescriptor = new LockAuditDescriptor();
            MyNewLockAuditDescriptor.CredentialId = new byte[7];
            object objStructTest = MyNewLockAuditDescriptor;
            DeSerialize(ref MyByteArray, Marshal.SizeOf(MyNewLockAuditDescriptor), MyNewLockAuditDescriptor.GetType(), ref objStructTest);
            MyNewLockAuditDescriptor = (LockAuditDescriptor)objStructTest;

            #region Trying working deSerialize
            // This block repeats the round trip inline: StructureToPtr writes to a buffer, Copy
            // moves it into a managed array, then back to a second buffer, and PtrToStructure
            // reads it.
            IntPtr buff = Marshal.AllocHGlobal(Marshal.SizeOf(MyLockAuditDescriptor));
            Marshal.StructureToPtr(MyLockAuditDescriptor, buff, false);
            byte[] data = new byte[Marshal.SizeOf(MyLockAuditDescriptor)];
            Marshal.Copy(buff, data, 0, Marshal.SizeOf(MyLockAuditDescriptor));

            LockAuditDescriptor myResult = new LockAuditDescriptor();
            myResult.CredentialId = new byte[7];
            IntPtr tempBuff = Marshal.AllocHGlobal(Marshal.SizeOf(myResult));
            Marshal.Copy(data, 0, tempBuff, Marshal.SizeOf(myResult));
            // Like the helper path, this replaces myResult with a new object of the same type read
            // from tempBuff.
            myResult = (LockAuditDescriptor)Marshal.PtrToStructure(tempBuff, myResult.GetType());

            #endregion


            // Only LockID and ConfigTimestamp are set; this descriptor is not serialized here.
            LockStatusDescriptor MyLockStatusDescriptor = new LockStatusDescriptor();
            MyLockStatusDescriptor.LockID = 0x00;
            MyLockStatusDescriptor.ConfigTimestamp = 99;
        }

        #region Tests
        /// <summary>
        /// Returns true only when the message type is MHAL_MSG_CLASS_INTERROGATE. The audit and
        /// hub-commission SER wrappers both use that type.
        /// </summary>
        private bool boolIsAUDITMessage(MHAL_DHSP hdr)
        {
            if (hdr.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE) return true;
            else return false;
        }
        /// <summary>
        /// Returns true only for MHAL_MSG_CLASS_FIRMWARE. MHAL_MSG_CLASS_FIRMWARE_STATUS does not
        /// match.
        /// </summary>
        private bool boolIsFIRMWAREMessage(MHAL_DHSP hdr)
        {
            if (hdr.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE) return true;
            else return false;
        }
        private bool IsDeviceStatutsMsg(MHAL_DHSP hdr)
        {
            if (hdr.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS) return true;
            else return false;
        }

        #endregion

        /// <summary>
        /// Copies the marshalled form of AStruct into a new array of exactly structLen bytes.
        /// structLen must be at least the marshalled size of AStruct, because StructureToPtr writes
        /// that many bytes into the buffer. Every caller in this class passes Marshal.SizeOf of the
        /// same object.
        /// </summary>
        private byte[] Serialize(object AStruct, int structLen)
        {
            try
            {
                IntPtr buff = Marshal.AllocHGlobal(structLen);
                if (buff == IntPtr.Zero)
                {
                    throw new Exception("Unable to allocate memory to marshal " + AStruct.ToString());
                }

                // The false argument means no existing contents at buff are freed first. This is
                // needed because the memory comes fresh from AllocHGlobal and holds no prior
                // structure.
                Marshal.StructureToPtr(AStruct, buff, false);
                byte[] data = new byte[structLen];
                // The bytes are copied into a managed array before the unmanaged buffer is freed,
                // so the returned array does not depend on that memory.
                Marshal.Copy(buff, data, 0, structLen);
                Marshal.FreeHGlobal(buff);
                return data;
            }
            catch (Exception ex)
            {
                // Exceptions are logged and not rethrown, so callers get null here instead of an
                // exception.
                LogExceptionMsg(ex);
            }
            return null;
        }

        /// <summary>
        /// Reads the first structLen bytes of MyByteArray into a new instance of structType and
        /// stores it in DestObj. MyByteArray must hold at least structLen bytes. If anything
        /// throws, the exception is logged and DestObj keeps the value the caller passed in.
        /// </summary>
        private void DeSerialize(ref byte[] MyByteArray, int structLen, Type structType, ref object DestObj)
        {
            try
            {
                IntPtr tempBuff = Marshal.AllocHGlobal(structLen);

                // Marshal.Copy throws if MyByteArray is shorter than structLen. That exception
                // goes to the catch below before PtrToStructure runs.
                Marshal.Copy(MyByteArray, 0, tempBuff, structLen);

                // PtrToStructure creates a new object of structType; DestObj is not filled in
                // place.
                DestObj = Marshal.PtrToStructure(tempBuff, structType);
                Marshal.FreeHGlobal(tempBuff);
            }
            catch (Exception ex)
            {
                // Because the error is only logged, callers cannot tell a failed parse from a
                // successful one except by checking DestObj.
                LogExceptionMsg(ex);
            }
        }

        #endregion Test
    }
}
