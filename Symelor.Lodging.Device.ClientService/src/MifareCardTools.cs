/*
 * Turns encoder protocol messages into card-level results for MIFARE cards, through one lazily
 * created shared instance. ProcessCardDetectResponse reads a card-detect control message and
 * builds a MifareMediaInfo holding a copy of the card UID, the encoder address, the transaction
 * ID, the card size and the Plus and virgin flags. BuildReadMifareCardResultMessage then takes
 * that media info together with a read-result message and builds a ReadMifareCardResult with the
 * UID, the size and one 16-byte image per block read. Detection therefore supplies the UID and
 * size that the read result reports.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Symelor.Framework.DeviceMessage.Lib.log;
using Symelor.Lodging.Common.Encoding;
using Symelor.Lodging.Common.Logging;
using Symelor.Lodging.Mifare.Common;
using Symelor.Wireless.BLayer.WirelessTools;

namespace Symelor.Lodging.Device.ClientService
{
    public class MifareCardTools : IDisposable
    {
        /// <summary>
        /// Guards the lazy creation in Instance, so concurrent first calls still get a single
        /// object.
        /// </summary>
        private static readonly object Padlock = new object();
        private static readonly ILogger Logger = LogManager.GetLogger<MifareCardTools>();

        private static MifareCardTools _instance;
        public static MifareCardTools Instance
        {
            get
            {
                lock (Padlock)
                {
                    // The lock is taken on every get, and the null-coalescing assignment creates
                    // the instance only on the first access.
                    return _instance ?? (_instance = new MifareCardTools());
                }
            }
        }
        /// <summary>
        /// The private constructor makes Instance the only way to get an object.
        /// </summary>
        private MifareCardTools()
        {
        }

        /// <summary>
        /// Dispose(bool) has an empty body, so disposing here only suppresses finalization.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        protected virtual void Dispose(bool disposing)
        {
        }

        /// <summary>
        /// Returns null after logging when either argument is null. Otherwise the result starts as
        /// CompletedFailed and becomes CompletedSuccess only when the device reports OK. The UID
        /// and size come from mediaInfo, not from the read message. An exception after the result
        /// is created is logged and swallowed, and the partly filled result is returned marked
        /// failed.
        /// </summary>
        public ReadMifareCardResult BuildReadMifareCardResultMessage(MifareMediaInfo mediaInfo, iDHSP_ReadMIFAREResult msgReadMifareResultObj)
        {
            // blockIndex is the KeyImage row index and advances in step with the foreach.
            var blockIndex = 0;
            ReadMifareCardResult returnObj = null;
            try
            {
                if (mediaInfo != null && msgReadMifareResultObj != null)
                {
                    // Because the status starts as failed, any path that never reaches the OK
                    // branch still reports failure.
                    returnObj = new ReadMifareCardResult {
                        EncoderMacAddress = new Symelor.Framework.Toolbox.Hex(msgReadMifareResultObj.EncoderUniqueID).ToString(),
                        ReadStatus = eEncoderTransactionState.CompletedFailed,
                        TransactionID = msgReadMifareResultObj.TransactionID.ToString()
                    };

                    if (msgReadMifareResultObj.ReadStatus.Equals(iDHSP_ReadMIFAREResult.eReadResult.OK))
                    {
                        returnObj.ReadStatus = eEncoderTransactionState.CompletedSuccess;
                        returnObj.ErrorMessage = string.Empty;

                        // The UID is copied, so the result does not share its array with
                        // mediaInfo.
                        returnObj.CardUID = new Byte[mediaInfo.CardUID.Length];
                        Array.Copy(mediaInfo.CardUID, returnObj.CardUID, mediaInfo.CardUID.Length);

                        returnObj.CardSize = mediaInfo.CardSize;

                        IList<iDHSP_ReadMIFAREResult.BlockInfo> blocksRead = msgReadMifareResultObj.GetBlockList();
                        // There is one row per block, in the order GetBlockList returns them.
                        returnObj.KeyImage = new byte[blocksRead.Count][];
                        foreach (iDHSP_ReadMIFAREResult.BlockInfo item in blocksRead)
                        {
                            returnObj.KeyImage[blockIndex] = new byte[16];
                            // Skips the first two bytes of each block record and takes the next
                            // 16. For example, an 18-byte record gives bytes 2 to 17. A shorter
                            // record makes Array.Copy throw, and the catch below marks the result
                            // failed.
                            Array.Copy(item.m_CompleteBlockDataRead, 2, returnObj.KeyImage[blockIndex], 0, 16);
                            blockIndex = blockIndex + 1;
                        }
                    }
                    else
                    {
                        returnObj.ReadStatus = eEncoderTransactionState.CompletedFailed;
                    }
                }
                else
                {
                    var cardUid = mediaInfo != null ? BitConverter.ToString(mediaInfo.CardUID).AddMacAddress(mediaInfo.EncoderMACAddress) : "";
                    Logger.Error($"Build Read MifareCardResult Message received null parameter(s) CardUid = {cardUid}");
                    return null;
                }
            }
            catch (Exception ex)
            {
                // Logs the UID when mediaInfo is available and keeps whatever fields were already
                // set on returnObj.
                Logger.Error($"{(mediaInfo != null ? $"Build Read Mifare Card ResultMessage failed. CardUid = {BitConverter.ToString(mediaInfo.CardUID)}".AddMacAddress(mediaInfo.EncoderMACAddress) : "Build Read Mifare Card ResultMessage failed. CardUid = null")}", ex);
                if (returnObj != null)
                {
                    returnObj.ReadStatus = eEncoderTransactionState.CompletedFailed;
                }
            }
            return returnObj;
        }
        /// <summary>
        /// Always sets CardDetected to true, and sets IsVirging to true only for the two virgin
        /// types. Unlike the read builder, it logs and rethrows any exception instead of returning
        /// a failed object.
        /// </summary>
        public MifareMediaInfo ProcessCardDetectResponse(iDHSP_MiscellaneousControl msgMiscellaneousControlObj)
        {
            MifareMediaInfo returnObj = null;
            try
            {
                returnObj = new MifareMediaInfo();
                // Unknown stays in place unless the switch below sets a size.
                returnObj.CardSize = MifareCardSize.Unknown;

                // DeviceUniqueID holds the encoder ID here and is reused at the reassignment below
                // for the card UID, which only the debug log uses.
                Symelor.Framework.Toolbox.Hex DeviceUniqueID = new Symelor.Framework.Toolbox.Hex(msgMiscellaneousControlObj.EncoderUniqueID);
                returnObj.EncoderMACAddress = DeviceUniqueID.ToString();
                returnObj.TransactionID = msgMiscellaneousControlObj.TransactionID.ToString();
                returnObj.IsMifarePlus = msgMiscellaneousControlObj.CardIsPlus;
                returnObj.IsVirging = false;
                returnObj.CardDetected = true;

                returnObj.CardUID = new Byte[msgMiscellaneousControlObj.CardUID.Length];
                Array.Copy(msgMiscellaneousControlObj.CardUID, returnObj.CardUID, msgMiscellaneousControlObj.CardUID.Length);
                DeviceUniqueID = new Symelor.Framework.Toolbox.Hex(returnObj.CardUID);

                // The size depends on the CardIsPlus flag. For example, 1K standard with the flag
                // gives Classic_2KPlus and without it Classic_1K, while PLUS_2K with the flag
                // gives Classic_4KPlus. Both virgin types always give Classic_4KPlus, whatever the
                // flag says.
                switch (msgMiscellaneousControlObj.CardType)
                {
                    case ((Byte)eMifareCardTypes.MIFARE_1K_STANDARD): returnObj.CardSize = returnObj.IsMifarePlus ? MifareCardSize.Classic_2KPlus : MifareCardSize.Classic_1K; break;
                    case ((Byte)eMifareCardTypes.MIFARE_4K_STANDARD): returnObj.CardSize = returnObj.IsMifarePlus ? MifareCardSize.Classic_4KPlus : MifareCardSize.Classic_4K; break;
                    case ((Byte)eMifareCardTypes.MIFARE_MINI_STANDARD): returnObj.CardSize = MifareCardSize.Classic_Mini; break;
                    case ((Byte)eMifareCardTypes.MIFARE_PLUS_2K): returnObj.CardSize = returnObj.IsMifarePlus ? MifareCardSize.Classic_4KPlus : MifareCardSize.Classic_2KPlus; break;
                    case ((Byte)eMifareCardTypes.MIFARE_1K_AS_VIRGIN): returnObj.CardSize = MifareCardSize.Classic_4KPlus; returnObj.IsVirging = true; break;
                    case ((Byte)eMifareCardTypes.MIFARE_4K_AS_VIRGIN): returnObj.CardSize = MifareCardSize.Classic_4KPlus; returnObj.IsVirging = true; break;

                    // Ultralight types, like any unlisted type, leave CardSize as Unknown.
                    case ((Byte)eMifareCardTypes.MIFARE_ULTRALITE):
                    case ((Byte)eMifareCardTypes.MIFARE_ULTRALITE_C):
                    case ((Byte)eMifareCardTypes.MIFARE_ULTRALITE_EV1): break;
                };

                // The debug text is built only when debug logging is on, which avoids the string
                // work otherwise.
                if (Logger.IsDebugEnabled)
                {
                    var detectionResults = new StringBuilder();
                    detectionResults.Append($"ProcessCardDetectResponse\r\n");
                    detectionResults.AppendFormat($"  - CardUID: {DeviceUniqueID} - Length: {returnObj.CardUID.Length.ToString()}\r\n");
                    detectionResults.AppendFormat($"  - TransactionID: {returnObj.TransactionID}\r\n");
                    detectionResults.AppendFormat($"  - CardSize: {returnObj.CardSize.ToString()}\r\n");
                    detectionResults.AppendFormat($"  - Is Mifare Plus: {returnObj.IsMifarePlus}\r\n");
                    detectionResults.AppendFormat($"  - IsVirgin: {returnObj.IsVirging.ToString()}\r\n");
                    Logger.Debug(detectionResults.ToString());

                }
            }
            catch (Exception ex)
            {
                // returnObj is already assigned by this point unless its constructor threw, so the
                // UID of the failed card can be logged.
                var cardUid = returnObj != null ? BitConverter.ToString(returnObj.CardUID) : "";
                Logger.Error($"an exception happened in Process Card Detect. CardUid = {cardUid}", ex);
                // The bare throw rethrows the original exception with its stack trace intact.
                throw;
            }
            return returnObj;
        }
    }
}
