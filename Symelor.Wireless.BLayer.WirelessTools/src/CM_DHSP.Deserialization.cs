/*
 * Turns received DHSP byte buffers into the MHAL_DHSP structure, and also reads DHSP data from XML
 * envelopes and from VIP metadata messages. DeSerializeMsg rejects short buffers and reads a
 * little-endian message type from the first four bytes with GetMessageType. It then uses the
 * buffer length, through IsDHSPMsg, to choose between the fixed-size msg branch and the bulk
 * branch of the result union, and fills either only the header or the whole message through the
 * shared DeSerialize helper. The metadata-attribute bulk case also rebuilds an extended buffer
 * into a new M_XDHSP_Obj and copies its TransactionID. The VIP properties and MetaDataMessage read
 * and write through that same field, so while it is null they return defaults and their setters do
 * nothing. The static helpers convert between DateTime and the unsigned seconds counted from the
 * messenger epoch.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using System.Xml.XPath;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable, IDHSP
    {
        /// <summary>
        /// Decodes RecvBuf into AGMsg and returns DHSP_VALID or an error code; it does not throw,
        /// because any exception inside is logged and mapped to INVALID_MESSAGE_MARSHALING. With
        /// bHeaderOnly set, only the message type and header are written, and the rest of AGMsg
        /// stays as the caller passed it. Otherwise the payload union is replaced first, so AGMsg
        /// can be partly filled when an error code comes back.
        /// </summary>
        private eCM_DHSP_ErrorCodes DeSerializeMsg(ref byte[] RecvBuf, ref MHAL_DHSP AGMsg, bool bHeaderOnly)
        {
            eCM_DHSP_ErrorCodes eRC;
            eMHAL_MSG_TYPE eMsgType;

            try
            {
                // Every message needs at least M_DHSP_MSG_SIZE bytes; longer buffers are accepted
                // and treated as bulk below. A null buffer throws here and ends in the catch.
                if (RecvBuf.Length < M_DHSP_MSG_SIZE)
                {
                    eRC = eCM_DHSP_ErrorCodes.DHSP_MESSAGE_TOO_SMALL;
                    return (eRC);
                }

                // MHAL_MSG_CLASS_LAST doubles as the invalid marker: GetMessageType returns it
                // both for out-of-range type values and for buffers it cannot read.
                eMsgType = GetMessageType(RecvBuf);
                if (eMsgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LAST)
                {
                    eRC = eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE;
                    return (eRC);
                }

                if (bHeaderOnly)
                {
                    // Set up the MsgType
                    AGMsg.MHAL_msgType = eMsgType;
                    // Now get the header parameters.
                    byte[] OutBuf = new byte[28];
                    // The header is taken from bytes 8 through 35 of the received buffer, 28 bytes
                    // in all, and copied to the start of OutBuf so DeSerialize sees it at offset
                    // 0.
                    for(int i = 0; i < 28; i++)
                    {
                        OutBuf[i] = RecvBuf[i + 8];
                    }

                    // A buffer of exactly M_DHSP_MSG_SIZE bytes fills the msg branch of the union;
                    // any longer buffer fills the bulk branch, although both get the same 28-byte
                    // header.
                    if (IsDHSPMsg(RecvBuf))
                    {
                        AGMsg.MHAL_msg.msg.MHAL_hdr = new MHAL_HEADER();
                        // The header is passed as an object and cast back after the call, so
                        // whatever DeSerialize leaves in objAGMsg becomes the stored header.
                        object objAGMsg = AGMsg.MHAL_msg.msg.MHAL_hdr;
                        DeSerialize(ref OutBuf, OutBuf.Length, AGMsg.MHAL_msg.msg.MHAL_hdr.GetType(), ref objAGMsg);
                        AGMsg.MHAL_msg.msg.MHAL_hdr = (MHAL_HEADER)objAGMsg;
                    }
                    else
                    {
                        AGMsg.MHAL_msg.bulk.MHAL_hdr = new MHAL_HEADER();
                        object objAGMsg = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                        DeSerialize(ref OutBuf, OutBuf.Length, AGMsg.MHAL_msg.bulk.MHAL_hdr.GetType(), ref objAGMsg);
                        AGMsg.MHAL_msg.bulk.MHAL_hdr = (MHAL_HEADER)objAGMsg;
                    }

                    // The header-only path reports success without looking at any payload bytes.
                    eRC = eCM_DHSP_ErrorCodes.DHSP_VALID;
                    return (eRC);
                }

                // From here the whole payload union is replaced, so any payload AGMsg carried
                // before is dropped.
                AGMsg.MHAL_msg = new MHAL_DHSP_MSGTYPE_UNION();
                object objMsgType;
                if (IsDHSPMsg(RecvBuf))
                {
                    MHAL_DHSP_SER MsgSer = new MHAL_DHSP_SER();
                    MsgSer.msg.MHAL_hdr = new MHAL_HEADER();
                    MsgSer.msg.MHAL_msg = new MHAL_DHSP_MSG_UNION();

                    // Each type-specific case only prepares the union member its payload needs and
                    // then jumps with goto case to the shared DEVICE_DEL block. That block decodes
                    // the whole buffer into MHAL_DHSP_SER and copies the result into AGMsg.
                    switch (eMsgType)
                    {
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_EVENT:
                            // Both event masks start at zero before the shared decode step.
                            MsgSer.msg.MHAL_msg.eventMask = 0;
                            MsgSer.msg.MHAL_msg.eventMaskFromLock = 0;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DATE_TIME:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_SETLOCK_TIME:
                            MsgSer.msg.MHAL_msg.dateTime = new MHAL_DATE_TIME_EVENT();
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE:
                            MsgSer.msg.MHAL_msg.keyData = new MHAL_KEYDATA();
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED:
                            MsgSer.msg.MHAL_msg.keyUsed = new MHAL_KEYUSED();
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN:
                            MsgSer.msg.MHAL_msg.deviceAssign = new MHAL_DEVICE_ASSIGN();
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LOCK_SIGNAL_WEAK:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LOCK_SIGNAL_OK:
                            MsgSer.msg.MHAL_msg.LockStats = new MHAL_LOCK_STATS();
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_ERR:
                            UInt32 ErrorCode;
                            // The hub error code is a little-endian 32-bit value in bytes 36 to
                            // 39; for example, bytes 07 00 00 00 give 7.
                            ErrorCode = (UInt32)((RecvBuf[39]) << 24);
                            ErrorCode |= (UInt32)((RecvBuf[38]) << 16);
                            ErrorCode |= (UInt32)((RecvBuf[37]) << 8);
                            ErrorCode |= (UInt32)((RecvBuf[36]));
                            // Values below 65535 are cast to the enum with Enum.ToObject, which
                            // also accepts numbers that name no member; larger values become
                            // UNIDENTIFIED.
                            if (ErrorCode < 65535u)
                            {
                                MsgSer.msg.MHAL_msg.hubError = (eMHAL_HUB_ERROR_CODE)System.Enum.ToObject(typeof(eMHAL_HUB_ERROR_CODE), ErrorCode);
                            }
                            else
                            {
                                MsgSer.msg.MHAL_msg.hubError = eMHAL_HUB_ERROR_CODE.UNIDENTIFIED;
                            }
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_RESET:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START:
                            MsgSer.msg.MHAL_msg.hubStart = new MHAL_HUB_START();
                            // The six MAC bytes are copied from offsets 36 to 41 in the order they
                            // arrive.
                            MsgSer.msg.MHAL_msg.hubStart.hubMAC1 = RecvBuf[36];
                            MsgSer.msg.MHAL_msg.hubStart.hubMAC2 = RecvBuf[37];
                            MsgSer.msg.MHAL_msg.hubStart.hubMAC3 = RecvBuf[38];
                            MsgSer.msg.MHAL_msg.hubStart.hubMAC4 = RecvBuf[39];
                            MsgSer.msg.MHAL_msg.hubStart.hubMAC5 = RecvBuf[40];
                            MsgSer.msg.MHAL_msg.hubStart.hubMAC6 = RecvBuf[41];
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED:
                            MsgSer.msg.MHAL_msg.hubCommissioningRequest = new MHAL_HUB_COMMISSIONING_REQUEST();
                            // Same MAC layout at offsets 36 to 41 as in the hub start case.
                            MsgSer.msg.MHAL_msg.hubCommissioningRequest.hubMAC1 = RecvBuf[36];
                            MsgSer.msg.MHAL_msg.hubCommissioningRequest.hubMAC2 = RecvBuf[37];
                            MsgSer.msg.MHAL_msg.hubCommissioningRequest.hubMAC3 = RecvBuf[38];
                            MsgSer.msg.MHAL_msg.hubCommissioningRequest.hubMAC4 = RecvBuf[39];
                            MsgSer.msg.MHAL_msg.hubCommissioningRequest.hubMAC5 = RecvBuf[40];
                            MsgSer.msg.MHAL_msg.hubCommissioningRequest.hubMAC6 = RecvBuf[41];
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE:
                            // Firmware payloads are decoded with their own layout,
                            // MHAL_DHSP_SER_FIRMWARE. The header, fwupdate block, type and
                            // signature are then copied into MsgSer before this case joins the
                            // shared block.
                            MHAL_DHSP_SER_FIRMWARE MsgSer2 = new MHAL_DHSP_SER_FIRMWARE();
                            MsgSer2.msg.MHAL_hdr = new MHAL_HEADER();
                            MsgSer2.msg = new MHAL_DHSP_FIRMWARE();
                            MsgSer2.msg.fwupdate = new MHAL_FWUPDATE();
                            object objMsgSer2 = MsgSer2;
                            DeSerialize(ref RecvBuf, RecvBuf.Length, MsgSer2.GetType(), ref objMsgSer2);
                            MsgSer2 = (MHAL_DHSP_SER_FIRMWARE)objMsgSer2;
                            MsgSer.msg.MHAL_hdr = MsgSer2.msg.MHAL_hdr;
                            MsgSer.msg.MHAL_msg.fwupdate = MsgSer2.msg.fwupdate;
                            MsgSer.MHAL_msgType = MsgSer2.MHAL_msgType;
                            MsgSer.MHAL_signature = MsgSer2.MHAL_signature;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;
                        // INTERROGATE has no fixed-size form here; it is decoded only in the bulk
                        // branch, so in this branch it ends in the error result together with
                        // every unlisted type.
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE:
                        default:
                            eRC = eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE_SIZE;
                            return (eRC);
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_RF_OFF:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_RF_ON:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_VERIFY:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_ENDPOINT_ACK:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_XSTATUS:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_LOCK_TRANS_PENDING:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_ONLINE:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_OFFLINE:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_UNKNOWN:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_RF_ON:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_RF_OFF:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_ADDED:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK_ACK:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UN_JOIN:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UN_JOIN_ACK:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UNDELIVERED_MESSAGE:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_RENEW_HUB_IP_MESSAGE:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_PING_HUB:
                            // Shared decode step reached by all the cases above through goto case,
                            // and directly by the types listed with it.
                            objMsgType = MsgSer;
                            DeSerialize(ref RecvBuf, RecvBuf.Length, MsgSer.GetType(), ref objMsgType);
                            MsgSer = (MHAL_DHSP_SER)objMsgType;
                            // Only msg, type and signature are copied; the bulk branch of the
                            // union keeps the default created when the union was replaced.
                            AGMsg.MHAL_msg.msg = MsgSer.msg;
                            AGMsg.MHAL_msgType = MsgSer.MHAL_msgType;
                            AGMsg.MHAL_signature = MsgSer.MHAL_signature;
                            break;
                    }
                }
                else
                {
                    // Bulk buffers, longer than M_DHSP_MSG_SIZE, each get a type-specific layout
                    // that is decoded and then copied into the bulk branch of the union.
                    switch(eMsgType)
                    {
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE:
                            {
                                MHAL_DHSP_BULK_SER_AUDITS MsgSer = new MHAL_DHSP_BULK_SER_AUDITS();

                                MsgSer.msg.MHAL_hdr = new MHAL_HEADER();

                                MsgSer.msg = new MHAL_DHSP_BULK_AUDITS();

                                MsgSer.msg.auditData = new MHAL_AUDITDATA();
                                // Eighteen audit records, each with a 22-byte buffer, are
                                // allocated before the call, so the object given to DeSerialize
                                // already carries arrays of these sizes.
                                MsgSer.msg.auditData.records = new MHAL_AUDITREC[18];
                                for (int x = 0; x < 18; x++)
                                {
                                    MsgSer.msg.auditData.records[x].rec = new byte[22];
                                }

                                object objMsgSer = MsgSer;
                                DeSerialize(ref RecvBuf, RecvBuf.Length, MsgSer.GetType(), ref objMsgSer);
                                MsgSer = (MHAL_DHSP_BULK_SER_AUDITS)objMsgSer;

                                AGMsg.MHAL_msg.bulk.MHAL_hdr = MsgSer.msg.MHAL_hdr;
                                AGMsg.MHAL_msg.bulk.MHAL_msg.auditData = MsgSer.msg.auditData;
                                AGMsg.MHAL_msgType = MsgSer.MHAL_msgType;
                                AGMsg.MHAL_signature = MsgSer.MHAL_signature;
                                break;
                            }
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS:
                            {
                                MHAL_DHSP_BULK_SER_DEVICES MsgSer = new MHAL_DHSP_BULK_SER_DEVICES();

                                MsgSer.msg.MHAL_hdr = new MHAL_HEADER();

                                MsgSer.msg = new MHAL_DHSP_BULK_DEVICES();

                                MsgSer.msg.devStatus = new MHAL_DEVICE_STATUS();
                                // Thirty-two device entries are allocated up front, in the same
                                // way as the audit records above.
                                MsgSer.msg.devStatus.deviceInfo = new MHAL_DEVICE_INFO[32];

                                object objMsgSer = MsgSer;
                                DeSerialize(ref RecvBuf, RecvBuf.Length, MsgSer.GetType(), ref objMsgSer);
                                MsgSer = (MHAL_DHSP_BULK_SER_DEVICES)objMsgSer;

                                AGMsg.MHAL_msg.bulk.MHAL_hdr = MsgSer.msg.MHAL_hdr;
                                AGMsg.MHAL_msg.bulk.MHAL_msg.devStatus = MsgSer.msg.devStatus;
                                AGMsg.MHAL_msgType = MsgSer.MHAL_msgType;
                                AGMsg.MHAL_signature = MsgSer.MHAL_signature;
                                break;
                            }
                        // This type also appears in the fixed-size switch; which layout is used
                        // depends only on the buffer length.
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_XSTATUS:
                            {
                                MHAL_DHSP_SER_FIRMWARE_XSTATUS MsgSer = new MHAL_DHSP_SER_FIRMWARE_XSTATUS();

                                MsgSer.msg.MHAL_hdr = new MHAL_HEADER();
                                MsgSer.msg = new MHAL_DHSP_BULK_FIRMWARE_XSTATUS();
                                MsgSer.msg.firmwareXStatus = new MHAL_FIRMWARE_XSTATUS();
                                // Ten extended version entries are allocated before decoding.
                                MsgSer.msg.firmwareXStatus.data = new MHAL_LOCK_XVERSION[10];

                                object objMsgSer = MsgSer;
                                DeSerialize(ref RecvBuf, RecvBuf.Length, MsgSer.GetType(), ref objMsgSer);
                                MsgSer = (MHAL_DHSP_SER_FIRMWARE_XSTATUS)objMsgSer;

                                AGMsg.MHAL_msg.bulk.MHAL_hdr = MsgSer.msg.MHAL_hdr;
                                AGMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus = MsgSer.msg.firmwareXStatus;
                                AGMsg.MHAL_msgType = MsgSer.MHAL_msgType;
                                AGMsg.MHAL_signature = MsgSer.MHAL_signature;
                                break;
                            }
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_META_ATTRIBUTS:
                            {

                                MHAL_DHSP_SER_METADATA_ATTRIBUTS MsgSer = new MHAL_DHSP_SER_METADATA_ATTRIBUTS();

                                MsgSer.msg.MHAL_hdr = new MHAL_HEADER();

                                MsgSer.msg = new MHAL_DHSP_BULK_METADATA_ATTRIBUTS();

                                // The extended message body starts after both XDHSP header parts;
                                // the 36-byte offset is added to this position below.
                                int iXDHSP_MSG_START_POS = XDHSP.M_XDHSP_HEADER_SIZE + XDHSP.M_XDHSP_HEADER_SIZE_EXTENDED;
                                int iDataLength = 36;
                                object objMsgSer = MsgSer;
                                // Only the first 36 bytes are decoded into the MHAL layout, giving
                                // header, type and signature; no metadata payload is copied into
                                // the AGMsg union.
                                DeSerialize(ref RecvBuf, iDataLength, MsgSer.GetType(), ref objMsgSer);
                                MsgSer = (MHAL_DHSP_SER_METADATA_ATTRIBUTS)objMsgSer;

                                AGMsg.MHAL_msg.bulk.MHAL_hdr = MsgSer.msg.MHAL_hdr;
                                AGMsg.MHAL_msgType = MsgSer.MHAL_msgType;
                                AGMsg.MHAL_signature = MsgSer.MHAL_signature;

                                byte[] XBuffer = new byte[XDHSP.M_XDHSP_HEADER_SIZE + 412];

                                int iStart = 0;
                                int i;
                                // XBuffer is built from two pieces: first the bytes from offset 36
                                // up to M_XDHSP_HEADER_SIZE, then, continuing at the same XBuffer
                                // position, bytes from iXDHSP_MSG_START_POS plus 36 onward. If
                                // M_XDHSP_HEADER_SIZE is 36 or less, the first loop copies
                                // nothing.
                                for (i = iDataLength; i < XDHSP.M_XDHSP_HEADER_SIZE && i < RecvBuf.Length; i++, iStart++)
                                {
                                    XBuffer[iStart] = RecvBuf[i];
                                }
                                i = iXDHSP_MSG_START_POS + iDataLength;
                                // Copying stops once 412 bytes have been written in total across
                                // both loops, or when the received buffer runs out; any XBuffer
                                // bytes not written stay zero.
                                for (; iStart < 412 && i < RecvBuf.Length; i++, iStart++)
                                {
                                    XBuffer[iStart] = RecvBuf[i];
                                }

                                // The field is replaced before the decode, so a failed decode
                                // still discards the previous metadata message and leaves a fresh
                                // one for the VIP properties. TransactionID is updated only when
                                // the decode succeeds.
                                M_XDHSP_Obj = new M_XDHSP();
                                if (M_XDHSP_Obj.DeSerialize(XBuffer, false))
                                {
                                    XDHSP Msg = M_XDHSP_Obj.GetMessage();
                                    TransactionID = Msg.TransactionID;
                                }
                                break;
                            }
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS:
                            {
                                MHAL_DHSP_SER_FIRMWARE_STATUS MsgSer = new MHAL_DHSP_SER_FIRMWARE_STATUS();

                                MsgSer.msg.MHAL_hdr = new MHAL_HEADER();
                                MsgSer.msg = new MHAL_DHSP_BULK_FIRMWARE_STATUS();
                                MsgSer.msg.firmwareStatus = new MHAL_FIRMWARE_STATUS();
                                // Thirty-two lock version entries are allocated before decoding.
                                MsgSer.msg.firmwareStatus.data = new MHAL_LOCK_VERSION[32];

                                object objMsgSer = MsgSer;
                                DeSerialize(ref RecvBuf, RecvBuf.Length, MsgSer.GetType(), ref objMsgSer);
                                MsgSer = (MHAL_DHSP_SER_FIRMWARE_STATUS)objMsgSer;

                                AGMsg.MHAL_msg.bulk.MHAL_hdr = MsgSer.msg.MHAL_hdr;
                                AGMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus = MsgSer.msg.firmwareStatus;
                                AGMsg.MHAL_msgType = MsgSer.MHAL_msgType;
                                AGMsg.MHAL_signature = MsgSer.MHAL_signature;
                                break;
                            }
                        // Both message types share the hub statistics layout, and both land in
                        // hubSTATSStatus.
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_GET_LOCK_STATS:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_GET_HUB_INFO:
                            {
                                MHAL_DHSP_SER_HUBSTATS_STATUS MsgSer = new MHAL_DHSP_SER_HUBSTATS_STATUS();

                                MsgSer.msg.MHAL_hdr = new MHAL_HEADER();

                                MsgSer.msg = new MHAL_DHSP_BULK_HUBSTATS_STATUS();

                                MsgSer.msg.hubStatsStatus = new MHAL_HUBSTATS_STATUS();
                                // Thirty-two lock statistics entries are allocated before
                                // decoding.
                                MsgSer.msg.hubStatsStatus.data = new MHAL_LOCK_STATS[32];

                                object objMsgSer = MsgSer;
                                DeSerialize(ref RecvBuf, RecvBuf.Length, MsgSer.GetType(), ref objMsgSer);
                                MsgSer = (MHAL_DHSP_SER_HUBSTATS_STATUS)objMsgSer;

                                AGMsg.MHAL_msg.bulk.MHAL_hdr = MsgSer.msg.MHAL_hdr;
                                AGMsg.MHAL_msg.bulk.MHAL_msg.hubSTATSStatus = MsgSer.msg.hubStatsStatus;
                                AGMsg.MHAL_msgType = MsgSer.MHAL_msgType;
                                AGMsg.MHAL_signature = MsgSer.MHAL_signature;
                                break;
                            }
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB:
                            {
                                MHAL_DHSP_BULK_SER_HUB_COMMISSION MsgSer = new MHAL_DHSP_BULK_SER_HUB_COMMISSION();

                                MsgSer.msg.MHAL_hdr = new MHAL_HEADER();

                                MsgSer.msg = new MHAL_DHSP_BULK_HUB_COMMISSION();

                                MsgSer.msg.hubCommission = new MHAL_HUB_COMMISSION();

                                object objMsgSer = MsgSer;
                                DeSerialize(ref RecvBuf, RecvBuf.Length, MsgSer.GetType(), ref objMsgSer);
                                MsgSer = (MHAL_DHSP_BULK_SER_HUB_COMMISSION)objMsgSer;

                                AGMsg.MHAL_msg.bulk.MHAL_hdr = MsgSer.msg.MHAL_hdr;
                                // The decoded hubCommission block is stored in the union member
                                // named commData.
                                AGMsg.MHAL_msg.bulk.MHAL_msg.commData = MsgSer.msg.hubCommission;
                                AGMsg.MHAL_msgType = MsgSer.MHAL_msgType;
                                AGMsg.MHAL_signature = MsgSer.MHAL_signature;
                                break;
                            }
                        // Any other type sent as a bulk-sized buffer is rejected; the union was
                        // already replaced at this point.
                        default:
                            eRC = eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE_SIZE;
                            return (eRC);
                    }
                }
                // Reached only through a break from one of the two switches, after a successful
                // decode and copy.
                eRC = eCM_DHSP_ErrorCodes.DHSP_VALID;
            }
            catch (Exception exY)
            {
                // Any failure, including a DeSerialize exception, an index past the buffer end or
                // a null buffer, is logged and turned into a return code.
                LogExceptionMsg(exY);
                return (eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING);
            }

            return (eRC);
        }
        private bool IsDHSPMsg(byte[] RecvBuf)
        {
            // Exact equality: a buffer one byte longer than M_DHSP_MSG_SIZE already counts as
            // bulk. A shorter one also returns false, but DeSerializeMsg rejects those before
            // calling this.
            if (RecvBuf.Length == M_DHSP_MSG_SIZE)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Reads the message type as a little-endian UInt32 from bytes 0 to 3; for example, 0A 00
        /// 00 00 gives 10. Values at or above MHAL_MSG_CLASS_LAST, buffers shorter than four bytes
        /// and null buffers all yield MHAL_MSG_CLASS_LAST, the latter two through the logged
        /// exception.
        /// </summary>
        public static eMHAL_MSG_TYPE GetMessageType(byte[] RecvBuf)
        {
            try
            {
                UInt32 MsgType;

                MsgType = (UInt32)((RecvBuf[3]) << 24);
                MsgType |= (UInt32)((RecvBuf[2]) << 16);
                MsgType |= (UInt32)((RecvBuf[1]) << 8);
                MsgType |= (UInt32)(RecvBuf[0]);
                if(MsgType >= (UInt32)eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LAST)
                {
                    return eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LAST;
                }
                return (eMHAL_MSG_TYPE)System.Enum.ToObject(typeof(eMHAL_MSG_TYPE), MsgType);
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LAST;
        }
        /// <summary>
        /// Same decode as GetMessageType, but the four type bytes start after an
        /// MHAL_DHSP_EXT_HEADER, at an offset equal to its marshaled size. A buffer too short for
        /// that offset plus four bytes returns MHAL_MSG_CLASS_LAST.
        /// </summary>
        public static eMHAL_MSG_TYPE GetMessageTypeExt(byte[] RecvBuf)
        {
            try
            {
                UInt32 MsgType;
                MHAL_DHSP_EXT_HEADER MsgType_Offset = new MHAL_DHSP_EXT_HEADER();

                MsgType = (UInt32)((RecvBuf[3 + System.Runtime.InteropServices.Marshal.SizeOf(MsgType_Offset)]) << 24);
                MsgType |= (UInt32)((RecvBuf[2 + System.Runtime.InteropServices.Marshal.SizeOf(MsgType_Offset)]) << 16);
                MsgType |= (UInt32)((RecvBuf[1 + System.Runtime.InteropServices.Marshal.SizeOf(MsgType_Offset)]) << 8);
                MsgType |= (UInt32)(RecvBuf[System.Runtime.InteropServices.Marshal.SizeOf(MsgType_Offset)]);
                if (MsgType >= (UInt32)eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LAST)
                {
                    return eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LAST;
                }
                return (eMHAL_MSG_TYPE)System.Enum.ToObject(typeof(eMHAL_MSG_TYPE), MsgType);
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LAST;
        }
        //
        // Method to decode the Message type from a MHAL_DHSP
        //
        private eMHAL_MSG_TYPE GetMessageType(MHAL_DHSP aMsg)
        {
            // Unlike the byte-array overloads, this returns the stored type as it is, with no
            // range check.
            return (aMsg.MHAL_msgType);
        }
        //
        // Method to convert the Messenger large integer seconds value to a C# datetime value.
         public static DateTime ConvertToDateTime(UInt32 uiDate)
        {
            // January 1, 1970 is the default
            DateTime utcTime = new DateTime(1970, 1, 1,0,0,0, DateTimeKind.Utc);
             // Add 10 years to Jan 1, 1970 to get Jan 1, 1980 which is the begin of the MHAL DHSP Epoch
            utcTime = utcTime.AddSeconds((10 * 365 + 2) * 24 * 3600);
            // The epoch shift is 3652 days, ten 365-day years plus two leap days, which is
            // 315,532,800 seconds. uiDate is then added as seconds, so a uiDate of 86400 lands
            // exactly one day after the epoch start.
            try
            {
                    
                utcTime = utcTime.AddSeconds(Convert.ToUInt32(uiDate)); 
                return (utcTime);
            }
            catch (Exception ex)
            {
                // On an exception, the epoch start itself is returned, because the failed
                // AddSeconds leaves utcTime unchanged.
                LogExceptionMsg(ex);
            }
            return (utcTime);
        }
        //
        // Method to convert the C# datetime to the large integer saved in messenger messages.
        //
        public static UInt32 ConvertDateTimeToMessenger(DateTime dtValue)
        {
            // Reverses ConvertToDateTime: the epoch shift is subtracted, and the remaining ticks
            // since the 1970 UTC origin become whole seconds. For example, a value one day after
            // the messenger epoch start gives 86400. The Kind of dtValue is not consulted, so its
            // ticks are used as they stand.
            try
            {
                DateTime dtIn = dtValue;

                DateTime dtJan1_1970 = new DateTime(1970, 1, 1,0,0,0,DateTimeKind.Utc);
                dtIn = dtIn.AddSeconds(-((10 * 365 + 2) * 24 * 3600));        
                TimeSpan dtSpan = new TimeSpan(dtIn.Ticks - dtJan1_1970.Ticks);
                // The cast drops fractional seconds, so 1.9 seconds past the epoch start becomes
                // 1.
                return (UInt32)dtSpan.TotalSeconds;
            }
            catch (Exception ex)
            {
                // Failures are logged and reported as 0, the same value the epoch start itself
                // converts to.
                LogExceptionMsg(ex);
            }
            return (0);
        }
        //
        // Method to handle an actual response from the Cell Phone Shared module
        //
        private byte[] DeserializeXMLDHSP(byte[] buffer)
        {
            string result = string.Empty;

            try
            {
                int c = buffer.Length;

                // The whole buffer is decoded as UTF-8 text and parsed as XML; a parse error, like
                // every failure below, yields null instead of an exception.
                using (StringReader reader = new StringReader(Encoding.UTF8.GetString(buffer, 0, c).ToString()))
                {
                    XPathDocument data = new XPathDocument(reader);
                    XPathNavigator node = data.CreateNavigator().SelectSingleNode("c4soap");

                    // The result attribute must read as boolean true. If it is missing, the null
                    // node throws and the catch returns null.
                    if (node != null && node.SelectSingleNode("@result").ValueAsBoolean)
                    {
                        // Only the first child is checked, and it must be named DHSP.
                        if (node.MoveToFirstChild() && node.LocalName == "DHSP")
                        {
                            // The child's markup is parsed again into an XmlDocument to read its
                            // value attribute, whose base64 text becomes the returned bytes. A
                            // missing attribute or invalid base64 also ends in null.
                            string base64Data = new XmlDocument
                            {
                                InnerXml = node.OuterXml
                            }.DocumentElement.Attributes["value"].Value;

                            return Convert.FromBase64String(base64Data);
                        }
                    }
                }
                return (null);
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Extracts base64 bytes from a request envelope by walking a fixed path of child and
        /// sibling moves below the c4soap element.
        /// </summary>
        private byte[] DeserializeXMLDHSPRequest(byte[] buffer)
        {
            string result = string.Empty;

            try
            {
                int c = buffer.Length;

                using (StringReader reader = new StringReader(Encoding.UTF8.GetString(buffer, 0, c).ToString()))
                {
                    XPathDocument data = new XPathDocument(reader);
                    XPathNavigator node = data.CreateNavigator().SelectSingleNode("c4soap");

                    // Each move must succeed in turn; the chain stops at the first failed move,
                    // and the method then returns null. Because the positions are fixed, an extra
                    // or missing node along the path changes where the walk ends.
                    if (node != null && node.MoveToFirstChild() && node.MoveToNext() && node.MoveToFirstChild() && node.MoveToFirstChild() && node.MoveToNext() && node.MoveToFirstChild() && node.MoveToFirstChild() && node.MoveToNext() && node.MoveToFirstChild() && node.MoveToFirstChild())
                    {
                        // The OuterXml of the final node is decoded as base64. If that node is an
                        // element rather than text, its markup is not valid base64, and the catch
                        // returns null.
                        return Convert.FromBase64String(node.OuterXml);
                    }
                }
                return (null);
            }
            catch (Exception)
            {
                return null;
            }
        }
        //
        // Methods specific to VIP messages
        //
        public DateTime VIPExpireAt
        {
            // Only a VIP command carries an expiry; events, other classes and a null M_XDHSP_Obj
            // all give DateTime.MinValue.
            get
            {
                if(M_XDHSP_Obj != null)
                {
                    switch(M_XDHSP_Obj.GetMessageClass())
                    {
                        case eMessageClass.VIPMessageEvent:
                            {
                                break;
                            }
                        case eMessageClass.VIPMessageCommand:
                            {
                                XDHSP_MessengerVIPCommand VIPCmd = (XDHSP_MessengerVIPCommand)M_XDHSP_Obj.GetMessage();
                                return VIPCmd.ExpireAt;
                            }
                    }
                }
                return DateTime.MinValue;
            }
            set {
                // The setter writes only into a VIP command message; for any other class, or a
                // null object, the value is dropped without notice.
                if(M_XDHSP_Obj != null)
                {
                    if (M_XDHSP_Obj.GetMessageClass() == eMessageClass.VIPMessageCommand)
                    {
                        XDHSP_MessengerVIPCommand VIPCmd = (XDHSP_MessengerVIPCommand)M_XDHSP_Obj.GetMessage();
                        VIPCmd.ExpireAt = value;
                        return;
                    }
                }
            }
        }
        /// <summary>
        /// Key data of a VIP command. It reads as null for delete commands, for events and for a
        /// null metadata object.
        /// </summary>
        public byte[] VIP_KEY_UPDATE_Data
        {
            get
            {
                if (M_XDHSP_Obj != null)
                {
                    switch (M_XDHSP_Obj.GetMessageClass())
                    {
                        case eMessageClass.VIPMessageEvent:
                            {
                                break;
                            }
                        case eMessageClass.VIPMessageCommand:
                            {
                                XDHSP_MessengerVIPCommand VIPCmd = (XDHSP_MessengerVIPCommand)M_XDHSP_Obj.GetMessage();
                                if (VIPCmd.VIPCommand == XDHSP_MessengerVIPCommand.eVIPCommand.VIPCmdDelete)
                                {
                                    return null;
                                }
                                return VIPCmd.KeyData;
                            }
                    }
                }
                return null;
            }
            set
            {
                if (M_XDHSP_Obj != null)
                {
                    if (M_XDHSP_Obj.GetMessageClass() == eMessageClass.VIPMessageCommand)
                    {
                        XDHSP_MessengerVIPCommand VIPCmd = (XDHSP_MessengerVIPCommand)M_XDHSP_Obj.GetMessage();
                        // Delete commands keep their key data, and the assigned value is ignored.
                        if(VIPCmd.VIPCommand != XDHSP_MessengerVIPCommand.eVIPCommand.VIPCmdDelete)
                        {
                            VIPCmd.KeyData = value;
                        }
                        return;
                    }
                }
            }
        }
        /// <summary>
        /// Key-used data exists only on VIP events; commands, other classes and a null object give
        /// null, and the setter ignores them.
        /// </summary>
        public byte[] VIP_KEY_USED_Data
        {
            get
            {
                if (M_XDHSP_Obj != null)
                {
                    switch (M_XDHSP_Obj.GetMessageClass())
                    {
                        case eMessageClass.VIPMessageEvent:
                            {
                                if (M_XDHSP_Obj.GetMessageClass() == eMessageClass.VIPMessageEvent)
                                {
                                    XDHSP_MessengerVIPEvent VIPEvt = (XDHSP_MessengerVIPEvent)M_XDHSP_Obj.GetMessage();
                                    return VIPEvt.KeyData; 
                                }
                                return null;
                            }
                        case eMessageClass.VIPMessageCommand:
                            {
                                break;
                            }
                    }
                }
                return null;
            }
            set
            {
                if (M_XDHSP_Obj != null)
                {
                    switch (M_XDHSP_Obj.GetMessageClass())
                    {
                        case eMessageClass.VIPMessageEvent:
                            {
                                if (M_XDHSP_Obj.GetMessageClass() == eMessageClass.VIPMessageEvent)
                                {
                                    XDHSP_MessengerVIPEvent VIPEvt = (XDHSP_MessengerVIPEvent)M_XDHSP_Obj.GetMessage();
                                    VIPEvt.KeyData = value;
                                }
                                break;
                            }
                        case eMessageClass.VIPMessageCommand:
                            {
                                break;
                            }
                    }
                }
            }
        }
        /// <summary>
        /// Exposes the current metadata message object directly; it is null until something assigns
        /// M_XDHSP_Obj.
        /// </summary>
        public M_XDHSP MetaDataMessage
        {
            get
            {
                return (M_XDHSP_Obj);
            }
        }
        /// <summary>
        /// Replaces any existing metadata message with a new one of the given class, which the VIP
        /// properties then read and write.
        /// </summary>
        public void CreateXMetaMsgClass(eMessageClass aXClass)
        {
            M_XDHSP_Obj = new M_XDHSP(aXClass);
        }
    }
}
