/*
 * Decodes, edits and reports on the encrypted 17-byte key cards carried in CM_DHSP messages, and
 * formats message fields as readable text. Key bytes are turned into a string of same-coded
 * characters, decrypted by the crypto service's GetCard, and unpacked by ExtractKeyIndex,
 * ExtractUShort and ExtractDateTime; MakeKeyREF then joins the decoded fields into a reference
 * string. SetPassBitsOnSpecialLevelKey works the other way: it decrypts, changes flag bits,
 * recomputes the checksum, re-encrypts with SetCard and then sets level bits outside the encrypted
 * block. The MHAL response helpers wrap the base Serialize and DeSerialize, passing the marshaled
 * size, and Init resets the per-message header state.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable, IDHSP
    {
        /// <summary>
        /// Seconds from the 1970 epoch to the start of 1980 (3652 days of 86400 seconds);
        /// ExtractEpochTime adds it so a count that starts at 1980 can be placed on the 1970-based
        /// clock.
        /// </summary>
        public static UInt32 EPOCH_UNIX_TIME_OFFSET_1980 = 315532800;

        #region Public methods

        /// <summary>
        /// Builds a multi-line dump of only the fields that belong to the current eMessageType.
        /// Message types with no payload fields print "None", a type not listed adds nothing, and
        /// the trailer is still appended after the switch. Some cases end lines with "\r\n" and
        /// others with "\n".
        /// </summary>
        public string GetSpecificTextMessage()
        {
            string sMsg = string.Empty;

            switch (this.eMessageType)
            {
                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED:

                    {
                        eLockEventTypes eLockEvent;

                        // The cast accepts any value; if LockEvent matches no eLockEventTypes
                        // member, ToString prints the number rather than a name, and the raw hex
                        // that follows is shown either way.
                        eLockEvent = (eLockEventTypes)this.LockEvent;

                        // Example: LockEvent 26 gives " -> 0x0000001a", eight lowercase hex digits
                        // padded with zeros.
                        sMsg += ("MHAL Lock Event: " + eLockEvent.ToString() + String.Format(" -> 0x{0:x8}", this.LockEvent) + "\r\n");
                        sMsg += ("New Key Time: " + this.dtKeyUsed_NewTimestamp.ToString() + "\r\n");
                        sMsg += ("Used Time: " + this.dtKeyUsed_UsedTimestamp.ToString() + "\r\n");
                        sMsg += ("Property ID: " + this.KeyUsed_PropertyID.ToString() + "\r\n");
                        // The index is shown as four lowercase hex digits, so an index of 2576
                        // prints as "0x0a10".
                        sMsg += ("Key Index: 0x" + String.Format("{0:x4}", this.KeyUsed_Index) + "\r\n");
                        sMsg += ("Key Sequence: " + this.KeyUsed_Seq.ToString() + "\r\n");
                        sMsg += ("Key Level: " + this.KeyUsed_Level.ToString() + "\r\n");
                        sMsg += ("Key ID: " + this.KeyUsed_ID.ToString() + "\r\n");
                        sMsg += ("Key Type: " + this.KeyUsed_Type.ToString() + "\r\n");
                        sMsg += ("Key Error: " + this.KeyUsed_Err.ToString() + "\r\n");
                        sMsg += ("Message Sequence: " + this.KeyUsed_MsgSeq.ToString() + "\r\n");
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_ERR:
                    {
                        sMsg += ("Hub Error : " + this.eHubErrorCode.ToString() + "\n");
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START:
                    {
                        string sHubMac = string.Empty;

                        sMsg += ("Hub IP Address: " + this.HubStartIP.ToString() + "\n");
                        sMsg += ("Hub Port: " + this.HubStartHubPort.ToString() + "\n");

                        // Formats the first six bytes as colon-separated two-digit lowercase hex
                        // pairs, e.g. "0a:1b:2c:3d:4e:5f"; an array shorter than six bytes throws
                        // IndexOutOfRangeException, and this method does not catch it.
                        sHubMac = string.Format("{0:x2}:", this.HubMACAddress[0]);
                        sHubMac += string.Format("{0:x2}:", this.HubMACAddress[1]);
                        sHubMac += string.Format("{0:x2}:", this.HubMACAddress[2]);
                        sHubMac += string.Format("{0:x2}:", this.HubMACAddress[3]);
                        sHubMac += string.Format("{0:x2}:", this.HubMACAddress[4]);
                        sHubMac += string.Format("{0:x2}", this.HubMACAddress[5]);

                        sMsg += "MAC Address: " + sHubMac + "\n";
                        sMsg += ("External ID: " + this.HubStartExternalID.ToString() + "\n");
                        sMsg += ("Property ID: " + this.HubStartPropertyID.ToString() + "\n");
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_ENDPOINT_ACK:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_RF_ON:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_RF_OFF:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DATE_TIME:
                    {
                        sMsg += ("Current Time: " + this.SetGetHubTimeCurrentTime.ToString() + "\n");
                        sMsg += ("Date Time Event Mask: " + this.SetGetHubTimeDateTimeEventMask.ToString() + "\n");

                        // SetGetHubTimeSet is a raw byte compared against the two
                        // eMHAL_LOCK_TIME_SET values; any other value prints "Undetermined"
                        // instead of throwing.
                        if (this.SetGetHubTimeSet == (byte)eMHAL_LOCK_TIME_SET.MHAL_LOCK_TIME_SET)
                        {
                            sMsg += "Action: Set Time\n";
                        }
                        else if (this.SetGetHubTimeSet == (byte)eMHAL_LOCK_TIME_SET.MHAL_LOCK_TIME_GET)
                        {
                            sMsg += "Action: Get Time\n";
                        }
                        else
                        {
                            sMsg += "Action: Undetermined\n";
                        }
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_SETLOCK_TIME:
                    {
                        sMsg += ("Current Time: " + this.SetGetLockTimeCurrentTime.ToString() + "\n");
                        sMsg += ("Date Time Event Mask: " + this.SetGetLockTimeDateTimeEventMask.ToString() + "\n");

                        // Same set/get decoding as the hub time case, applied to the lock time
                        // fields.
                        if (this.SetGetLockTimeSet == (byte)eMHAL_LOCK_TIME_SET.MHAL_LOCK_TIME_SET)
                        {
                            sMsg += "Action: Set Time\n";
                        }
                        else if (this.SetGetLockTimeSet == (byte)eMHAL_LOCK_TIME_SET.MHAL_LOCK_TIME_GET)
                        {
                            sMsg += "Action: Get Time\n";
                        }
                        else
                        {
                            sMsg += "Action: Undetermined\n";
                        }
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB:
                    {
                        string sCommissionServerName = string.Empty;

                        sMsg += "Host IP: " + this.CommissionHostIP.ToString() + "\r\n";
                        sMsg += "Host Port: " + this.CommissionHostPort.ToString() + "\r\n";
                        sMsg += "Hub IP: " + this.CommissionHubIP.ToString() + "\r\n";
                        sMsg += "Hub Port: " + this.CommissionHubPort.ToString() + "\r\n";
                        sMsg += "Gateway IP: " + this.CommissionGatewayIP.ToString() + "\r\n";
                        sMsg += "Net Mask: " + this.CommissionNetMask.ToString() + "\r\n";
                        sMsg += "ZigBee Chanel Mask: 0x" + string.Format("{0:x8}", this.CommissionZigbeeChMask) + "\r\n";
                        sMsg += "Pan ID: 0x" + string.Format("{0:x4}", this.CommissionPanID) + "\r\n";
                        sMsg += "Tx Power: " + this.CommissionTxPower.ToString() + "\r\n";
                        sMsg += "Radio Channel: " + this.CommissionRadioChannel.ToString() + "\r\n";
                        sMsg += "Extended Pan ID: " + HexEncoder.ToString(this.CommissionExtendedPanID) + "\r\n";
                        sMsg += "Hub ID: " + this.CommissionHubID.ToString() + "\r\n";
                        sMsg += "Property Number: " + this.CommissionPropertyNumber.ToString() + "\r\n";
                        sMsg += "Event Mask: 0x" + string.Format("{0:x8}", this.CommissionEventMask) + "\r\n";
                        sMsg += "Device Status Refresh Rate: " + this.CommissionHubDeviceStatusRefreshRate.ToString() + "\r\n";
                        sMsg += "Commission MHAL Flags: 0x" + String.Format("{0:x2}", this.CommissionMHALFlags) + "\r\n";

                        
                        // Each byte becomes the char with the same code (0 to 255), so the name is
                        // read as single-byte text; every byte of the array, zero bytes included,
                        // becomes one character of the output.
                        for (int i = 0; i < this.CommissionMessengerServerName.Length; ++i)
                        {
                            sCommissionServerName += ((char)this.CommissionMessengerServerName[i]).ToString();
                        }

                        sMsg += "Messenger Server Name: " + sCommissionServerName + "\r\n";
                    }

                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED:
                    {
                        string sCommissionMACAddress = string.Empty;

                        sMsg += ("Hub IP Address: " + this.HubCommissioningRequestIPAddress.ToString() + "\n");
                        sMsg += ("Hub Port: " + this.HubCommissioningRequestHubPort.ToString() + "\n");

                        // Same six-pair hex MAC formatting as the hub start case, applied to the
                        // commissioning request address.
                        sCommissionMACAddress = string.Format("{0:x2}:", this.HubCommissioningRequestMACAddress[0]);
                        sCommissionMACAddress += string.Format("{0:x2}:", this.HubCommissioningRequestMACAddress[1]);
                        sCommissionMACAddress += string.Format("{0:x2}:", this.HubCommissioningRequestMACAddress[2]);
                        sCommissionMACAddress += string.Format("{0:x2}:", this.HubCommissioningRequestMACAddress[3]);
                        sCommissionMACAddress += string.Format("{0:x2}:", this.HubCommissioningRequestMACAddress[4]);
                        sCommissionMACAddress += string.Format("{0:x2}", this.HubCommissioningRequestMACAddress[5]);
                        
                        sMsg += "MAC Address: " + sCommissionMACAddress + "\n";
                        sMsg += ("Device ID: " + this.HubCommissioningRequestDeviceID.ToString() + "\n");
                        sMsg += ("External ID: " + this.HubCommissioningRequestExternalID.ToString() + "\n");
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UN_JOIN:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UN_JOIN_ACK:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK_ACK:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_ADDED:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_OFFLINE:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UNDELIVERED_MESSAGE:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_RENEW_HUB_IP_MESSAGE:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_ONLINE:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_RF_OFF:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_RF_ON:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_UNKNOWN:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_LOCK_TRANS_PENDING:
                    {
                        sMsg += "None\n";
                    }
                    break;

                case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_LAST:
                    {
                        sMsg += "None\n";
                    }
                    break;
            }

            // Sits after the switch, so every message type, including ones with no case, ends with
            // two blank lines and "END".
            sMsg += "\r\n\r\nEND";

            return sMsg;
        }

        /// <summary>
        /// Passes Marshal.SizeOf, the marshaled unmanaged size of the value, to the base Serialize,
        /// so the byte count follows the type's marshaling layout rather than its managed size.
        /// </summary>
        public byte[] SerializeMHALResponse(ref MHAL_RESP objMHAL_RESP)
        {
            return this.Serialize(objMHAL_RESP, Marshal.SizeOf(objMHAL_RESP));
        }

        public MHAL_RESP DeserializeMHALResponse(ref byte[] Payload)
        {
            MHAL_RESP aMsg = new MHAL_RESP();
            // DeSerialize fills the value through a ref object, so the result is taken from
            // objClass and cast back rather than read from aMsg.
            object objClass = aMsg;
            this.DeSerialize(ref Payload, Marshal.SizeOf(aMsg), aMsg.GetType(), ref objClass);
            aMsg = (MHAL_RESP)objClass;
            return aMsg;
        }

        public MHAL_RESP DeserializeXMLMHALResponse(byte[] Payload)
        {
            // Two stages: the XML form is first turned into raw DHSP payload bytes, then those
            // bytes are decoded as an MHAL_RESP.
            byte[] dhspPayload = this.DeserializeXMLDHSP(Payload);
            return this.DeserializeMHALResponse(ref dhspPayload);
        }

        /// <summary>
        /// Decrypts the first 17 bytes of aMsg.KeyData, changes flag bits in decrypted byte 5,
        /// rewrites the checksum, re-encrypts, then ORs pass-level bits into bytes 17 and 18, which
        /// lie outside the encrypted block. passLevelNumbers holds one character per level, index 0
        /// for level 1 up to index 11 for level 12. Any exception, such as KeyData shorter than 19
        /// bytes or passLevelNumbers null or under 12 characters, returns false; aMsg.KeyLen and
        /// aMsg.KeyData are assigned only when every step succeeds.
        /// </summary>
        public bool SetPassBitsOnSpecialLevelKey(ref CM_DHSP aMsg, string passLevelNumbers)
        {
            bool res = true;
            NorravioCryptoServices oCryptoService = null;
            try
            {
                oCryptoService = new NorravioCryptoServices();

                byte[] card = aMsg.KeyData;

                string strCard = string.Empty;
                int cardSize = 17;
                int total = 0;
                // Only the first 17 bytes become characters; later bytes are counted and skipped,
                // so the string given to GetCard never holds more than 17 chars.
                foreach (byte b in card)
                {
                    if (total < cardSize)
                    {
                        strCard = strCard + System.Convert.ToChar(b);
                    }
                    total++;
                }

                // The checksum step below indexes decrypted bytes 0 to 16, so a shorter result
                // throws and the method returns false.
                byte[] decryptedCard = oCryptoService.GetCard(strCard);

                // Sets bit 0x10 of byte 5 in addition to the two marked flag changes; all three
                // are made before the checksum is computed, so the checksum covers them.
                decryptedCard[5] = (byte)(decryptedCard[5] | 0x10);
                decryptedCard[5] = (byte)(decryptedCard[5] & 0xBF); //Reset FullLockout
                decryptedCard[5] = (byte)(decryptedCard[5] | 0x80); //Set CardLockout

                int sum = 0;

                // The checksum makes the low byte of the sum of all 17 decrypted bytes equal 0xFF.
                // Example: bytes 0 to 15 summing to 1008 give 255 - 1008 = -753, whose low byte is
                // 15 (0x0F), and 1008 + 15 = 1023 = 0x3FF.
                for (int i = 0; i < (cardSize - 1); i++)
                {
                    sum += decryptedCard[i];
                }
                sum = 255 - sum;
                decryptedCard[cardSize - 1] = (byte)(sum & 0xff); //Reset the checksum

                // SetCard re-encrypts the edited block, and Array.Copy writes its first 17 bytes
                // over card; an encrypted result shorter than 17 bytes makes the copy throw and
                // the method return false.
                byte[] encrypted = oCryptoService.SetCard(decryptedCard);
                Array.Copy(encrypted, card, cardSize);

                #region SPECIAL KEYS

                // Levels 1 to 4 fill the high nibble of byte 18 and levels 5 to 12 fill byte 17
                // from bit 0 upward. Bits are only ORed in, so a "0" leaves an already-set bit as
                // it was, and characters after index 11 are ignored. Example: "100010000000" ORs
                // 0x10 into byte 18 and 0x01 into byte 17.
                if (passLevelNumbers.Substring(0, 1) == "1") card[18] = (byte)(card[18] | 0x10); //LEVEL 1
                if (passLevelNumbers.Substring(1, 1) == "1") card[18] = (byte)(card[18] | 0x20); //LEVEL 2
                if (passLevelNumbers.Substring(2, 1) == "1") card[18] = (byte)(card[18] | 0x40); //LEVEL 3
                if (passLevelNumbers.Substring(3, 1) == "1") card[18] = (byte)(card[18] | 0x80); //LEVEL 4
                if (passLevelNumbers.Substring(4, 1) == "1") card[17] = (byte)(card[17] | 0x01); //LEVEL 5
                if (passLevelNumbers.Substring(5, 1) == "1") card[17] = (byte)(card[17] | 0x02); //LEVEL 6
                if (passLevelNumbers.Substring(6, 1) == "1") card[17] = (byte)(card[17] | 0x04); //LEVEL 7
                if (passLevelNumbers.Substring(7, 1) == "1") card[17] = (byte)(card[17] | 0x08); //LEVEL 8
                if (passLevelNumbers.Substring(8, 1) == "1") card[17] = (byte)(card[17] | 0x10); //LEVEL 9
                if (passLevelNumbers.Substring(9, 1) == "1") card[17] = (byte)(card[17] | 0x20); //LEVEL 10
                if (passLevelNumbers.Substring(10, 1) == "1") card[17] = (byte)(card[17] | 0x40); //LEVEL 11
                if (passLevelNumbers.Substring(11, 1) == "1") card[17] = (byte)(card[17] | 0x80); //LEVEL 12
                #endregion

                // The length covers 19 bytes: the 17-byte encrypted block plus bytes 17 and 18
                // written above.
                aMsg.KeyLen = (uint)cardSize + 2;// We are manually adding 2 bytes for randoms
                aMsg.KeyData = card;
            }
            catch
            {
                res = false;
            }

            return res;
        }

        /// <summary>
        /// Grants all twelve levels, so byte 17 gets 0xFF and byte 18 gets 0xF0 ORed in.
        /// </summary>
        public bool SetPassBitsOnSpecialLevelKey(ref CM_DHSP aMsg)
        {
            string allPassBit = "111111111111";
            return SetPassBitsOnSpecialLevelKey(ref aMsg, allPassBit);
        }

        /// <summary>
        /// Joins the decimal forms of level, ID, property ID, type, index and the key time's Ticks
        /// in that order with no separators. Example: level 3, ID 7, property 12, type 1, index 200
        /// give "37121200" followed by the tick count. Returns null if formatting throws.
        /// </summary>
        public static string MakeKeyREF(byte bKeyLevel, byte bKeyID, byte bKeyType, UInt16 usKeyIndex, UInt16 usKeySequence, DateTime dtNewKeyTime, UInt16 usPropertyID)
        {
            try
            {
                return String.Format("{0:d}{1:d}{2:d}{3:d}{4:d}{5:d}", bKeyLevel, bKeyID, usPropertyID, bKeyType, usKeyIndex, dtNewKeyTime.Ticks);
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Only KEY_USED messages produce a reference; any other type returns false and leaves
        /// sREFKEY unchanged. Subtracting 1 turns a 1-based level, the form
        /// GetKeyLevelFromKeyUpdate returns, into the 0-based raw level that GetSetKEYRef passes to
        /// MakeKeyREF.
        /// </summary>
        public bool GeyKEYUSEDRefKEY(ref string sREFKEY)
        {
            try
            {
                if (this.eMessageType != eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED)
                    return false;

                byte key_level = (byte)(this.KeyUsed_Level - 1);

                sREFKEY = MakeKeyREF(key_level, this.KeyUsed_ID, this.KeyUsed_Type, this.KeyUsed_Index, this.KeyUsed_Seq, ConvertToDateTime(this.KeyUsed_newkeyTime), this.KeyUsed_PropertyID);

                return true;
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Decodes a 17-byte encrypted key, writes its reference string, and then rebuilds this
        /// object as a KEY_USED message from the decoded fields, using the current local time as
        /// the used time. If decoding fails it returns false before sRefKEY or this object's
        /// message type is touched.
        /// </summary>
        public bool GetSetKEYRef(byte[] byteArray, ref string sRefKEY)
        {
            byte bKeyLevel = 0;
            byte bKeyID = 0;
            byte bKeyType = 0;
            UInt16 usKeyIndex = 0;
            UInt16 usKeySequence = 0;
            UInt16 usPropertyID = 0;
            DateTime dtNewKeyTime = new DateTime();

            try
            {
                if (!CM_DHSP.GetDetailKeyInfofromKeyBuffer(byteArray, ref bKeyLevel, ref bKeyID, ref bKeyType, ref usKeyIndex, ref usKeySequence, ref dtNewKeyTime, ref usPropertyID))
                    return false;

                sRefKEY = MakeKeyREF(bKeyLevel, bKeyID, bKeyType, usKeyIndex, usKeySequence, dtNewKeyTime, usPropertyID);

                this.eMessageType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED;
                CreateKeyUsedMessage(bKeyID, usKeyIndex, bKeyLevel, usKeySequence, bKeyType, 0x08, ConvertDateTimeToMessenger(dtNewKeyTime), ConvertDateTimeToMessenger(System.DateTime.Now), usPropertyID);

                return true;
            }
            catch { }

            return false;
        }

        /// <summary>
        /// Exposes only level, index, sequence and ID from GetDetailKeyInfofromKeyBuffer; type, key
        /// time and property ID are decoded into locals and dropped.
        /// </summary>
        public bool GetKEYRefQualifier(byte[] byteArray, ref byte bKeyLevel, ref UInt16 usKeyIndex, ref UInt16 usKeySequence, ref byte bKeyID)
        {
            byte bKeyType = 0;
            DateTime dtNewKeyTime = new DateTime();
            UInt16 usPropertyID = 0;

            try
            {
                // Failures and exceptions reset the sequence, level and index outputs to zero and return false.
                if (CM_DHSP.GetDetailKeyInfofromKeyBuffer(byteArray, ref bKeyLevel, ref bKeyID, ref bKeyType, ref usKeyIndex, ref usKeySequence, ref dtNewKeyTime, ref usPropertyID))
                    return true;
                usKeySequence = 0;
                bKeyLevel = 0;
                usKeyIndex = 0;
            }
            catch
            {
                usKeySequence = 0;
                bKeyLevel = 0;
                usKeyIndex = 0;
            }

            return false;
        }

        /// <summary>
        /// Requires exactly 17 bytes; null or any other length returns false before decryption. The
        /// decrypted block is read as follows: byte 0 high nibble plus byte 14 bit 7 give the
        /// level, byte 0 low three bits the type, byte 1 the ID, bytes 2-3 the index, bytes 5-6 the
        /// sequence, bytes 11-14 the date and bytes 14-15 the property ID. Byte 14 is shared by
        /// three fields, each using different bits. Any exception, including an impossible decoded
        /// date, returns false, possibly after some ref outputs were already written.
        /// </summary>
        public static bool GetDetailKeyInfofromKeyBuffer(byte[] byteArray, ref byte bKeyLevel, ref byte bKeyID, ref byte bKeyType, ref UInt16 usKeyIndex, ref UInt16 usKeySequence, ref DateTime dtNewKeyTime, ref UInt16 usPropertyID)
        {
            bool bres = false;
            NorravioCryptoServices oCryptoService = null;
            byte bLevel_Hexa_012 = 0;
            byte bLevel_Hexa_3 = 0;

            try
            {
                if (byteArray == null || byteArray.Length != 17)
                {
                    return false;
                }

                oCryptoService = new NorravioCryptoServices();

                string strCard = string.Empty;

                foreach (byte b in byteArray)
                {
                    strCard = strCard + System.Convert.ToChar(b);
                }

                byte[] decryptedCard = oCryptoService.GetCard(strCard);

                // Get the Key Level
                // ---------------------

                bLevel_Hexa_012 = 0x00;
                bLevel_Hexa_3 = 0x00;
                bKeyLevel = 0;

                bLevel_Hexa_012 = decryptedCard[0];     //from byte 0 bit 4 to 6
                bLevel_Hexa_012 = (byte)(bLevel_Hexa_012 >> 4); //shift 4 bits to the right

                bLevel_Hexa_3 = decryptedCard[14];     //from byte 14 bit 7
                bLevel_Hexa_3 = (byte)(bLevel_Hexa_3 & 0x80);
                bLevel_Hexa_3 = (byte)(bLevel_Hexa_3 >> 3); //shift 3 bits to the right

                // Byte 14 bit 7 lands at 0x10 and is ORed with the shifted high nibble of byte 0,
                // giving a raw level from 0 to 31. Example: byte 0 = 0x35 and byte 14 = 0x80 give
                // 0x10 | 0x03 = 19, and the type below is 0x35 & 0x07 = 5.
                bKeyLevel = bLevel_Hexa_3;
                bKeyLevel = (byte)(bKeyLevel | bLevel_Hexa_012);

                //Extract Type
                bLevel_Hexa_012 = 0x00;
                bLevel_Hexa_012 = decryptedCard[0];     //from byte 0 bit 0 to 2
                bLevel_Hexa_012 = (byte)(bLevel_Hexa_012 & 0x07);
                bKeyType = bLevel_Hexa_012;

                bKeyID = decryptedCard[1]; //KeyID: From Byte 1 all bits (8)
                // The index is a 13-bit value, and the sequence and property ID are 12-bit values;
                // the masks are in ExtractKeyIndex and ExtractUShort.
                usKeyIndex = ExtractKeyIndex(decryptedCard, 2);
                usKeySequence = ExtractUShort(decryptedCard, 5);
                usPropertyID = ExtractUShort(decryptedCard, 14);
                // The date uses bytes 11 to 14; a value such as month 0 or hour 24 makes the
                // DateTime constructor throw, which reaches the catch and returns false.
                dtNewKeyTime = ExtractDateTime(decryptedCard, 11);

                return true;
            }
            catch
            {
            }

            return bres;
        }

        /// <summary>
        /// Reads a 13-bit value with the high part first: the low five bits of the first byte
        /// become the high byte and the next byte is the low byte, giving 0 to 8191. Example: 0x2A,
        /// 0x10 give 0x0A00 + 0x10 = 2576. Reading startIdx + 1 past the end throws
        /// IndexOutOfRangeException.
        /// </summary>
        public static UInt16 ExtractKeyIndex(byte[] DataDecrypted, int startIdx = 0)
        {
            byte bTemp = 0;
            UInt16 usTemp = 0;
            UInt16 usIndex = 0;

            bTemp = DataDecrypted[startIdx];
            usTemp = (UInt16)(bTemp & 0x1f); //High Byte 0001 1111
            usTemp <<= 8;

            bTemp = DataDecrypted[startIdx + 1];
            usIndex = System.Convert.ToUInt16(bTemp);
            usIndex = (UInt16)(usTemp + usIndex);

            return usIndex;
        }

        /// <summary>
        /// Same as ExtractKeyIndex except that only the low four bits of the first byte are kept,
        /// giving 0 to 4095. Example: 0xF3, 0x45 give 0x0300 + 0x45 = 837.
        /// </summary>
        public static UInt16 ExtractUShort(byte[] DataDecrypted, int startIdx = 0)
        {
            byte bTemp = 0;
            UInt16 usTemp = 0;
            UInt16 usIndex = 0;

            bTemp = DataDecrypted[startIdx];
            usTemp = (UInt16)(bTemp & 0xf); //High Byte 0000 1111
            usTemp <<= 8;

            bTemp = DataDecrypted[startIdx + 1];
            usIndex = System.Convert.ToUInt16(bTemp);
            usIndex = (UInt16)(usTemp + usIndex);

            return usIndex;
        }

        /// <summary>
        /// Treats epoch as seconds counted from the start of 1980 and returns a UTC DateTime; an
        /// input of 0 gives midnight at the start of 1980 UTC.
        /// </summary>
        public static DateTime ExtractEpochTime(UInt32 epoch)
        {
            //The original Epoch time in our messenger used year 1980 but in C# correspond to year 1970

            epoch = epoch + EPOCH_UNIX_TIME_OFFSET_1980;
            return (new System.DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).AddSeconds(epoch);
        }

        /// <summary>
        /// Unpacks four bytes b0..b3 from startIdx: year = 1980 + (b0 high nibble | b3 bits 4-6),
        /// month = b0 low nibble, day = b1 &gt;&gt; 3, hour = (b1 low three bits &lt;&lt; 2) | (b2
        /// &gt;&gt; 6), minute = b2 low six bits, and seconds are always 0. Example: 0x26, 0x7A,
        /// 0x9E, 0x10 give year 1998, month 6, day 15, 10:30. Out-of-range parts make the
        /// constructor throw ArgumentOutOfRangeException, and the result has
        /// DateTimeKind.Unspecified.
        /// </summary>
        public static DateTime ExtractDateTime(byte[] DataDecrypted, int startIdx = 0)
        {
            byte bTemp = 0;

            UInt16 usTemp = 0;

            bTemp = DataDecrypted[startIdx];
            bTemp = (byte)(bTemp & 0xf0); //High 4 bits    

            usTemp = (UInt16)bTemp;
            usTemp = (UInt16)(usTemp >> 4); //descend 4 bits
            // b3 & 0x70 is not shifted, so its bits already sit at 16, 32 and 64 as the offset's
            // bits 4 to 6; the offset runs 0 to 127, giving years 1980 to 2107.
            UInt16 usDateTimeYear = (UInt16)((UInt16)((byte)(DataDecrypted[startIdx + 3] & 0x70)) | usTemp); //AND 0x70 to extract only bits 4, 5 and 6

            usDateTimeYear += 1980; //This is the Epoc correction because the original Epoc time in our messenger used year 1980 but in C# correspond to year 1970

            bTemp = 0x00;
            bTemp = DataDecrypted[startIdx];
            bTemp = (byte)(bTemp & 0x0f); //4 bits in low byte
            UInt16 usDateTimeMonth = System.Convert.ToUInt16(bTemp);

            UInt16 usDateTimeDay = System.Convert.ToUInt16((byte)((byte)(DataDecrypted[startIdx + 1] & 0xf8) >> 3));

            bTemp = 0x00;

            bTemp = DataDecrypted[startIdx + 1];
            byte bTemp2 = DataDecrypted[startIdx + 2];
            bTemp = (byte)(bTemp & 0x07); //Low byte 0000 0111

            usTemp = System.Convert.ToUInt16(bTemp);

            bTemp <<= 2;

            // The hour spans two bytes: b1's low three bits move up two places and b2's top two
            // bits fill the bottom. Example: b1 = 0x7A, b2 = 0x9E give (2 << 2) | 2 = 10.
            UInt16 usDateTimeHour = System.Convert.ToUInt16((byte)((byte)(bTemp2 & 0xc0) >> 6) | bTemp);

            UInt16 usDateTimeMinute = System.Convert.ToUInt16((byte)(DataDecrypted[startIdx + 2] & 0x3F));

            return new DateTime(usDateTimeYear, usDateTimeMonth, usDateTimeDay, usDateTimeHour, usDateTimeMinute, 0);
        }

        /// <summary>
        /// Decodes the same level bits as GetDetailKeyInfofromKeyBuffer but returns the level
        /// 1-based, from 1 to 32, which leaves 0 free to signal failure. Unlike that method, it
        /// passes all of KeyData to GetCard without a length check.
        /// </summary>
        public int GetKeyLevelFromKeyUpdate(CM_DHSP aMsg)
        {
            int key_level = 0;
            NorravioCryptoServices oCryptoService = null;

            try
            {
                oCryptoService = new NorravioCryptoServices();
                byte[] card = aMsg.KeyData;

                string strCard = string.Empty;
                foreach (byte b in card)
                {
                    strCard = strCard + System.Convert.ToChar(b);
                }
                byte[] decryptedCard = oCryptoService.GetCard(strCard);

                byte key_val = 0;

                //from byte[14] bit 7
                byte temp12 = decryptedCard[14];
                temp12 = (byte)((byte)(temp12 & 0x80) >> 3);

                //from byte[0] bit 4 to 6
                key_val = decryptedCard[0];
                key_val = (byte)(key_val >> 4); //shift 4 bits to the right

                key_level = System.Convert.ToInt32((byte)(temp12 | key_val)) + 1;
            }
            catch
            {
                key_level = 0;
            }

            return key_level;
        }

        /// <summary>
        /// MemberwiseClone copies fields shallowly, so reference-type fields such as arrays are
        /// shared between the copy and the original, and changing an array's contents through one
        /// is seen by the other.
        /// </summary>
        public object Clone()
        {
            return base.MemberwiseClone() as CM_DHSP;
        }
        #endregion

        #region Protected methods
        /// <summary>
        /// Resets per-message state: both payloads, the extended header's transaction counters,
        /// name and grace period, the key type and function bytes, and the key and owner names,
        /// with TransType set back to MHAL_MANUAL. It always returns true.
        /// </summary>
        public override bool Init()
        {
            this.Payload = null;
            this.EXTPayload = null;

            this.DHSPMsgExtendedHdr.MessengerTransNumber = 0;
            this.DHSPMsgExtendedHdr.TransRecordIndex = 0;
            this.DHSPMsgExtendedHdr.PMSTransNumber = 0;
            this.DHSPMsgExtendedHdr.TransRecordQty = 0;
            this.DHSPMsgExtendedHdr.TransType = (uint)eTRANSTYPES.MHAL_MANUAL;
            this.DHSPMsgExtendedHdr.GuestStaffName = null;
            this.DHSPMsgExtendedHdr.GracePeriod = 0;

            this.DHSPMsgExtendedHdr.MessageKeyType = (byte)0;
            this.DHSPMsgExtendedHdr.MessageKeyFunction = (byte)0;

            this.sKeyName = string.Empty;
            this.sOwnerName = string.Empty;

            return true;
        }
        #endregion

    }

    /// <summary>
    /// CM_DHSPNull
    /// Null implementation class of CM_DHSP, for a null object
    /// </summary>
    [Serializable()]
    public class NullCM_DHSP : CM_DHSP, IDHSP
    {
        #region Ctor
        /// <summary>
        /// Static factory that does the same as calling the public constructor.
        /// </summary>
        public static NullCM_DHSP Create()
        {
            return new NullCM_DHSP();
        }

        public NullCM_DHSP()
        {
        }
        #endregion
    }
}
