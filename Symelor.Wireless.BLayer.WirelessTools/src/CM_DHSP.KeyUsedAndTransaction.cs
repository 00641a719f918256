/*
 * Copies firmware status, extended firmware status and audit data from caller objects into the
 * bulk part of DHSPMsg, and exposes the key-used fields of its normal part as typed properties.
 * Further properties pass transaction values straight through to DHSPMsgExtendedHdr, and two
 * helpers build a readable header summary and look up key error text. Every key-used property acts
 * only while DHSPMsg.MHAL_msgType already holds MHAL_MSG_CLASS_KEY_USED; otherwise getters return
 * 0 or DateTime.MinValue and setters do nothing. The three Set methods replace the target
 * structure on each call and swallow any exception, so a failure partway leaves the entries
 * written up to that point in place.
 */
using System;
using System.ComponentModel;

using Symelor.Framework.Toolbox;


namespace Symelor.Wireless.BLayer.WirelessTools
{
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable, IDHSP
    {

        #region Properties


        /// <summary>
        /// Set the firmware version information
        /// </summary>
        /// <param name="objFirmwareStatus">To store the firmware status</param>
        public void SetFirmwareXStatus(ref FirmwareXStatus objFirmwareStatus)
        {
            // Any exception raised below is caught and discarded by the empty catch. That includes
            // a short source array or a value that does not fit its byte or sbyte target. The
            // caller gets no signal, and the entries copied before the failure stay in the
            // message.
            try
            {

                // A null source returns before anything is replaced, so the firmwareXStatus
                // already in the message is kept unchanged.
                if (objFirmwareStatus == null)
                {
                    return;
                }

                // A fresh structure replaces the previous one on every call, so no field of an
                // earlier call survives. The data array is always sized at 10, whatever numDevices
                // says.
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus = new MHAL_FIRMWARE_XSTATUS();
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.data = new MHAL_LOCK_XVERSION[10];
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.hubDate = objFirmwareStatus.hubDate;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.majorVer = objFirmwareStatus.hubMajorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.minorVer = objFirmwareStatus.hubMinorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.numDevices = objFirmwareStatus.numDevices;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.AVRV1 = objFirmwareStatus.hubAVRMajorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.AVRV2 = objFirmwareStatus.hubAVRMinorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.BootV1 = objFirmwareStatus.hubRFBOOTMajorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.BootV2 = objFirmwareStatus.hubRFBOOTMinorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.EmberV1 = objFirmwareStatus.hubEMBERMajorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.EmberV2 = objFirmwareStatus.hubEMBERMinorVer;

                // All 10 slots are copied regardless of numDevices, so
                // objFirmwareStatus.lockVersionData must hold at least 10 entries. With fewer
                // entries, the index at the failing slot throws and the catch stops the copy
                // there.
                for (int i = 0; i < 10; i++)
                {
                    LockXVersion objLockXVersion = new LockXVersion();
                    MHAL_LOCK_XVERSION objMHALLockXVersion = new MHAL_LOCK_XVERSION();
                    // The slot is read into a local, filled field by field, and stored back into
                    // data[i] at the end of the loop body. That final store is what places the
                    // values into the message array.
                    objMHALLockXVersion = this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.data[i];
                    objLockXVersion = objFirmwareStatus.lockVersionData[i];

                    // The DateTime is turned into the messenger's numeric time form by the same
                    // ConvertDateTimeToMessenger used by the key-used timestamp setters.
                    objMHALLockXVersion.receivedAt = ConvertDateTimeToMessenger(objLockXVersion.ReceivedDateTime);
                    objMHALLockXVersion.deviceID = objLockXVersion.deviceID;
                    objMHALLockXVersion.WakeUpInterval = objLockXVersion.wakeUpInterval;
                    objMHALLockXVersion.deviceType = objLockXVersion.deviceType;
                    // The first 14 elements of sProductStr become productStr1 to productStr14, one
                    // byte each through Convert.ToByte. The source therefore needs at least 14
                    // elements, and each must fit in 0..255, or Convert throws.
                    objMHALLockXVersion.productStr1 = Convert.ToByte(objLockXVersion.sProductStr[0]);
                    objMHALLockXVersion.productStr2 = Convert.ToByte(objLockXVersion.sProductStr[1]);
                    objMHALLockXVersion.productStr3 = Convert.ToByte(objLockXVersion.sProductStr[2]);
                    objMHALLockXVersion.productStr4 = Convert.ToByte(objLockXVersion.sProductStr[3]);
                    objMHALLockXVersion.productStr5 = Convert.ToByte(objLockXVersion.sProductStr[4]);
                    objMHALLockXVersion.productStr6 = Convert.ToByte(objLockXVersion.sProductStr[5]);
                    objMHALLockXVersion.productStr7 = Convert.ToByte(objLockXVersion.sProductStr[6]);
                    objMHALLockXVersion.productStr8 = Convert.ToByte(objLockXVersion.sProductStr[7]);
                    objMHALLockXVersion.productStr9 = Convert.ToByte(objLockXVersion.sProductStr[8]);
                    objMHALLockXVersion.productStr10 = Convert.ToByte(objLockXVersion.sProductStr[9]);
                    objMHALLockXVersion.productStr11 = Convert.ToByte(objLockXVersion.sProductStr[10]);
                    objMHALLockXVersion.productStr12 = Convert.ToByte(objLockXVersion.sProductStr[11]);
                    objMHALLockXVersion.productStr13 = Convert.ToByte(objLockXVersion.sProductStr[12]);
                    objMHALLockXVersion.productStr14 = Convert.ToByte(objLockXVersion.sProductStr[13]);
                    objMHALLockXVersion.lockFWVerDD = objLockXVersion.lockFWVerDD;
                    objMHALLockXVersion.lockFWVerMM = objLockXVersion.lockFWVerMM;
                    objMHALLockXVersion.lockFWVerYY = objLockXVersion.lockFWVerYY;
                    objMHALLockXVersion.lockFWVerREV = objLockXVersion.lockFWVerREV;
                    objMHALLockXVersion.bootFWVerDD = objLockXVersion.bootFWVerDD;
                    objMHALLockXVersion.bootFWVerMM = objLockXVersion.bootFWVerMM;
                    objMHALLockXVersion.bootFWVerYY = objLockXVersion.bootFWVerYY;
                    objMHALLockXVersion.bootFWVerREV = objLockXVersion.bootFWVerREV;
                   
                    // The RF, boot and Ember version pairs are copied as they stand. Note the name
                    // change on the boot pair: lockRFbootFWVerX and lockRFbootFWVerY land in
                    // BootRFFWVerX and BootRFFWVerY.
                    objMHALLockXVersion.lockRFFWVerX = objLockXVersion.lockRFFWVerX;
                    objMHALLockXVersion.lockRFFWVerY = objLockXVersion.lockRFFWVerY;
                    objMHALLockXVersion.BootRFFWVerX = objLockXVersion.lockRFbootFWVerX;
                    objMHALLockXVersion.BootRFFWVerY = objLockXVersion.lockRFbootFWVerY;
                    objMHALLockXVersion.EmberFWVerX = objLockXVersion.EmberFWVerX;
                    objMHALLockXVersion.EmberFWVerY = objLockXVersion.EmberFWVerY;
                    objMHALLockXVersion.QuantumFWVerDD = objLockXVersion.quantumFWVerDD;
                    objMHALLockXVersion.QuantumFWVerMM = objLockXVersion.quantumFWVerMM;
                    objMHALLockXVersion.QuantumFWVerYY = objLockXVersion.quantumFWVerYY;
                    objMHALLockXVersion.QuantumFWVerREV = objLockXVersion.quantumFWVerREV;
                    objMHALLockXVersion.ZigBeeDeviceType = objLockXVersion.ZigbeeDeviceType;                   
                    // Convert.ToSByte accepts only -128..127, so an RSSI outside that range
                    // throws. The catch then ends the loop with this slot unwritten.
                    objMHALLockXVersion.hub2lockRSSI = Convert.ToSByte(objLockXVersion.hub2lockRSSI);
                    objMHALLockXVersion.lock2hubRSSI = Convert.ToSByte(objLockXVersion.lock2hubRSSI);

                    // Writing the filled local back commits this slot; the next iteration then
                    // moves on to slot i + 1.
                    this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.data[i] = objMHALLockXVersion;

                }



            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// Set the firmware version information
        /// </summary>
        /// <param name="objFirmwareStatus">To store the firmware status</param>
        public void SetFirmwareStatus(ref FirmwareStatus objFirmwareStatus)
        {
            // As in SetFirmwareXStatus, any exception is discarded here and whatever was copied
            // before it remains.
            try
            {

                // A null source leaves the existing firmwareStatus in the message untouched.
                if (objFirmwareStatus == null)
                {
                    return;
                }

                // The previous firmwareStatus is replaced with a new one whose data array is
                // always 32 entries long, independent of numDevices.
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus = new MHAL_FIRMWARE_STATUS();
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.data = new MHAL_LOCK_VERSION[32];
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.hubDate = objFirmwareStatus.hubDate;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.majorVer = objFirmwareStatus.majorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.minorVer = objFirmwareStatus.minorVer;
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.numDevices = objFirmwareStatus.numDevices;

                // All 32 slots are copied, so lockVersionData must have at least 32 entries.
                // Unlike the extended form, there is no product string, time stamp or RSSI to
                // convert here.
                for (int i = 0; i < 32; i++)
                {
                    LockVersion objLockVersion = new LockVersion();
                    MHAL_LOCK_VERSION objMHALLockVersion = new MHAL_LOCK_VERSION();
                    // The slot is read into a local, filled, and then stored back at the end of
                    // the iteration.
                    objMHALLockVersion = this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.data[i];
                    objLockVersion = objFirmwareStatus.lockVersionData[i];

                    objMHALLockVersion.deviceID = objLockVersion.deviceID;
                    objMHALLockVersion.deviceType = objLockVersion.deviceType;
                    objMHALLockVersion.lockFWVerDD = objLockVersion.lockFWVerDD;
                    objMHALLockVersion.lockFWVerMM = objLockVersion.lockFWVerMM;
                    objMHALLockVersion.lockFWVerYY = objLockVersion.lockFWVerYY;
                    objMHALLockVersion.lockFWVerREV = objLockVersion.lockFWVerREV;
                    objMHALLockVersion.lockRFFWVerX = objLockVersion.lockRFFWVerX;
                    objMHALLockVersion.lockRFFWVerY = objLockVersion.lockRFFWVerY;
                    objMHALLockVersion.zbFWVerX = objLockVersion.zbFWVerX;
                    objMHALLockVersion.zbFWVerY = objLockVersion.zbFWVerY;
                    objMHALLockVersion.zbFWVerZ = objLockVersion.zbFWVerZ;

                    this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.data[i] = objMHALLockVersion;

                }

            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// Copies an audit record set into the bulk message. The records array is fixed at 18 slots
        /// and each record body at 22 bytes, so recCount must not exceed 18, or the records
        /// available in the source. Each source rec must hold at least 22 bytes. A null argument
        /// returns without change, and any exception is discarded by the empty catch.
        /// </summary>
        public void SetAuditData(ref CAuditData objAuditData)
        {
            try
            {
                if (objAuditData == null)
                {
                    return;
                }
                // The audit structure is rebuilt on each call; slots at and beyond recCount keep
                // their default contents.
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData = new MHAL_AUDITDATA();
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData.records = new MHAL_AUDITREC[18];
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData.flags = objAuditData.flags;
                // The cast keeps the bit pattern, so a negative count is stored as a large value
                // (for example -1 becomes 4294967295). The loop below then runs zero times,
                // because it compares against the signed count.
                this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData.recCount = (uint)objAuditData.recCount;
                for (int i = 0; i < objAuditData.recCount; i++)
                {
                    // Each copied slot gets its own 22-byte buffer before Array.Copy writes
                    // exactly 22 bytes from the source record into it.
                    this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData.records[i].rec = new byte[22];
                    this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData.records[i].dumpType = objAuditData.records[i].dumpType;
                    this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData.records[i].len = objAuditData.records[i].len;
                    this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData.records[i].pointer = objAuditData.records[i].pointer;
                    Array.Copy(objAuditData.records[i].rec, 0, this.DHSPMsg.MHAL_msg.bulk.MHAL_msg.auditData.records[i].rec, 0, 22);
                }
            }
            catch (Exception)
            {
            }
        }


        /// <summary>
        /// A single uint that maps onto a different message field depending on the current message
        /// type. It is keyUsed.MHAL_lockEvent1 for key-used messages, eventMaskFromLock for event
        /// messages, and deviceAssign.eventFilter for device-assign messages.
        /// </summary>
        public uint LockEvent
        {
            get
            {
                switch (DHSPMsg.MHAL_msgType)
                {
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED:
                        return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.MHAL_lockEvent1;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_EVENT:
                        return DHSPMsg.MHAL_msg.msg.MHAL_msg.eventMaskFromLock;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN:
                        return DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.eventFilter;

                    default:
                        // For any other message type the getter returns MHAL_1_LAST converted to
                        // uint, which callers can tell apart from a real field value.
                        return Convert.ToUInt32(eLockEventTypes.MHAL_1_LAST);
                }

            }
            set
            {
                switch (DHSPMsg.MHAL_msgType)
                {
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED:
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.MHAL_lockEvent1 = value;
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_EVENT:
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.eventMaskFromLock = value;
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN:
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.deviceAssign.eventFilter = value;
                        break;

                    default:
                        // Writes for other message types are silently dropped.
                        break;
                }

            }
        }

        /// <summary>
        /// The raw newkeyTime value is converted by ConvertToDateTime, and the setter converts back
        /// with ConvertDateTimeToMessenger. It shares its storage with KeyUsed_newkeyTime, which
        /// exposes the same value unconverted.
        /// </summary>
        public DateTime dtKeyUsed_NewTimestamp
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return ConvertToDateTime(DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.newkeyTime);
                else
                    return DateTime.MinValue;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.newkeyTime = ConvertDateTimeToMessenger(value);
            }
        }

        /// <summary>
        /// Same conversion pair as dtKeyUsed_NewTimestamp, applied to usedTime, which
        /// KeyUsed_usedTime exposes in its raw numeric form.
        /// </summary>
        public DateTime dtKeyUsed_UsedTimestamp
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return ConvertToDateTime(DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.usedTime);
                else
                    return DateTime.MinValue;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.usedTime = ConvertDateTimeToMessenger(value);
            }
        }

        /// <summary>
        /// Returns 0 when the message is not key-used, which cannot be told apart from a genuine
        /// property ID of 0.
        /// </summary>
        public ushort KeyUsed_PropertyID
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.propertyID;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.propertyID = value;

            }
        }

        /// <summary>
        /// Gated on the key-used type like the other KeyUsed properties, so a write before the type
        /// is set is lost.
        /// </summary>
        public ushort KeyUsed_Index
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyIndex;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyIndex = value;
            }
        }

        public ushort KeyUsed_Seq
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keySeq;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keySeq = value;
            }
        }

        public byte KeyUsed_Level
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyLevel;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyLevel = value;
            }
        }

        public byte KeyUsed_ID
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyID;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyID = value;
            }
        }

        public byte KeyUsed_Type
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyType;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyType = value;
            }
        }

        /// <summary>
        /// Reads the same field as LockEvent in the key-used case. For other types, however, it
        /// returns 0 rather than MHAL_1_LAST.
        /// </summary>
        public uint KeyUsed_lockEvent1
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.MHAL_lockEvent1;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.MHAL_lockEvent1 = value;
            }
        }

        /// <summary>
        /// Raw messenger-format time, with no conversion; a value written here is read back through
        /// dtKeyUsed_NewTimestamp as a DateTime.
        /// </summary>
        public uint KeyUsed_newkeyTime
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.newkeyTime;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.newkeyTime = value;
            }
        }

        /// <summary>
        /// Raw messenger-format counterpart of dtKeyUsed_UsedTimestamp.
        /// </summary>
        public uint KeyUsed_usedTime
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.usedTime;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.usedTime = value;
            }
        }

        /// <summary>
        /// Gated like the other key-used fields. GetKeyErrorMsg can look up this code, though that
        /// method takes an int.
        /// </summary>
        public byte KeyUsed_Err
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyErr;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.keyErr = value;
            }
        }

        /// <summary>
        /// This is the key-used message's own MsgSeq field, separate from KeySeq above.
        /// </summary>
        public byte KeyUsed_MsgSeq
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.MsgSeq;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.keyUsed.MsgSeq = value;
            }
        }

        // Begin Extended header

        public byte[] GuestStaffName
        {
            // The extended header properties from here on have no message-type check and read or
            // write DHSPMsgExtendedHdr directly.
            get
            {
                return DHSPMsgExtendedHdr.GuestStaffName;
            }
            set
            {
                DHSPMsgExtendedHdr.GuestStaffName = value;
            }
        }

        public uint GracePeriod
        {
            get
            {
                return DHSPMsgExtendedHdr.GracePeriod;
            }
            set
            {
                DHSPMsgExtendedHdr.GracePeriod = value;
            }
        }

        public eTransOperationType TransOperationType
        {
            get
            {
                return DHSPMsgExtendedHdr.TransOperationType;
            }
            set
            {
                DHSPMsgExtendedHdr.TransOperationType = value;
            }
        }

        public uint MessengerTransNumber
        {
            get
            {
                return DHSPMsgExtendedHdr.MessengerTransNumber;
            }
            set
            {
                DHSPMsgExtendedHdr.MessengerTransNumber = value;
            }
        }

        public uint PMSTransNumber
        {
            get
            {
                return DHSPMsgExtendedHdr.PMSTransNumber;
            }
            set
            {
                DHSPMsgExtendedHdr.PMSTransNumber = value;
            }
        }

        public eTRANSTYPES TransType
        {
            get
            {
                // The header stores the type as a uint, and both accessors cast. A number with no
                // matching enum member round-trips unchanged as a plain numeric value.
                return (eTRANSTYPES)DHSPMsgExtendedHdr.TransType;
            }
            set
            {
                DHSPMsgExtendedHdr.TransType = (uint)value;
            }
        }

        public ushort TransRecordIndex
        {
            get
            {
                return DHSPMsgExtendedHdr.TransRecordIndex;
            }
            set
            {
                DHSPMsgExtendedHdr.TransRecordIndex = value;
            }
        }

        public ushort TransRecordQty
        {
            get
            {
                return DHSPMsgExtendedHdr.TransRecordQty;
            }
            set
            {
                DHSPMsgExtendedHdr.TransRecordQty = value;
            }
        }

        /// <summary>
        /// Exposed as TransKeyType but stored in the header's MessageKeyType field.
        /// </summary>
        public ushort TransKeyType
        {
            get
            {
                return DHSPMsgExtendedHdr.MessageKeyType;
            }
            set
            {
                DHSPMsgExtendedHdr.MessageKeyType = value;
            }
        }

        /// <summary>
        /// Exposed as TransKeyFunction but stored in the header's MessageKeyFunction field.
        /// </summary>
        public ushort TransKeyFunction
        {
            get
            {
                return DHSPMsgExtendedHdr.MessageKeyFunction;
            }
            set
            {
                DHSPMsgExtendedHdr.MessageKeyFunction = value;
            }
        }

        /// <summary>
        /// Classifies a message type as bulk or normal. Exactly the eight types listed return true,
        /// including both firmware status forms filled by the Set methods above, and every other
        /// type returns false.
        /// </summary>
        public bool IsBulkMsg(eMHAL_MSG_TYPE MsgType)
        {
            switch (MsgType)
            {
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE:
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS:
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB:
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS:
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_XSTATUS:
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_GET_LOCK_STATS:
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_GET_HUB_INFO:
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_META_ATTRIBUTS:
                    return true;

                default:
                    return false;

            }


        }

        /// <summary>
        /// convert all information into messaging format as string
        /// </summary>
        /// <returns>Message as string</returns>
        public string GetHeaderTextMessage()
        {
            // The summary is built line by line as "label =value" followed by "\n". Payload must
            // not be null, since its Length is read.
            string sMsg = string.Empty;
            sMsg = sMsg + "Message Type =" + this.eMessageType.ToString() + "\n";
            // The description comes from the string value attached to the message type enum
            // through StringEnum.
            sMsg = sMsg + "Message description: " + StringEnum.GetStringValue(this.eMessageType) + "\n";
            sMsg = sMsg + "Payload Length =" + this.Payload.Length.ToString() + "\n";
            // The category reuses IsBulkMsg on the current message type, so it prints BULK only
            // for the eight listed types.
            sMsg = sMsg + "Message Category = " + (IsBulkMsg(eMessageType) ? "BULK" : "NORMAL") + "\n";            
            sMsg = sMsg + "Device ID =" + this.DeviceID.ToString() + "\n";
            sMsg = sMsg + "Device Type =" + this.DeviceType.ToString() + "\n";
            // Both timestamps are printed as a short date plus a long time, so the layout follows
            // the current culture's formats.
            sMsg = sMsg + "Message Time =" + this.dtMsgTimestamp.ToShortDateString() + " " + this.dtMsgTimestamp.ToLongTimeString() + "\n";
            sMsg = sMsg + "Expiry Time =" + this.dtMsgExpiryTimestamp.ToShortDateString() + " " + this.dtMsgExpiryTimestamp.ToLongTimeString() + "\n";
            sMsg = sMsg + "Hub ID =" + this.HubID.ToString() + "\n";
            sMsg = sMsg + "Hub Class =" + this.eHubClass.ToString() + "\n";
            sMsg = sMsg + "Message Tag =" + this.MessageTag.ToString() + "\n";
            sMsg = sMsg + "Priority =" + this.Priority.ToString() + "\n";
            sMsg = sMsg + "Transaction ID =" + this.TransactionID.ToString() + "\n";
            return sMsg;
        }



        /// <summary>
        /// Retrieve the Key error description based on the key code
        /// </summary>
        /// <param name="MsgNo">Key Code</param>
        /// <returns>error description</returns> 
        public string GetKeyErrorMsg(int MsgNo)
        {
            // A linear scan over MessagesConstants.KeyCodes. The first entry whose KeyNo equals
            // MsgNo wins, so any later duplicate codes are never reached.
            for (int i = 0; i < MessagesConstants.KeyCodes.Length; i++)
            {
                if (MsgNo == MessagesConstants.KeyCodes[i].KeyNo)
                {
                    return MessagesConstants.KeyCodes[i].Message;
                }
            }

            // Any code not found in the table gets this fixed fallback text rather than null or an
            // exception.
            return "unknown key code code";

        }

        #endregion
    }
}
