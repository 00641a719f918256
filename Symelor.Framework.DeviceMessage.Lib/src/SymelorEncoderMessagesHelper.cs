using System;
using System.Linq;
using System.Net;
using System.Text;
using Symelor.Framework.DeviceMessage.Lib.log;
using Symelor.Framework.Toolbox;
using Symelor.Lodging.Common.Logging;
using Symelor.Lodging.Mifare.Cards;
using Symelor.Lodging.Mifare.Common;
using Symelor.Wireless.BLayer.WirelessTools;


namespace Symelor.Framework.DeviceMessage.Lib
{
    // SymelorEncoderMessagesHelper is a singleton providing helper functions for building and deconstructing encoder messages.
    // Each message constructed by this class is returned as a byte array, which can then be put into a SymelorEncoderMessage
    // (not this class) and written to the Encoder.
    // Each message parsed by this class is returned in a iDHSP message type.
    public class SymelorEncoderMessagesHelper
    {
        private static SymelorEncoderMessagesHelper m_instance = null;
        private static readonly object padlock = new object();

        private ILogger _logger;

        public static SymelorEncoderMessagesHelper Instance
        {
            get
            {
                // The lock makes creation thread-safe, so only one instance is ever built. It also
                // serializes every access to the instance.
                lock (padlock)
                {
                    if (m_instance == null)
                        m_instance = new SymelorEncoderMessagesHelper();

                    return m_instance;
                }
            }
        }

        private SymelorEncoderMessagesHelper()
        {
        }

        /// <summary>
        /// The logger is created on first use. The assignment is not locked, so two threads may
        /// each create one, and the last one created is kept.
        /// </summary>
        protected ILogger Logger => _logger ?? (_logger = LogManager.GetLoggerType(GetType()));

        // *******************************************************************
        // Methods pertaining to DHSP messages that are written to the encoder
        // *******************************************************************
        #region Build EncoderMessages - to be written to encoder

        // Class 1 - Written to all Encoders after a successful network connection is made
        // Controls encoder configuration settings and illumination scheme.
        public byte[] BuildDeviceConfigurationMessage(SymelorEncoderMessageData messageData, bool bNeedsTransform = true)
        {
            byte[] bytReturnVal = null;

            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                M_iDHSP DHSPMetaClass = new M_iDHSP(eEncoderMessageClass.EncoderConfiguration);
                var ec = (iDHSP_EncoderConfiguration)DHSPMetaClass.GetMessage();

                ec.ProtocolVersion = 0;
                ec.Priority = 0;
                // Unlike the other builders, this one assigns the MAC bytes directly instead of
                // copying a fixed 6 bytes into the message's own array.
                ec.EncoderUniqueID = new Hex(messageData.MACAddress).ToBytes();
                ec.CurProductType = iDHSP.eProductTypwe.KESSET;
                // Convert.ToUInt32 throws on a non-numeric or negative TransactionID. The
                // exception is caught below, and the method returns null.
                ec.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                ec.MessageTime = messageData.MessageTime;
                ec.MessageSequence = 1;
                ec.TotalMsgLen = 0;
                ec.ACSServerName = messageData.ServerName;
                var ipAddress = IPAddress.Parse(messageData.ServerStaticIP);
                // The server IP is taken from the address bytes, read as a uint, and then
                // byte-reversed by EncoderTools. The field holds 4 bytes, so an IPv6 string still
                // parses but only its first 4 bytes are taken. An invalid string throws and is
                // caught below, so the method returns null.
                ec.ACSServerStaticIP = ReverseBytes(BitConverter.ToUInt32(ipAddress.GetAddressBytes(), 0));
                ipAddress = IPAddress.Parse(messageData.DefaultGatewayIP);
                ec.DefaultGatewayIP = ReverseBytes(BitConverter.ToUInt32(ipAddress.GetAddressBytes(), 0));
                ipAddress = IPAddress.Parse(messageData.SubnetMask);
                ec.SubnetMask = ReverseBytes(BitConverter.ToUInt32(ipAddress.GetAddressBytes(), 0));

                ipAddress = IPAddress.Parse(messageData.DeviceStaticIP);
                ec.EncoderStaticIP = ReverseBytes(BitConverter.ToUInt32(ipAddress.GetAddressBytes(), 0));
                ipAddress = IPAddress.Parse(messageData.LocalDNSIP);
                ec.LocalDNSIP = ReverseBytes(BitConverter.ToUInt32(ipAddress.GetAddressBytes(), 0));

                ec.ServerPort = messageData.ServerPort;
                // Convert.ToByte throws for values outside 0 to 255. This fails the whole message,
                // which then returns null.
                ec.MessageAckTimeout = Convert.ToByte(messageData.MessageAckTimeout);
                ec.MessageRetry = Convert.ToByte(messageData.MessageRetry);
                ec.DeselectTimeout = Convert.ToByte(messageData.DetectTimeout);
                ec.EncoderMode = Convert.ToByte(messageData.EncoderMode);
                ec.EncoderIFType = Convert.ToByte(messageData.EncoderIFType);
                ec.EncoderOptions = messageData.Options;
                ec.SecurityOptions = messageData.SecurityOptions;

                // serialize the class for return
                bytReturnVal = DHSPMetaClass.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("BuildDeviceConfigurationMessage failed.", messageData?.MACAddress), messageData?.TransactionID), ex);
            }

            return bytReturnVal;
        }

        // Class 3 - Written to all Encoders to update the Property Code
        // Property codes are used to determine the validity of cards given the
        // key read off of the card.
        // The Transaction ID is passed in so that multiple property code messages
        // can share the same transaction ID while having different sequence numbers.
        public byte[] BuildPropertyCodeMessage(SymelorEncoderMessageData messageData, uint transactionId, out uint msgSequence, bool bNeedsTransform = true)
        {
            byte[] bytReturnVal = null;
            string strPC = string.Empty;

            msgSequence = 0;

            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                M_iDHSP DHSP = new M_iDHSP(eEncoderMessageClass.ACSPropertyCode);
                iDHSP_ACSPropertyCode DHSP_PropertyCode = (iDHSP_ACSPropertyCode)DHSP.GetMessage();

                // Get the MAC ID - format string to get rid of ":"
                Hex hex = new Hex(messageData.MACAddress);

                // Exactly 6 bytes are copied from the MAC. A MAC that gives fewer bytes throws,
                // and the error is caught below.
                Array.Copy(hex.ToBytes(), DHSP_PropertyCode.EncoderUniqueID, 6);
                DHSP_PropertyCode.TransactionID = transactionId;
                DHSP_PropertyCode.MessageTime = DateTime.Now;
                DHSP_PropertyCode.RequestPropertyCode = false;           // False since the Server is updating the Encoder
                // The sequence number is also returned through msgSequence, so that when several
                // property code messages share one transactionId, each reply can be matched to its
                // own message.
                DHSP_PropertyCode.MessageSequence = EncoderTools.GetDHSPMessageSequenceNO();         // Unique sequence number used to track individual messages to a device
                DHSP_PropertyCode.eProductType = eIPEncoderProductType.eIPProductKESSET;

                msgSequence = DHSP_PropertyCode.MessageSequence;

                // The property code string is built one character per table entry, converting each
                // value with Convert.ToChar.
                foreach (var item in EncoderTools.Norravio_code_table)
                {
                    strPC += Convert.ToChar(item).ToString();
                }
                DHSP_PropertyCode.PropertyCode = strPC;

                bytReturnVal = DHSP.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("BuildPropertyCodeMessage failed.", messageData?.MACAddress), transactionId.ToString()), ex);
            }

            return bytReturnVal;
        }

        // Class 16 Sub-message "SetIdentify" - request encoder to "blink", maybe only works on Symelor original encoder
        public byte[] BuildRequestIdentifyMessage(SymelorEncoderMessageData messageData, out uint messageSequence, bool bNeedsTransform = true)
        {
            byte[] bytReturnVal = null;

            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                M_iDHSP msgIdntify = new M_iDHSP(eEncoderMessageClass.MiscellaneousControl);
                iDHSP_MiscellaneousControl identifyMessage = (iDHSP_MiscellaneousControl)msgIdntify.GetMessage();

                // Get the MAC ID - format string to get rid of ":"
                Hex hex = new Hex(messageData.MACAddress);

                Array.Copy(hex.ToBytes(), identifyMessage.EncoderUniqueID, 6);
                identifyMessage.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                identifyMessage.MessageTime = DateTime.Now;
                identifyMessage.MessageSequence = EncoderTools.GetDHSPMessageSequenceNO();      // Unique sequence number used to track individual messages
                messageSequence = identifyMessage.MessageSequence;
                identifyMessage.RequestIdentify = true;

                if (Logger.IsDebugEnabled)
                {
                    string strPacket = "Build Request Identify detailed message information:\r\n"
                    +
                       string.Format("  - MsgObj.MessageSequence: {0}\r\n", identifyMessage.MessageSequence) +
                       string.Format("  - MsgObj.TransactionID: {0}\r\n", identifyMessage.TransactionID) +
                       string.Format("  - MsgObj.MessageTime: {0}\r\n", identifyMessage.MessageTime) +
                       string.Format("  - MsgObj.RequestIdentify: {0}\r\n", identifyMessage.RequestIdentify);

                    Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress(strPacket, messageData.MACAddress), messageData.TransactionID));
                }

                bytReturnVal = msgIdntify.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Build Request Identify Message failed", messageData?.MACAddress), messageData?.TransactionID), ex);
                // This is the only build method that rethrows after logging, so callers of it
                // receive the exception rather than a null.
                throw;
            }
               
            return bytReturnVal;
        }

        // Class 16 Sub-message "SetTime" - request encoder to set it's time
        public byte[] BuildEncoderTimeMessage(SymelorEncoderMessageData messageData, out uint msgSequence, bool bNeedsTransform = true)
        {
            byte[] bytReturnVal = null;

            msgSequence = 0;
            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                M_iDHSP msgObj = new M_iDHSP(eEncoderMessageClass.MiscellaneousControl);
                iDHSP_MiscellaneousControl setTimeMessage = (iDHSP_MiscellaneousControl)msgObj.GetMessage();

                // Get the MAC ID - format string to get rid of ":"
                Hex hex = new Hex(messageData.MACAddress);

                Array.Copy(hex.ToBytes(), setTimeMessage.EncoderUniqueID, 6);
                setTimeMessage.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                setTimeMessage.MessageTime = DateTime.Now;
                setTimeMessage.SetTime = true;
                setTimeMessage.MessageSequence = EncoderTools.GetDHSPMessageSequenceNO();      // Unique sequence number used to track individual messages
                msgSequence = setTimeMessage.MessageSequence;

                if (Logger.IsDebugEnabled)
                {
                    string strPacket = "Build Encoder Time Message detailed information:\r\n"
                    +
                       string.Format("  - MsgObj.MessageSequence: {0}\r\n", setTimeMessage.MessageSequence) +
                       string.Format("  - MsgObj.TransactionID: {0}\r\n", setTimeMessage.TransactionID) +
                       string.Format("  - MsgObj.MessageTime: {0}\r\n", setTimeMessage.MessageTime) +
                       string.Format("  - MsgObj.SetTime: {0}\r\n", setTimeMessage.SetTime);

                    Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress(strPacket, messageData.MACAddress), messageData.TransactionID));
                }

                bytReturnVal = msgObj.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Build Encoder Time Message Failed", messageData?.MACAddress), messageData?.TransactionID), ex);
            }

            return bytReturnVal;
        }

        // Class 16 Sub-message "CardDetect" - Requests encoder to wait for card presence, if no card returns empty response
        public byte[] BuildCardDetectMessage(SymelorEncoderMessageData messageData, out uint messageSequence, bool bNeedsTransform = true)
        {
            byte[] DHSPMessageBytes = null;

            messageSequence = 0;
            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                M_iDHSP msgObj = new M_iDHSP(eEncoderMessageClass.MiscellaneousControl);
                iDHSP_MiscellaneousControl cardDetectMessage = (iDHSP_MiscellaneousControl)msgObj.GetMessage();

                // Get the MAC ID - format string to get rid of ":"
                Hex hex = new Hex(messageData.MACAddress);

                Array.Copy(hex.ToBytes(), cardDetectMessage.EncoderUniqueID, 6);
                cardDetectMessage.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                cardDetectMessage.MessageTime = DateTime.Now;
                cardDetectMessage.SetCardPresenceDetection = true;
                cardDetectMessage.CardPresenceWaitVal = messageData.CardPresenceWaitVal;
                cardDetectMessage.MessageSequence = EncoderTools.GetDHSPMessageSequenceNO();
                messageSequence = cardDetectMessage.MessageSequence;

                DHSPMessageBytes = msgObj.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("BuildCardDetectMessage failed.", messageData?.MACAddress), messageData?.TransactionID), ex);
            }

            return DHSPMessageBytes;
        }

        // Class 16 Sub-message "CardRemovalWait" - Requests encoder to wait for card removal,
        //    if card not detected before the card removal timeout, the encoder returns an error 
        //    if card is not removed prior to card removal timeout, the encoder returns no error 
        public byte[] BuildCardRemovalWaitMessage(SymelorEncoderMessageData messageData, out uint msgSequence, bool bNeedsTransform = true)
        {
            byte[] bytReturnVal = null;

            msgSequence = 0;
            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                M_iDHSP DHSPMetaClass = new M_iDHSP(eEncoderMessageClass.MiscellaneousControl);
                iDHSP_MiscellaneousControl DHSPMessage = (iDHSP_MiscellaneousControl)DHSPMetaClass.GetMessage();
                Hex hex = new Hex(messageData.MACAddress);  // Get the MAC ID - format string to get rid of ":"

                Array.Copy(hex.ToBytes(), DHSPMessage.EncoderUniqueID, 6);
                DHSPMessage.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                DHSPMessage.MessageTime = DateTime.Now;
                DHSPMessage.SetCardRemovalDetection = true;
                DHSPMessage.CardRemovedWaitVal = messageData.CardRemovalWaitVal;              //  Time in seconds, while we wait for removal

                // No sequence number is requested for this message, so msgSequence is whatever
                // value the message object already holds.
                msgSequence = DHSPMessage.MessageSequence;
                
                bytReturnVal = DHSPMetaClass.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Build Card Removal Wait Message failed", messageData?.MACAddress), messageData?.TransactionID), ex);
                bytReturnVal = null;
            }

            return bytReturnVal;
        }



        /// <summary>
        /// Class 16 Sub-message "EraseCard" - Requests encoder to erase the card in the encoder. 
        /// This class does not explicitly request a cancel 
        /// to the encoder.   Use the function BuildCancelMessage to directly request an encoder cancel
        /// </summary>
        public byte[] BuildCardEraseMessage(SymelorEncoderMessageData messageData, out uint msgSequence, bool bNeedsTransform = true)
        {
            byte[] bytReturnVal = null;

            msgSequence = 0;
            try
            {
                if (messageData == null)
                    throw new ArgumentNullException(nameof(messageData));

                M_iDHSP DHSPMetaClass = new M_iDHSP(eEncoderMessageClass.MiscellaneousControl);
                iDHSP_MiscellaneousControl DHSPMessage = (iDHSP_MiscellaneousControl)DHSPMetaClass.GetMessage();
                Hex hex = new Hex(messageData.MACAddress);  // Get the MAC ID - format string to get rid of ":"

                Array.Copy(hex.ToBytes(), DHSPMessage.EncoderUniqueID, 6);
                DHSPMessage.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                DHSPMessage.MessageTime = DateTime.Now;
                DHSPMessage.EraseCard = true;

                // As with card removal wait, MessageSequence is not assigned here, so the value
                // returned is the one the object already holds.
                msgSequence = DHSPMessage.MessageSequence;

                bytReturnVal = DHSPMetaClass.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Build Erase Card Message failed", messageData?.MACAddress), messageData?.TransactionID), ex);
                bytReturnVal = null;
            }

            return bytReturnVal;
        }

        // Class 5 - DHSP message Class to Read a MiFare Express Card
        public byte[] BuildReadMiFareExpressMessage(SymelorEncoderMessageData messageData, out uint msgSequence, bool bNeedsTransform = true)
        {
            byte[] DHSPMessageBytes = null;

            msgSequence = 0;
            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                var metaClass = new M_iDHSP(eEncoderMessageClass.ReadMIFAREExpress);
                var readMiFareExpressMessageClass = (iDHSP_ReadMIFAREExpress)metaClass.GetMessage();

                // Get the MAC ID - format string to get rid of ":"
                Hex hex = new Hex(messageData.MACAddress);

                Array.Copy(hex.ToBytes(), readMiFareExpressMessageClass.EncoderUniqueID, 6);
                readMiFareExpressMessageClass.MessageTime = DateTime.Now;
                readMiFareExpressMessageClass.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                readMiFareExpressMessageClass.MessageSequence = EncoderTools.GetDHSPMessageSequenceNO();
                msgSequence = readMiFareExpressMessageClass.MessageSequence;

                DHSPMessageBytes = metaClass.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Build Read MiFare Express Message failed", messageData?.MACAddress), messageData?.TransactionID), ex);
                DHSPMessageBytes = null;
            }
            return DHSPMessageBytes;
        }


        #region MiFareStandard Read messages

        //  Class 7 - Reads the card by reading the header block and then reading everything in the card.
        //  This message assumes that the card is being used like a Norravio MiFare Standard
        public byte[] BuildReadMifareStandardMessage(SymelorEncoderMessageData messageData, out uint msgSequence, bool bNeedsTransform = true)
        {
            byte[] bytReturnVal = null;

            msgSequence = 0;
            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                M_iDHSP DHSPMetaClass = new M_iDHSP(eEncoderMessageClass.ReadMIFAREStandard);
                iDHSP_ReadMIFAREStandard DHSPMessage = (iDHSP_ReadMIFAREStandard)DHSPMetaClass.GetMessage();

                Hex hex = new Hex(messageData.MACAddress);  // Get the MAC ID - format string to get rid of ":"

                Array.Copy(hex.ToBytes(), DHSPMessage.EncoderUniqueID, 6);
                DHSPMessage.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                DHSPMessage.MessageTime = DateTime.Now;
                DHSPMessage.MessageSequence = EncoderTools.GetDHSPMessageSequenceNO();
                DHSPMessage.useKeyAuto = true;                              // Use the "Key_Auto" byte of the DHSP message to use the MAD sector

                msgSequence = DHSPMessage.MessageSequence;

                // The read list is built as "0,1,2,3": sectors 0 to 3, comma-separated. The loop
                // then trims the trailing comma. The list ends up like this only if sReadBlockList
                // starts empty; if it starts null, string concatenation treats it as empty.
                for (int iSector = 0; iSector < 4; iSector++)
                {
                    DHSPMessage.sReadBlockList = DHSPMessage.sReadBlockList + iSector + ",";        // Add a comma seperator to delimit sectors
                }
                DHSPMessage.sReadBlockList = DHSPMessage.sReadBlockList.Remove(DHSPMessage.sReadBlockList.Length - 1); // trim trialing comma 

                bytReturnVal = DHSPMetaClass.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Build Read Mifare Standard Message failed.", messageData?.MACAddress), messageData?.TransactionID), ex);
            }

            return bytReturnVal;
        }

        #endregion

        #region MiFareStandard Write messages

        //  Class 8 - Writes sectors in the card.
        public byte[] BuildWriteMifareStandardMessage(SymelorEncoderMessageData messageData, out uint messageSequence, bool bNeedsTransform = true)
        {
            byte[] DHSPMessageBytes = null;

            messageSequence = 0;
            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                MifareClassicCardBase LKey = null;
                switch (messageData.CardSize)
                {
                    case MifareCardSize.Classic_1K:
                        // The image is parsed according to the declared CardSize, and the length
                        // of the card UID is passed in with it. A CardSize outside the listed
                        // cases logs an error and returns null without building a message.
                        LKey = MifareClassic1K.FromBytes(messageData.KeyImage, messageData.CardUID.Length);
                        break;
                    case MifareCardSize.Classic_Mini:
                        LKey = MifareClassicMini.FromBytes(messageData.KeyImage, messageData.CardUID.Length);
                        break;
                    case MifareCardSize.Classic_4K:
                        LKey = MifareClassic4K.FromBytes(messageData.KeyImage, messageData.CardUID.Length);
                        break;
                    case MifareCardSize.Classic_2KPlus:
                        LKey = MifareClassic2KPlus.FromBytes(messageData.KeyImage, messageData.CardUID.Length);
                        break;
                    default:
                        Logger.Error(LogExtention.AddTransactionId(
                            LogExtention.AddMacAddress($"Build Write Mifare Standard Message: cannot determine card size (CardSize: {messageData.CardSize}).", messageData.MACAddress), messageData.TransactionID)
                            );
                        return null;
                }

                M_iDHSP DHSPMetaClass = new M_iDHSP(eEncoderMessageClass.WriteMIFAREStandard);
                iDHSP_WriteMIFAREStandard DHSPMessage = (iDHSP_WriteMIFAREStandard)DHSPMetaClass.GetMessage();

                DHSPMessage.useKeyAuto = messageData.UseKeyAuto;             // eUseKeyAuto = true (DHSP message value is 0) Use the "Key_Auto" byte of the DHSP message to use the MAD sector
                                                                             // eUseKeyAuto = false (DHSP message value is 1) Use the keys provided in the key string of the message
                DHSPMessage.EncoderUniqueID = new Hex(messageData.MACAddress).ToBytes();
                DHSPMessage.MessageSequence = EncoderTools.GetDHSPMessageSequenceNO();
                messageSequence = DHSPMessage.MessageSequence;
                DHSPMessage.MessageTime = DateTime.Now;
                DHSPMessage.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                // WriteEnd is set and AddToList() is called with no block before any block data is
                // added, so this entry is always first in the list.
                DHSPMessage.WriteEnd = true;
                DHSPMessage.AddToList();

                // Write the Sector Data to the DHSP:
                // e.g.: A 1K card, will have 0 to 15 sectors, each sector will have 4 blocks and block numbers will be from 0 to (16*4-1).
                int i_NextStartBlockNum = LKey.AllSectorBlocksCount;
                int iBlockCounter = 0;

                // Write the data from the card into the download packet in reverse order 
                for (int iSector = LKey.SectorsCount - 1; iSector >= 0; iSector--)
                {
                    int iCurrent_Blocks_Count = LKey.GetBlocCountInSector(iSector);
                    // Sectors are walked last to first, so each pass steps back from the total
                    // block count by the blocks already counted plus this sector's own. Example: a
                    // 1K card has 64 blocks in 16 sectors of 4, so sector 15 starts at 64 - 4 - 0
                    // = 60 and sector 14 at 64 - 4 - 4 = 56.
                    int i_TempStartBlockNum = i_NextStartBlockNum - iCurrent_Blocks_Count - iBlockCounter;

                    // Write the sector data into the download packet.
                    for (int iBlk = 0; iBlk < iCurrent_Blocks_Count; iBlk++, i_TempStartBlockNum++)
                    {
                        // Block 0 of sector 0 is never added to the write list, so nothing is ever
                        // sent for absolute block 0.
                        if ((iSector == 0) && (iBlk == 0))
                        {
                            continue; //  Skip the block where the data is already there.
                        }

                        byte[] bytBlockData = LKey.GetBlocData(iSector, iBlk);
                        iDHSP_WriteMIFAREStandard.BlockInfo DataToWrite = new iDHSP_WriteMIFAREStandard.BlockInfo();
                        // Each entry is one block-number byte followed by the block data, so a
                        // 16-byte block becomes a 17-byte entry.
                        DataToWrite.m_WriteBlockData = new byte[bytBlockData.Length + 1];   // 1 is for the block number
                        // The absolute block number is packed into one byte, so a number above 255
                        // keeps only its low 8 bits.
                        DataToWrite.m_WriteBlockData[0] = (byte)i_TempStartBlockNum;
                        Array.Copy(bytBlockData, 0, DataToWrite.m_WriteBlockData, 1, bytBlockData.Length);

                        DHSPMessage.AddToList(DataToWrite);
                    }
                    iBlockCounter += iCurrent_Blocks_Count;
                }

                DHSPMessageBytes = DHSPMetaClass.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("BuildWriteMifareStandardMessage failed.", messageData?.MACAddress), messageData?.TransactionID), ex);
            }

            return DHSPMessageBytes;
        }

        #endregion


        /// <summary>
        /// Class 17 - Cancels the currently executing command
        /// </summary> 
        public byte[] BuildCancelMessage(SymelorEncoderMessageData messageData, out uint messageSequence, bool bNeedsTransform = true)
        {
            byte[] DHSPMessageBytes = null;

            messageSequence = 0;
            try
            {
                if (Equals(messageData, null))
                    throw new ArgumentNullException(nameof(messageData));

                // The cancel message uses the CancelReadMIFAREStandard class, and its payload is
                // cast to the cancel-pending-operation type.
                M_iDHSP DHSPMetaClass = new M_iDHSP(eEncoderMessageClass.CancelPendingOps);
                var DHSPMessage = (iDHSP_CancelPendingOperation)DHSPMetaClass.GetMessage();

                Hex hex = new Hex(messageData.MACAddress);  // Get the MAC ID - format string to get rid of ":"

                Array.Copy(hex.ToBytes(), DHSPMessage.EncoderUniqueID, 6);
                DHSPMessage.TransactionID = Convert.ToUInt32(messageData.TransactionID);
                DHSPMessage.MessageTime = DateTime.Now;
                DHSPMessage.MessageSequence = EncoderTools.GetDHSPMessageSequenceNO();
                
                messageSequence = DHSPMessage.MessageSequence;
                
                DHSPMessageBytes = DHSPMetaClass.Serialize(bNeedsTransform);
            }
            catch (Exception ex)
            {
                Logger.Error(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Build Cancel message failed)", messageData?.MACAddress), messageData?.TransactionID), ex);
                DHSPMessageBytes = null;
            }
            return DHSPMessageBytes;
        }

        #endregion Write EncoderMessages




        //#########################################################
        // Managing of DHSP Messages Coming Back from the Encoders
        //#########################################################
        #region Read EncoderMessages - from encoder


        // Class 2 - Identifies the encoder type and returns the values set in the DHSP_EncoderIdentification message
        public iDHSP_EncoderIdentification ReadEncoderIdentificationMessage(byte[] rawData, bool bNeedsTransform = true)
        {
            iDHSP_EncoderIdentification retVal = null;
            try
            {
                if (rawData == null)
                    throw new ArgumentNullException(nameof(rawData));

                M_iDHSP dhspMetaClass = new M_iDHSP();

                if (dhspMetaClass.DeSerialize(rawData, bNeedsTransform))
                {
                    if (dhspMetaClass.GetMessageClass() == eEncoderMessageClass.EncoderIdentify)
                    {
                        retVal = (iDHSP_EncoderIdentification)dhspMetaClass.GetMessage();
                        if (Logger.IsDebugEnabled)
                        {
                            // encoderVersion: The first byte is the DHSP version, and the second byte is the feature level.  
                            //      for example, a value of feature level 3 and version 1 is "0301" in hex.
                            byte[] version = BitConverter.GetBytes(retVal.EncoderVersion);
                            // EncoderVersion is split with BitConverter, so on a little-endian
                            // host version[1] is the high byte and version[0] the low byte.
                            // Example: 0x0301 prints as "3.1".
                            string eVersion = $"{Convert.ToInt16(version[1])}.{Convert.ToInt16(version[0])}";

                            Hex encoderMac = new Hex(retVal.EncoderUniqueID);
                            string debugMessage = "Encoder Identification Message information details:\r\n" +
                                $"  - Encoder MAC: {encoderMac}\r\n" +
                                $"  - identificationMessage.EncoderVersion: {eVersion}\r\n" +
                                $"  - identificationMessage.BuildDate: {retVal.BuildDate}\r\n" +
                                $"  - identificationMessage.Label: {(retVal.Label != null ? retVal.Label : "Empty")}\r\n" +
                                $"  - identificationMessage.ConfigState: {(retVal.ConfigState != null ? retVal.ConfigState : "Empty")}\r\n" +
                                $"  - identificationMessage.ServerName: {(retVal.ServerName != null ? retVal.ServerName : "Empty")}\r\n" +
                                $"  - identificationMessage.ServerIP: {new IPAddress(ReverseBytes(retVal.ServerIP))}\r\n" +
                                $"  - identificationMessage.DeviceIP: {new IPAddress(ReverseBytes(retVal.DeviceIP))}\r\n" +
                                $"  - identificationMessage.LocalDNSIP: {new IPAddress(ReverseBytes(retVal.LocalDNSIP))}\r\n" +
                                $"  - identificationMessage.NetworkGatewayIP: {new IPAddress(ReverseBytes(retVal.NetworkGatewayIP))}\r\n" +
                                $"  - identificationMessage.DeviceNetMask: {new IPAddress(ReverseBytes(retVal.DeviceNetMask))}\r\n";

                            Logger.Debug(LogExtention.AddMacAddress(debugMessage, encoderMac.ToString()));
                        }
                    }
                    else
                        Logger.Error("ReadEncoderIdentificationMessage failed: Did not receive an EncoderIdentification message.");
                }
                else
                    Logger.Error("Could not deserialize incoming raw data message for DHSP EncoderIdentification.");
            }
            catch (Exception ex)
            {
                Logger.Error("ReadEncoderIdentificationMessage failed", ex);
            }
            return retVal;
        }

        // Class 16 Sub-message "MiscellaneousControl" - Returns miscellaneous messages back from the Encoder.
        // * Key Card Insertion  (iDHSP_MiscellaneousControl.CardIsPlus, iDHSP_MiscellaneousControl.CardType)
        public iDHSP_MiscellaneousControl ReadEncoderMiscellaneousMessage(byte[] rawData, bool bNeedsTransform = true)
        {
            iDHSP_MiscellaneousControl retVal = null;
            try
            {
                if (rawData == null)
                    throw new ArgumentNullException(nameof(rawData));

                M_iDHSP dhspMetaClass = new M_iDHSP();

                if (dhspMetaClass.DeSerialize(rawData, bNeedsTransform))
                {
                    if (dhspMetaClass.GetMessageClass() == eEncoderMessageClass.MiscellaneousControl)
                    {
                        retVal = (iDHSP_MiscellaneousControl)dhspMetaClass.GetMessage();

                        if (Logger.IsDebugEnabled)
                        {
                            string strMisMessage = "Read Encoder Miscellaneous Message information details:\r\n" +
                                $"  - MiscMesg.CardDetectedVal: {retVal.CardDetectedVal}\r\n" +
                                $"  - MiscMesg.CardIsPlus: {retVal.CardIsPlus}\r\n" +
                                $"  - MiscMesg.CardPresenceWaitVal: {retVal.CardPresenceWaitVal}\r\n" +
                                $"  - MiscMesg.CardRemovedWaitVal: {retVal.CardRemovedWaitVal}\r\n" +
                                $"  - MiscMesg.CardType: {retVal.CardType}\r\n" +
                                $"  - MiscMesg.EraseCard: {retVal.EraseCard}\r\n" +
                                $"  - MiscMesg.IdentifyRequestVal: {retVal.IdentifyRequestVal}\r\n" +
                                $"  - MiscMesg.RequestIdentify: {retVal.RequestIdentify}\r\n" +
                                $"  - MiscMesg.ResetEncoder: {retVal.ResetEncoder}\r\n" +
                                $"  - MiscMesg.SetCardPresenceDetection: {retVal.SetCardPresenceDetection}\r\n" +
                                $"  - MiscMesg.SetCardRemovalDetection: {retVal.SetCardRemovalDetection}\r\n" +
                                $"  - MiscMesg.SetTime: {retVal.SetTime}\r\n" +
                                $"  - MiscMesg.TransactionID: {retVal.TransactionID}\r\n" +
                                $"  - MiscMesg.MessageSequence: {retVal.MessageSequence}\r\n";

                            // If EncoderUniqueID is null, an empty array is substituted so the log
                            // formatting does not throw.
                            Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress(strMisMessage, BitConverter.ToString(retVal.EncoderUniqueID ?? new byte[0])), retVal.TransactionID.ToString()));
                        }
                    }
                    else
                        Logger.Error("ReadEncoderMiscellaneousMessage failed: Did not receive a Miscellaneous message.");
                }
                else
                    Logger.Error("ReadEncoderMiscellaneousMessage could not deserialize message from raw data.");
            }
            catch (Exception ex)
            {
                Logger.Error("ReadEncoderMiscellaneousMessage failed: ", ex);
            }
            return retVal;
        }

        // Class 6 - Reads from the Encoder as a result of a "MiFareExpress" read request.  (encoder interprets card)
        // Message has fields about the card, IE CardInfo.CardType, CardInfo.KeyType, and others.
        // Also has the key image of the card.
        public iDHSP_ReadMIFAREResult ReadMifareResultMessage(byte[] rawData, bool bNeedsTransform = true)
        {
            iDHSP_ReadMIFAREResult retVal = null;
            try
            {
                if (rawData == null)
                    throw new ArgumentNullException(nameof(rawData));

                M_iDHSP dhspMetaClass = new M_iDHSP();

                if (dhspMetaClass.DeSerialize(rawData, bNeedsTransform))
                {
                    // The class is checked before the cast. A parsed message of another class
                    // returns null instead of throwing an invalid cast.
                    if (dhspMetaClass.GetMessageClass() == eEncoderMessageClass.ReadMIFAREResult)
                        retVal = (iDHSP_ReadMIFAREResult)dhspMetaClass.GetMessage();
                    else
                        Logger.Error("ReadMifareResultMessage failed: Did not receive a ReadMIFAREResult message.");
                }
                else
                    Logger.Error("ReadMifareResultMessage could not deserialize message from raw data.");
            }
            catch (Exception ex)
            {
                Logger.Error("ReadMifareResultMessage failed: ", ex);
            }
            return retVal;
        }

        // Class 9 - Reads from the Encoder as a result of a "MiFare Standard" read request.  (encoder returns data and raw bytes for our processing)
        public iDHSP_TransactionStatus ReadEncoderTransactionStatusMessage(byte[] rawData, bool bNeedsTransform = true)
        {
            M_iDHSP iDHSP = null;
            iDHSP_TransactionStatus transactionStatus = null;
            try
            {
                if (rawData == null)
                    throw new ArgumentNullException(nameof(rawData));

                iDHSP = new M_iDHSP();

                if (iDHSP.DeSerialize(rawData, bNeedsTransform))
                {
                    if (iDHSP.GetMessageClass() == eEncoderMessageClass.TransactionStatus)
                    {
                        transactionStatus = (iDHSP_TransactionStatus)iDHSP.GetMessage();
                    }
                    else
                        Logger.Error("ReadEncoderTransactionStatusMessage failed: Did not receive a TransactionStatus message.");
                }
                else
                    Logger.Error("ReadEncoderTransactionStatusMessage could not deserialize message from raw data.");
            }
            catch (Exception ex)
            {
                Logger.Error("ReadEncoderTransactionStatusMessage failed: ", ex);
            }
            return transactionStatus;
        }


        #endregion Read EncoderMessages




        // Below are not DHSP message building functions, these determine the type of message we've received from the Encoder
        #region Support functions to determine message class, validate the attributes of the message, determine and return the size of the message, and also look for the message sync characters

        /// <summary>
        /// IdentifyMessageClass - Look at the incoming message (byte array) and return the type of class for reading it
        /// in other functions.
        /// </summary>
        /// <param name="inMessage">Incoming DHSP Message from Encoder</param>
        /// <returns>Message Class Type</returns>
        public eEncoderMessageClass IdentifyMessageClass(byte[] inMessage, bool bNeedsTransform = true)
        {
            eEncoderMessageClass retVal = eEncoderMessageClass.UNDEFINDED;
            try
            {
                M_iDHSP DHSPObj = new M_iDHSP();

                // A null or unparseable buffer gives Undefined; if DeSerialize throws instead, the
                // exception is logged here.
                if (DHSPObj.DeSerialize(inMessage, bNeedsTransform))
                    retVal = DHSPObj.GetMessageClass();
            }
            catch (Exception ex)
            {
                Logger.Error("Identify message class failed", ex);
            }
            return retVal;
        }

        ///<summary>
        /// Identifies the 4 byte DHSP starting sync packet
        /// returns bool result
        ///</summary>
        public bool IdentifyEncoderMessageStartSync(byte[] inBuffer)
        {
            // The buffer must hold at least 4 bytes. A null or shorter buffer throws, because
            // nothing here catches it.
            return (inBuffer[0] == 0xA1) && (inBuffer[1] == 0xB2) && (inBuffer[2] == 0xC3) && (inBuffer[3] == 0xD4);
        }

        /// <summary>
        /// Returns the size in bytes of a message (via DHSP message lengths)
        /// </summary>
        public int GetMessageLength(byte[] inBuffer)
        {
            // The message length is read little-endian from bytes 4 to 7, just after the four sync
            // bytes. Example: bytes 10 00 00 00 give 16. The buffer must hold at least 8 bytes,
            // otherwise an index exception is thrown. A top byte of 0x80 or higher makes the
            // result negative.
            return inBuffer[4] + (inBuffer[5] << 8) + (inBuffer[6] << 16) + (inBuffer[7] << 24);
        }


        /// <summary>
        /// Returns true if the outgoing message is valid
        /// Assumption is that the message parameter contains a deserialization image of the message structure.
        /// </summary>
        public bool ValidateOutgoingMessage(byte[] mesg, int miscFeature = 0, bool bNeedsTransform = true)
        {
            // Receives the output of M_iDHSP.Serialize() as the input mesg parameter. 
            // Only works against the valid DHSP messages Server sends out, not the Device response DHSP messages
            bool RetVal = false;

            M_iDHSP DHSPMsg = new M_iDHSP();
            // The result of DeSerialize is ignored, so a message that fails to parse falls through
            // to GetMessageClass.
            DHSPMsg.DeSerialize(mesg, bNeedsTransform);
            iDHSP message = null;

            switch (DHSPMsg.GetMessageClass())
            {
                case eEncoderMessageClass.EncoderConfiguration:
                    message = (iDHSP_EncoderConfiguration)DHSPMsg.GetMessage();
                    RetVal = true;
                    break;
                case eEncoderMessageClass.ACSPropertyCode:
                    message = (iDHSP_ACSPropertyCode)DHSPMsg.GetMessage();
                    RetVal = true;
                    break;
                case eEncoderMessageClass.MiscellaneousControl:
                    message = (iDHSP_MiscellaneousControl)DHSPMsg.GetMessage();
                    // miscFeature selects which flag must be set: 1 is SetTime, 2 is card presence
                    // detection, 3 is card removal detection and 4 is RequestIdentify. Any other
                    // value, including the default 0, leaves the result false.
                    switch (miscFeature)
                    {
                        case 1:
                            RetVal = ((iDHSP_MiscellaneousControl)message).SetTime;
                            break;
                        case 2:
                            RetVal = ((iDHSP_MiscellaneousControl)message).SetCardPresenceDetection;
                            break;
                        case 3:
                            RetVal = ((iDHSP_MiscellaneousControl)message).SetCardRemovalDetection;
                            break;
                        case 4:
                            RetVal = ((iDHSP_MiscellaneousControl)message).RequestIdentify;
                            break;
                    }
                    break;
                case eEncoderMessageClass.ReadMIFAREExpress:
                    message = (iDHSP_ReadMIFAREExpress)DHSPMsg.GetMessage();
                    RetVal = true;
                    break;
                case eEncoderMessageClass.ReadMIFAREStandard:
                    message = (iDHSP_ReadMIFAREStandard)DHSPMsg.GetMessage();
                    RetVal = true;
                    break;
                case eEncoderMessageClass.WriteMIFAREStandard:
                    message = (iDHSP_WriteMIFAREStandard)DHSPMsg.GetMessage();
                    RetVal = true;
                    break;
                default:
                    // This method catches nothing, so this exception, and any other parse
                    // exception, reaches the caller. Every other method in this class that builds
                    // or reads a message catches and logs errors, and all of them except the
                    // identify message return null.
                    throw (new Exception("Could not identify incoming DHSP message."));
            }

            return RetVal;
        }

        private uint ReverseBytes(uint inValue)
        {
            // The byte swap is delegated to EncoderTools. It is used in both directions, to put
            // IPv4 addresses into the message and to read them back.
            return EncoderTools.ReverseBytes(inValue);
        }
        #endregion
    }
}
