/*
 * Converts MHAL_DHSP messages into byte buffers for sending, and reads an extended header back out
 * of received bytes. SerializeMsg sends bulk types to SerializeBulkMsg, which copies the header
 * and one payload into a wrapper struct chosen by type. Other types are copied, one union member
 * at a time, into MHAL_DHSP_SER. The metadata bulk type also stamps gateway, time, TTL and device
 * fields taken from this instance onto the MetaDataMessage message, checks its class, and appends
 * its serialized content after the marshaled struct. Every method reports through
 * eCM_DHSP_ErrorCodes, and any exception is logged and reported as INVALID_MESSAGE_MARSHALING.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;


namespace Symelor.Wireless.BLayer.WirelessTools
{
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable, IDHSP
    {
        /// <summary>
        /// Builds the wire form of a bulk message by picking a wrapper struct from
        /// AGMsg.MHAL_msgType, copying the signature, type, bulk header and the matching payload
        /// into it, and marshaling it into SendBuf. It returns DHSP_VALID on success and
        /// INVALID_MESSAGE_TYPE for a type with no case here. SendBuf is replaced only on paths
        /// that reach a Serialize call; the early returns leave the caller's buffer untouched.
        /// </summary>
        private eCM_DHSP_ErrorCodes SerializeBulkMsg(ref MHAL_DHSP AGMsg, ref byte[] SendBuf)
        {
            try
            {
                switch (AGMsg.MHAL_msgType)
                {
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE:
                        {

                            // Every non-metadata case follows this pattern. The length passed to
                            // Serialize is the unmanaged size from Marshal.SizeOf, so the buffer
                            // length follows the struct layout and not how much of the payload is
                            // actually filled.
                            MHAL_DHSP_BULK_SER_AUDITS RMsg = new MHAL_DHSP_BULK_SER_AUDITS();

                            RMsg.MHAL_signature = AGMsg.MHAL_signature;
                            RMsg.msg = new MHAL_DHSP_BULK_AUDITS();
                            RMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                            // Header and payload are read from the bulk view of AGMsg.MHAL_msg,
                            // while SerializeMsg reads the msg view instead.
                            RMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                            RMsg.msg.auditData = AGMsg.MHAL_msg.bulk.MHAL_msg.auditData;

                            SendBuf = Serialize(RMsg, Marshal.SizeOf(RMsg));
                        }
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS:
                        {

                            MHAL_DHSP_BULK_SER_DEVICES RMsg = new MHAL_DHSP_BULK_SER_DEVICES();                       

                            RMsg.MHAL_signature = AGMsg.MHAL_signature;
                            RMsg.msg = new MHAL_DHSP_BULK_DEVICES();
                            RMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                            RMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                            RMsg.msg.devStatus = AGMsg.MHAL_msg.bulk.MHAL_msg.devStatus;

                            SendBuf = Serialize(RMsg, Marshal.SizeOf(RMsg));
                        }
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB:
                        {
                            MHAL_DHSP_BULK_SER_HUB_COMMISSION RMsg = new MHAL_DHSP_BULK_SER_HUB_COMMISSION();

                            RMsg.MHAL_signature = AGMsg.MHAL_signature;
                            RMsg.msg = new MHAL_DHSP_BULK_HUB_COMMISSION();
                            RMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                            RMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                            RMsg.msg.hubCommission = AGMsg.MHAL_msg.bulk.MHAL_msg.commData;

                            SendBuf = Serialize(RMsg, Marshal.SizeOf(RMsg));
                        }
                        break;

                        // Hub-info and lock-stats requests share one wrapper struct and one
                        // payload field, so both produce buffers of identical size and shape; only
                        // MHAL_msgType tells them apart.
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_GET_HUB_INFO:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_GET_LOCK_STATS:
                        {
                            MHAL_DHSP_SER_HUBSTATS_STATUS RMsg = new MHAL_DHSP_SER_HUBSTATS_STATUS();

                            RMsg.MHAL_signature = AGMsg.MHAL_signature;
                            RMsg.msg = new MHAL_DHSP_BULK_HUBSTATS_STATUS();
                            RMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                            RMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                            RMsg.msg.hubStatsStatus = AGMsg.MHAL_msg.bulk.MHAL_msg.hubSTATSStatus;
                            SendBuf = Serialize(RMsg, Marshal.SizeOf(RMsg));

                        }
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS:
                        {
                            MHAL_DHSP_SER_FIRMWARE_STATUS RMsg = new MHAL_DHSP_SER_FIRMWARE_STATUS();

                            RMsg.MHAL_signature = AGMsg.MHAL_signature;
                            RMsg.msg = new MHAL_DHSP_BULK_FIRMWARE_STATUS();
                            RMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                            RMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                            RMsg.msg.firmwareStatus = AGMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus;
                            SendBuf = Serialize(RMsg, Marshal.SizeOf(RMsg));

                        }
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_XSTATUS:
                        {
                            MHAL_DHSP_SER_FIRMWARE_XSTATUS RMsg = new MHAL_DHSP_SER_FIRMWARE_XSTATUS();

                            RMsg.MHAL_signature = AGMsg.MHAL_signature;
                            RMsg.msg = new MHAL_DHSP_BULK_FIRMWARE_XSTATUS();
                            RMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                            RMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                            RMsg.msg.firmwareXStatus = AGMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus;
                            SendBuf = Serialize(RMsg, Marshal.SizeOf(RMsg));

                        }
                        break;

                    // Unlike the other cases, this one adds content beyond the struct: it fills
                    // the metadata message with values from this instance and appends that
                    // message's serialized bytes after the marshaled wrapper.
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_META_ATTRIBUTS:                        
                        {
                            MHAL_DHSP_SER_METADATA_ATTRIBUTS RMsg = new MHAL_DHSP_SER_METADATA_ATTRIBUTS();

                            RMsg.MHAL_signature = AGMsg.MHAL_signature;
                            RMsg.msg = new MHAL_DHSP_BULK_METADATA_ATTRIBUTS();
                            RMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                            RMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                            
                            // These field assignments run before the class check further down, so
                            // they are made even when that check then rejects the message.
                            XDHSP MetaDHSP = MetaDataMessage.GetMessage();

                            MetaDHSP.TransactionID = this.TransactionID;
                            MetaDHSP.GatewayID = this.HubID;

                            // The gateway unique ID is six bytes. When HubMACAddress is known it
                            // is copied in, reusing an existing array if one is present; otherwise
                            // the array is filled with 0xFF. A MAC longer than the destination
                            // array makes CopyTo throw, and the catch below turns that into
                            // INVALID_MESSAGE_MARSHALING.
                            if (HubMACAddress != null)
                            {

                                if (MetaDHSP.GatewayUniqueID == null)
                                { 
                                    MetaDHSP.GatewayUniqueID = new byte[6];                            
                                }

                                HubMACAddress.CopyTo(MetaDHSP.GatewayUniqueID, 0);

                            }
                            else
                            {
                                MetaDHSP.GatewayUniqueID = new byte[6];                                        
                                for (int ai = 0; ai < 6; ai++)
                                {
                                    MetaDHSP.GatewayUniqueID[ai] = 0xFF;
                                }
                            }

                            MetaDHSP.MessageTime = dtMsgTimestamp;
                            
                            // Only the whole minutes of this span are used below, so seconds
                            // are dropped. A 90-second span gives 1 minute; a span of 1 day
                            // 2 hours gives 1560 minutes.
                            TimeSpan tsTTL = TimeSpan.FromTicks(dtMsgExpiryTimestamp.Ticks - dtMsgTimestamp.Ticks);

                            //TTL in minutes, taken from the whole minutes of the span
                            int iMinutes = (int)tsTTL.TotalMinutes;
                            // A span under one minute, or an expiry at or before the send time,
                            // yields zero; the floor of 1 keeps a zero TTL from ever being sent. A
                            // negative span gives a negative value and is not raised by this check.
                            if (iMinutes == 0)
                            {
                             iMinutes = 1;   
                            }
                            
                            // Convert.ToByte accepts only 0 to 255. A TTL above 255 minutes (4 h
                            // 15 min), such as 300, or a negative one throws OverflowException,
                            // which is caught below and reported as INVALID_MESSAGE_MARSHALING.
                            MetaDHSP.MessageTTL = Convert.ToByte(iMinutes);
                            MetaDHSP.Priority = 0xFF;

                            MetaDHSP.DeviceID = this.DeviceID;

                            // A DeviceID greater than zero marks the sender as a lock, and zero or
                            // a negative ID falls back to gateway. For example, DeviceID 12 gives
                            // Lock and 0 gives Gateway.
                            if (this.DeviceID > 0)
                            {
                                MetaDHSP.DeviceType = eDeviceTypes.Lock;
                            }
                            else
                            {
                                MetaDHSP.DeviceType = eDeviceTypes.Gateway;
                            }                                                      
                            
                            //Check if class request type is correct                       

                            if(IsMetaDataMessage() == false)
                            {
                                // A message class other than METADATA_REQUEST or METADATA_XML_DATA
                                // ends here, before SendBuf is written.
                                return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
                            }

                            //Get the size of the overhead                                               
                            int iMaxSizeOfOveread = XDHSP.M_XDHSP_HEADER_SIZE +
                                                    XDHSP.M_XDHSP_HEADER_SIZE_EXTENDED;

                            // iOffset only lengthens the output buffer. It does not move where the
                            // content is placed.
                            int iOffset = 36; //int-sec sending offset - on top of custome L4 header                        
                           
                            //Get serialized XML content
                            byte[] contentBuffer = MetaDataMessage.Serialize(false);

                            //Check if MetaDataMessage + xmlData + DLL overhead could fit inside DHSP4 message                      
                            if (contentBuffer.Length <= (iMaxSizeOfOveread + 412))
                            {
                                byte[] RBuf = Serialize(RMsg, Marshal.SizeOf(RMsg));
                                
                                // SendBuf has a fixed length of iMaxSizeOfOveread + 412 + iOffset
                                // whatever the actual content length is, so any bytes after the
                                // content stay zero.
                                SendBuf = new byte[iMaxSizeOfOveread + 412 + iOffset];
                                RBuf.CopyTo(SendBuf, 0);

                                // The content starts immediately after the marshaled wrapper, at
                                // offset RBuf.Length.
                                contentBuffer.CopyTo(SendBuf, RBuf.Length);
                            }
                            else
                            {
                                //Metadata is to big to fit together with overhead                           
                                return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE_SIZE;
                            }
                        }
                        break;

                    default:

                        // Types without a bulk layout are refused without building any buffer.
                        return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE;
                }

                return eCM_DHSP_ErrorCodes.DHSP_VALID;

            }
            catch (Exception ex)
            {
                // Any exception in building or copying, including TTL overflow or a MAC copy
                // failure, is logged here and falls through to the marshaling error code.
                LogExceptionMsg(ex);
            }
            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
        }

        /// <summary>
        /// Returns true only when MetaDataMessage reports METADATA_REQUEST or METADATA_XML_DATA;
        /// every other class returns false.
        /// </summary>
        private bool IsMetaDataMessage()
        {
            var class_ = MetaDataMessage.GetMessageClass();

            switch (class_)
            {
             case eMessageClass.METADATA_REQUEST:
             case eMessageClass.METADATA_XML_DATA:
             return true;
            }

            return false;

        }

        /// <summary>
        /// Marshals the extended header into SendBuf. It returns DHSP_VALID, or
        /// INVALID_MESSAGE_MARSHALING after logging if the marshaling throws.
        /// </summary>
        private eCM_DHSP_ErrorCodes SerializeExtendedHeader(ref MHAL_DHSP_EXT_HEADER ExtendedHdr, ref byte[] SendBuf) 
        {
            try
            {

                // A missing GuestStaffName is replaced with a 96-byte zero-filled array before
                // marshaling. Because the header is passed by ref, the caller's struct keeps this
                // new array.
                if (ExtendedHdr.GuestStaffName == null)
                {
                    ExtendedHdr.GuestStaffName = new byte[96];
                }

                SendBuf = Serialize(ExtendedHdr, Marshal.SizeOf(ExtendedHdr));

                return eCM_DHSP_ErrorCodes.DHSP_VALID;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
        }

        /// <summary>
        /// Serializes any message type. Bulk types are handed to SerializeBulkMsg and its result is
        /// returned unchanged; the rest are wrapped in MHAL_DHSP_SER. eRetVal is only assigned on
        /// the bulk path.
        /// </summary>
        private eCM_DHSP_ErrorCodes SerializeMsg(ref MHAL_DHSP AGMsg, ref byte[] SendBuf)
        {
            eCM_DHSP_ErrorCodes eRetVal = eCM_DHSP_ErrorCodes.DHSP_VALID;
            try
            {
               
                // IsBulkMsg decides the route. FIRMWARE_XSTATUS has a case both in the bulk switch
                // and in the plain list below, so which one applies depends on what IsBulkMsg
                // returns for it.
                if (IsBulkMsg(AGMsg.MHAL_msgType))
                {
                    eRetVal = SerializeBulkMsg(ref AGMsg,ref SendBuf);
                    return eRetVal;
                }
                else
                {
                    MHAL_DHSP_SER RMsg = new MHAL_DHSP_SER();
                    RMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                    RMsg.MHAL_signature = AGMsg.MHAL_signature;
                    RMsg.msg = new MHAL_DHSP_MSG();
                    RMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.msg.MHAL_hdr;
                    // A fresh union is created here, so any member not copied by the case below
                    // keeps its default value in the output.
                    RMsg.msg.MHAL_msg = new MHAL_DHSP_MSG_UNION();

                    // C# does not allow fall-through between non-empty case sections. Each payload
                    // case therefore copies its one union member and then uses goto case to jump
                    // to the shared DEVICE_DEL section, which does the marshaling.
                    switch (AGMsg.MHAL_msgType)
                    {
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DATE_TIME:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_EVENT:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_SETLOCK_TIME:
                            RMsg.msg.MHAL_msg.dateTime = AGMsg.MHAL_msg.msg.MHAL_msg.dateTime;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE:
                            RMsg.msg.MHAL_msg.keyData = AGMsg.MHAL_msg.msg.MHAL_msg.keyData;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED:
                            RMsg.msg.MHAL_msg.keyUsed = AGMsg.MHAL_msg.msg.MHAL_msg.keyUsed;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN:
                            RMsg.msg.MHAL_msg.deviceAssign = AGMsg.MHAL_msg.msg.MHAL_msg.deviceAssign;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_ENDPOINT_ACK:
                            RMsg.msg.MHAL_msg.FWType = AGMsg.MHAL_msg.msg.MHAL_msg.FWType;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                       
                        // A hub IP renewal carries the same hubStart payload as reset and start.
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_RENEW_HUB_IP_MESSAGE:
                            RMsg.msg.MHAL_msg.hubStart = AGMsg.MHAL_msg.msg.MHAL_msg.hubStart;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_ERR:
                            RMsg.msg.MHAL_msg.hubError = AGMsg.MHAL_msg.msg.MHAL_msg.hubError;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_RESET:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START:
                            RMsg.msg.MHAL_msg.hubStart = AGMsg.MHAL_msg.msg.MHAL_msg.hubStart;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                          
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED:
                            RMsg.msg.MHAL_msg.hubCommissioningRequest = AGMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE:
                            RMsg.msg.MHAL_msg.fwupdate = AGMsg.MHAL_msg.msg.MHAL_msg.fwupdate;
                            goto case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL;

                        // INTERROGATE is accepted only on the bulk path; reaching it here, or any
                        // unlisted type, returns INVALID_MESSAGE_TYPE with SendBuf unchanged.
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE:
                        default:

                            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE;

                        // These types carry only the header and an empty union. The payload cases
                        // above also arrive here after copying their member.
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_RF_OFF:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_RF_ON:
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_VERIFY:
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
                        case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_PING_HUB:

                            // The buffer length is the unmanaged size of the whole MHAL_DHSP_SER,
                            // whichever union member was filled.
                            SendBuf = Serialize(RMsg, Marshal.SizeOf(RMsg));
                            return eCM_DHSP_ErrorCodes.DHSP_VALID;
                    }
                
                }

            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }
            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
        }

        /// <summary>
        /// Fills AExtHeaderMsg from RecvBuf. It returns DHSP_VALID, or INVALID_MESSAGE_MARSHALING
        /// after logging if DeSerialize throws.
        /// </summary>
        private eCM_DHSP_ErrorCodes DeSerializeExtendedHeader(ref byte[] RecvBuf, ref MHAL_DHSP_EXT_HEADER AExtHeaderMsg)
        {
            try
            {
                // The struct is boxed so that DeSerialize can fill it through a ref object. The
                // cast afterwards unboxes the filled copy back into the caller's ref parameter;
                // without that cast, the caller would keep its original values.
                object obj = AExtHeaderMsg;
                // The whole RecvBuf length is passed as the size, so the buffer is expected to
                // hold exactly the extended header.
                DeSerialize(ref RecvBuf, RecvBuf.Length, AExtHeaderMsg.GetType(), ref obj);
                AExtHeaderMsg = (MHAL_DHSP_EXT_HEADER)obj;

                return eCM_DHSP_ErrorCodes.DHSP_VALID;

            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }
            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
        }
    }
}
