/*
 * Serializes keycard requests to a USB encoder and turns the encoder's asynchronous replies into
 * blocking results. One lazily created instance registers callbacks with the encoder library. Each
 * request method builds a message, creates a TaskCompletionSource under _cancelSyncLock, sends the
 * payload and waits with a timeout until the matching callback completes that source. Replies
 * arrive through ProcessMessagesReceivedFromEncoder, which routes card detect, read result and
 * transaction status messages to the waiting source. A cancel request or a nonzero internal status
 * completes every pending source with null, and the request methods report that as a cancelled
 * operation. Identify, time and property code messages and connection state changes are handled in
 * the callbacks without a waiting caller.
 */
using System;
using System.Configuration;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Symelor.Framework.DeviceMessage.Lib;
using Symelor.Framework.DeviceMessage.Lib.log;
using Symelor.Framework.Toolbox;
using Symelor.Framework.USBDevices.Lib;
using Symelor.Lodging.Common.Encoding;
using Symelor.Lodging.Common.Logging;
using Symelor.Lodging.Common.SignalR.Helpers;
using Symelor.Lodging.Mifare.Common;
using Symelor.Wireless.BLayer.WirelessTools;

namespace Symelor.Lodging.Device.ClientService
{
    /// <summary>
    /// The DevicesManager class manages access to the encoder.
    /// </summary>
    public class DevicesManager : IDisposable
    {
        /// <summary>
        /// This TaskCompletionSource returns the Miscellaneous Control message result that is sent when and encoder is
        /// detecting a card.
        /// </summary>
        TaskCompletionSource<iDHSP_MiscellaneousControl> _taskSyncReceiveCardDetectFromEncoder;

        /// <summary>
        /// This TaskCompletionSource returns the transaction status after the an encoding operation has been completed.
        /// </summary>
        TaskCompletionSource<iDHSP_TransactionStatus> _taskSyncTransactionStatus;

        /// <summary>
        /// This TaskCompletionSource returns the result when an encoder has performed a read operation.
        /// </summary>
        TaskCompletionSource<iDHSP_ReadMIFAREResult> _taskSyncReadResult;

        #region class const fields

        /// <summary>
        /// Guards the creation of the three completion sources and their bulk completion in
        /// TerminateCurrentTasks, so a cancel never sees a source half replaced by a new request.
        /// It is separate from the instance lock taken by the Synchronized methods, which stays
        /// held for the whole wait.
        /// </summary>
        readonly object _cancelSyncLock = new object();
        /// <summary>
        /// Static lock for the lazy creation of the single instance in Instance.
        /// </summary>
        private static readonly object Padlock = new object();
        /// <summary>
        /// Starts true and is exposed through UseDHSPEncryption.
        /// </summary>
        private static bool _useDhspEncryption = true;
        /// <summary>
        /// Read from app settings on every access. A missing key counts as false. Text that
        /// bool.Parse cannot read throws FormatException, which Initialize logs as fatal and
        /// rethrows.
        /// </summary>
        private bool _gatewayConfigurationEnabled => bool.Parse(ConfigurationManager.AppSettings["GatewayConfigurationEnabled"] ?? "false"); 
        #endregion

        #region class fields
        private static readonly LogMessages EventLog = new LogMessages("Symelor Lodging Encoder Client Service");
        private static readonly ILogger Logger = LogManager.GetLogger<DevicesManager>();
        /// <summary>
        /// Name of the last read variant, used only in log text. Because it is an instance field,
        /// an operation value other than the two read kinds keeps the name from the previous read.
        /// </summary>
        private string _readOperationName = string.Empty;
        private static DevicesManager _mInstance;
        /// <summary>
        /// Set only by InitializeStatic, from the WebAPIUrl setting.
        /// </summary>
        private static SignalRClientHelper _encoderHelper;
        /// <summary>
        /// Last connection state logged by SetEncoderState. It is static, so every caller shares it
        /// and a warning is written only when the state differs from the previous call. It starts
        /// as Offline, so the first Offline report logs nothing.
        /// </summary>
        private static eEncoderConnectionState _lastEncoderStatus = eEncoderConnectionState.Offline;
        /// <summary>
        /// Wait limit in milliseconds (60 seconds) for encode, read, erase and card removal
        /// replies. Card detect computes its own limit instead.
        /// </summary>
        private const int OperationTimeout = 60000;

        #endregion

        #region public constructors

        /// <summary>
        /// Creates the device manager and starts listening to the encoder.
        /// </summary>
        private DevicesManager()
        {
            // Hooks the encoder callbacks. If this throws, the constructor fails and Instance
            // leaves _mInstance null, so the next access tries again.
            Initialize();
        }

        #endregion

        #region public properties

        public static DevicesManager Instance
        {
            // Creates the manager on first access under Padlock, so concurrent first callers share
            // one instance and the callbacks are registered once.
            get { lock (Padlock) { return _mInstance ?? (_mInstance = new DevicesManager()); } }
        }

        #endregion

        #region public events

        public delegate void EncoderOnlineEvent(string macAddress);
        /// <summary>
        /// Raised from ProcessIdentifyMessage with the hex form of the encoder's unique ID when
        /// OverrideRegistrationRequest is off. A handler exception triggers that method's retry
        /// loop.
        /// </summary>
        public event EncoderOnlineEvent EncoderOnline;
        public virtual void OnEncoderOnline(string macAddress)
        {

            // With no subscribers the null-conditional invoke does nothing.
            EncoderOnline?.Invoke(macAddress);
        }

        #endregion

        #region public methods

        /// <summary>
        /// Tidies up the device manager before shutdown by releasing the encoder library and the card tools.
        /// </summary>
        public void Dispose()
        {
            // Disposes the encoder library before the card tools. A failure in either is logged
            // with the encoder MAC and not rethrown, and a failure in the first skips the second.
            try
            {
                // Clear any threads or listener in the encoder library
                USBEncoderLib.Instance.Dispose();
                MifareCardTools.Instance.Dispose();
                EventLog.LogMessage("Device Manager Stopped");
                Logger.Info("Device Manager Stopped");
                
            }
            catch (Exception ex)
            {
                LogError(LogExtention.AddMacAddress("USBEncoderLib/MifareCardTools Cannot be disposed",USBEncoderLib.Instance.GetMACAddress(USBEncoderLib.eDeviceType.Encoder)), ex);
            }
        }

        public static bool UseDHSPEncryption => _useDhspEncryption;


        /// <summary>
        /// Reads WebAPIUrl from app settings and creates the SignalR helper with it. Any failure is
        /// logged as fatal and rethrown to the caller.
        /// </summary>
        private static void InitializeStatic()
        {
            try
            {
                string url = ConfigurationManager.AppSettings["WebAPIUrl"];
                _encoderHelper = new SignalRClientHelper(Logger, url);
            }
            catch (Exception e)
            {
                Logger.Fatal("Initialization of device manager failed to perform successfully.", e);
                throw;
            }
        }

        #endregion

        #region private methods

        /// <summary>
        /// Registers all four callbacks before listening starts, so messages the library raises
        /// once listening begins already have a consumer. The USB hub listener starts only when
        /// GatewayConfigurationEnabled is true. The callbacks lack the Synchronized attribute, so a
        /// request method that holds the instance lock while waiting does not block them.
        /// </summary>
        private void Initialize()
        {
            try
            {
                // Receives every raw message from the encoder and routes it to the pending
                // request.
                USBEncoderLib.Instance.ConsumerCallback = ProcessMessagesReceivedFromEncoder;
                USBEncoderLib.Instance.IdentifyConsumerCallback = BuildEncoderIdentifyMessage;
                // A nonzero status from this callback aborts all pending waits.
                USBEncoderLib.Instance.InternalEncoderStatusCallback = ProcessInternalStatusMessage;
                USBEncoderLib.Instance.EncoderConnectionStatusCallback = ProcessEncoderConnectionStatusMessage;
                USBEncoderLib.Instance.StartListenToEncoder();

                if (_gatewayConfigurationEnabled)
                {
                    USBEncoderLib.Instance.StartListenToUsbHub();
                }
            }
            catch (Exception ex)
            {
                Logger.Fatal(LogExtention.AddMacAddress("Initialization of device manager  failed to perform successfully.",GetMACAddress()), ex);
                throw;
            }
        }

        #endregion

        #region public methods[continued]

        /// <summary>
        /// This method returns a true value if an encoder is connected to the client machine.
        /// </summary>
        /// <returns>True value is returned if there is an encoder on line.</returns>
        public bool EncoderOnLine()
        {
            // Returns the library's online flag. Any exception is logged and the method answers
            // false instead of throwing.
            try
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddMacAddress("Encoder Online event performed", GetMACAddress()));
                }
                return USBEncoderLib.Instance.EncoderOnline;
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("EncoderOnline event failed to perform successfully", USBEncoderLib.Instance.GetMACAddress(USBEncoderLib.eDeviceType.Encoder)), e);
                
            }

            return false;
        }

        /// <summary>
        /// Asks the library for the encoder's MAC address. On failure it logs, tagging the message
        /// with the encoder product ID instead of the MAC, and returns an empty string.
        /// SetConnectedEncoderOnline and SetConnectedEncoderOffline treat that empty string as no
        /// encoder.
        /// </summary>
        public string GetMACAddress()
        {
            string result = string.Empty;
            try
            {
                result = USBEncoderLib.Instance.GetMACAddress(USBEncoderLib.eDeviceType.Encoder);

            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Obtaining MAC address event failed to perform successfully." , USBEncoderLib.Instance.GetEncoderProdId()), e);

            }
            return result;
        }

      
        #endregion

        #region Encoder requests

       /// <summary>
       /// Sends the caller's raw configuration payload unchanged, pauses one second, then sends a
       /// property code message through the same SendMessage path. Synchronized on the instance, so
       /// it cannot interleave with another request. Failures are logged with MAC and transaction
       /// ID and rethrown as they are, not wrapped.
       /// </summary>
       [MethodImpl(MethodImplOptions.Synchronized)]
        public void ConfigureEncoder(EncoderClientRequest messageData)
       {
            try
            {
                // send the property code.
                USBEncoderLib.Instance.SendMessage(messageData.Payload);
                // Prevents Encoder buffer issue in firmware.
                System.Threading.Thread.Sleep(1000);
                // This Property code is not being picked up by the receiveevent, for some reason. So we're sending it from here.
                this.SendPropertyCodeToEncoderExternal(messageData.MACAddress);
               
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Send Configuration to encoder failed to perfom successfully",
                    messageData.MACAddress), messageData.TransactionID), e);
                throw;
            }
        }

        #region ProcessDetectCardRequest

        /// <summary>
        /// Asks the encoder to detect a card and blocks until a Miscellaneous Control reply, a
        /// cancel or a timeout. Only MAC and transaction ID are copied into the message data, and
        /// the wait length comes from that data's CardPresenceWaitVal. ProcessReadKeyRequest and
        /// ProcessEraseKey call it while already holding the same instance lock, which works
        /// because the monitor is reentrant.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public MifareMediaInfo ProcessDetectCardRequest(EncoderClientRequest messageData)
        {
            try
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress(
                        "Process of Detect Card request.", messageData.MACAddress), messageData.TransactionID));
                }

                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData
                {
                    MACAddress = messageData.MACAddress, 
                    TransactionID = messageData.TransactionID
                };

                uint messageIdx;

                var msgPayload = SymelorEncoderMessagesHelper.Instance.BuildCardDetectMessage(encoderMsgData, out messageIdx);

                Task<iDHSP_MiscellaneousControl> tMisc;

                // The source is created and captured before the message is sent, so a reply that
                // arrives at once finds it in ProcessReceivedMiscMessage. The local copy keeps the
                // task reachable after finally clears the field.
                lock (_cancelSyncLock)
                {
                    _taskSyncReceiveCardDetectFromEncoder = new TaskCompletionSource<iDHSP_MiscellaneousControl>();
                    tMisc = _taskSyncReceiveCardDetectFromEncoder.Task;
                }

                USBEncoderLib.Instance.SendMessage(msgPayload);

                // Waits one third longer than the card presence wait, converted from seconds to
                // milliseconds with integer division. A value of 30 gives (30 + 10) * 1000 = 40000
                // ms, and a value of 10 gives (10 + 3) * 1000 = 13000 ms. A value of 0 gives a
                // zero timeout, so Wait only checks whether the task is already done.
                int taskWaitTimeOut = (encoderMsgData.CardPresenceWaitVal + encoderMsgData.CardPresenceWaitVal / 3) * 1000;

                // A timeout becomes an EncoderOperationException with reason Timeout, which the
                // first catch logs and rethrows.
                if (!tMisc.Wait(taskWaitTimeOut))
                {
                    throw new EncoderOperationException(EncoderFailureReason.Timeout);
                }

                // Wait returned true, so reading Result does not block here.
                var misc = tMisc.Result;
                MifareMediaInfo mifareMediaInfo;

                // The result is null when the operation has been cancelled.
                if (misc is not null)
                {
                    // The card tools convert a real reply into media info.
                    mifareMediaInfo = MifareCardTools.Instance.ProcessCardDetectResponse(misc);
                }
                else
                {
                    // A null result comes only from TerminateCurrentTasks, so the request is
                    // reported as cancelled with no card instead of as an error.
                    mifareMediaInfo = new MifareMediaInfo
                    {
                        EncoderMACAddress = messageData.MACAddress,
                        TransactionID = messageData.TransactionID,
                        CardDetected = false,
                        OperationWasCancelled = true
                    };
                }
                return mifareMediaInfo;
            }
            catch (EncoderOperationException e)
            {
                // Known encoder failures, timeouts included, are rethrown unchanged. Anything else
                // is wrapped below.
                LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process Detect Card Request failed to perform successfully.",
                    messageData.MACAddress), messageData.TransactionID), e);
                throw;
            }
            catch (Exception e)
            {
                string msg = LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process Detect Card Request failed to perform successfully.",
                    messageData.MACAddress), messageData.TransactionID);

                LogError(msg, e);
                // Other exceptions are wrapped with reason OtherFailures, the logged text and the
                // original as inner exception, so callers receive EncoderOperationException for
                // these failures too.
                throw new EncoderOperationException(EncoderFailureReason.OtherFailures, msg, e);
            }
            finally
            {
                // Runs on every exit path, timeouts and exceptions included. Once the field is
                // null, ProcessReceivedMiscMessage skips completion for late Miscellaneous Control
                // replies.
                _taskSyncReceiveCardDetectFromEncoder = null;
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Ending Process Detect Card Request.");
                }
            }
        }

        #endregion

        #region ProcessEncodeKeyRequest

        /// <summary>
        /// Writes a key image to a card and blocks up to OperationTimeout for the encoder's
        /// transaction status. The request payload becomes the key image, and card UID and size
        /// pass through. A null builder result or a timeout raises EncoderOperationException. A
        /// cancel, seen as a null status, returns a failed result instead of throwing.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public EncodingKeycardResult ProcessEncodeKeyRequest(EncoderClientRequest messageData)
        {
            // Substitutes an empty array so the Hex log text always has a UID. The message data
            // still receives the original, possibly null, CardUID.
            byte[] cardUID = messageData.CardUID ?? new byte[] {};
            try
            {
               

                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData
                {
                    EncoderOperation = SymelorEncoderMessageData.eEncoderOperations.RequestEncodeKey,
                    MACAddress = messageData.MACAddress,
                    TransactionID = messageData.TransactionID,
                    CardUID = messageData.CardUID,
                    CardSize = messageData.CardSize,
                    KeyImage = messageData.Payload
                };

                uint messageIdx;

                byte[] msgPayload = SymelorEncoderMessagesHelper.Instance.BuildWriteMifareStandardMessage(encoderMsgData, out messageIdx);
                if (msgPayload == null)
                {
                    LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Error building Encode Mifare Card. " +
                                                                                      $"Card UID:{new Hex(cardUID)}", messageData.MACAddress),
                        messageData.TransactionID), null);
                    // This is a deeper error that won't be recoverable so raise an exception
                    throw new EncoderOperationException(EncoderFailureReason.OtherFailures);
                }

                Task<iDHSP_TransactionStatus> tTransactionStatus;

                // Created before sending, so ProcessTransactionStatusMessage finds it when the
                // status arrives.
                lock (_cancelSyncLock)
                {
                    _taskSyncTransactionStatus = new TaskCompletionSource<iDHSP_TransactionStatus>();
                    tTransactionStatus = _taskSyncTransactionStatus.Task;
                }


                USBEncoderLib.Instance.SendMessage(msgPayload);
                
                // A timeout here is reported with reason FailedToEncodeKey, not Timeout as in
                // detect and read.
                if (!tTransactionStatus.Wait(OperationTimeout))
                {
                    throw new EncoderOperationException(EncoderFailureReason.FailedToEncodeKey);
                }

                var transactionStaus = tTransactionStatus.Result;
                EncodingKeycardResult result;

                // The transaction status is null when the operation has been cancelled.
                if (transactionStaus is not null)
                {

                    // Success only when the status equals Success. Any other value gives a failed
                    // result.
                    var transStatus = (transactionStaus.TransStatus == iDHSP_TransactionStatus.eTransactionStatus.Success);

                    // On failure the message is the name of the FailedToEncodeKey reason. On
                    // success it carries the encoder's ErrorString.
                    var  statusErrorMsg = !transStatus ? EncoderFailureReason.FailedToEncodeKey.ToString() : transactionStaus.ErrorString;

                    // MAC address and transaction ID come from the encoder's reply, not from the
                    // request. The MAC is the hex string of the encoder's unique ID.
                    result = new EncodingKeycardResult
                    {
                        EncoderMacAddress = new Hex(transactionStaus.EncoderUniqueID).ToString(),
                        EncodingStatus = transStatus,
                        ErrorMessage = statusErrorMsg,
                        ErrorCode = transactionStaus.ErrorCode,
                        TransactionID = transactionStaus.TransactionID.ToString()
                    };
                }
                else
                {
                    // Return a default failed encoding keycard result
                    result = new EncodingKeycardResult
                    {
                        EncoderMacAddress = messageData.MACAddress,
                        EncodingStatus = false,
                        ErrorMessage = "An error occured while attempting to encode a keycard.",
                        TransactionID = messageData.TransactionID,
                        ErrorCode = 34
                    };

                    // A cancelled encode returns the fixed failure above with error code 34. It is
                    // also logged as an error, because the caller gets no exception.
                    LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress(
                                                               "An error occured while attempting to encode a keycard." +
                                                               $"Card UID = {new Hex(cardUID)} ", messageData.MACAddress),
                        messageData.TransactionID), null);
                }

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress(
                                                                   $"Encoded a key: card UID = {new Hex(cardUID)} ",
                                                                   messageData.MACAddress),
                        messageData.TransactionID));
                }

                return result;
            }
            catch (EncoderOperationException e)
            {
                // Logs with the card UID before passing the same exception on.
                LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress(
                                                           "ProcessEncodeKeyRequest failed to perform successfully." +
                                                           $"Card UID = {new Hex(cardUID)} ", messageData.MACAddress),
                    messageData.TransactionID), e);
                throw e;
            }
            catch (Exception e)
            {
                string msg = LogExtention.AddTransactionId(LogExtention.AddMacAddress(
                                                               "ProcessEncodeKeyRequest failed to perform successfully." +
                                                               $"Card UID = {new Hex(cardUID)} ", messageData.MACAddress),
                    messageData.TransactionID);

                LogError(msg, e);
                // Other exceptions are wrapped with reason OtherFailures, the logged text and the
                // original as inner exception.
                throw new EncoderOperationException(EncoderFailureReason.OtherFailures, msg, e);
            }
            finally
            {
                // Cleared on every exit so a late transaction status is not delivered to this
                // finished request. With no source set, ProcessTransactionStatusMessage falls
                // through to the read source or to TerminateCurrentTasks.
                _taskSyncTransactionStatus = null;
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Ending EncodeKey.");
                }
            }
        }

        #endregion

        #region ProcessReadKeyRequest

        /// <summary>
        /// Reads a card in two steps under one instance lock: a card detect through
        /// ProcessDetectCardRequest, then a standard or express read chosen by the request's
        /// EncoderOperation. There are three outcomes. A cancel during either wait gives a
        /// cancelled state, no detected card gives a timeout state, and otherwise the card tools
        /// build the result from media info and the read reply. Build failures and wait timeouts
        /// throw EncoderOperationException.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public ReadMifareCardResult ProcessReadKeyRequest(EncoderClientRequest messageData)
        {
            byte[] msgPayload = null;

            try
            {
                // The detect step gets its own request carrying only RequestCardInfo, MAC and
                // transaction ID, so other fields of the read request are not passed on.
                EncoderClientRequest cardDetectRequest = new EncoderClientRequest
                {
                    EncoderOperation = eEncoderRequestOperations.RequestCardInfo,
                    MACAddress = messageData.MACAddress,
                    TransactionID = messageData.TransactionID
                };

                // Only the two read kinds set the log name. Any other operation leaves the
                // previous name.
                switch (messageData.EncoderOperation)
                {
                    case eEncoderRequestOperations.RequestReadMifareStandard:
                        _readOperationName = "RequestReadMifareStandard";
                        break;
                    case eEncoderRequestOperations.RequestReadMifareExpress:
                        _readOperationName = "RequestReadMifareExpress";
                        break;
                }

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddTransactionId(
                        LogExtention.AddMacAddress("Request Card ReadKey initialized", messageData.MACAddress),
                        messageData.TransactionID));
                }

                MifareMediaInfo mediaInfo = ProcessDetectCardRequest(cardDetectRequest);
                // Covers the card tools returning no media info, which is reported as a timeout.
                if (mediaInfo == null)
                {
                    LogError(LogExtention.AddTransactionId(
                        LogExtention.AddMacAddress("Error building Card Detect message during Read Key process.",
                            messageData.MACAddress), messageData.TransactionID), null);
                    throw new EncoderOperationException(EncoderFailureReason.Timeout);
                }

                ReadMifareCardResult readMifareCardResult;

                // The detect was cancelled, so the read message is never sent.
                if (mediaInfo.OperationWasCancelled)
                {
                    readMifareCardResult = new ReadMifareCardResult
                    {
                        EncoderMacAddress = messageData.MACAddress,
                        TransactionID = messageData.TransactionID,
                        ReadStatus = eEncoderTransactionState.CompletedFailedCancelled
                    };
                    switch (messageData.EncoderOperation)
                    {
                        case eEncoderRequestOperations.RequestReadMifareStandard:
                            _readOperationName = "RequestReadMifareStandard";
                            break;
                        case eEncoderRequestOperations.RequestReadMifareExpress:
                            _readOperationName = "RequestReadMifareExpress";
                            break;
                    }


                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug(LogExtention.AddTransactionId(
                            LogExtention.AddMacAddress("Request Card ReadKey Operation was cancelled.", messageData.MACAddress),
                            messageData.TransactionID));
                    }
                    
                }
                else if (mediaInfo.CardDetected)
                {
                    // The read message data holds only operation, MAC and transaction ID.
                    SymelorEncoderMessageData readMifareData = new SymelorEncoderMessageData
                    {
                        EncoderOperation = SymelorEncoderMessageData.eEncoderOperations.RequestReadKey,
                        MACAddress = messageData.MACAddress,
                        TransactionID = messageData.TransactionID
                    };

                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Request Card Detected.",messageData.MACAddress),messageData.TransactionID));
                    }
                    
                    uint messageIdx;

                    // Any operation other than the two read kinds builds nothing, leaving
                    // msgPayload null and raising OtherFailures below.
                    switch (messageData.EncoderOperation)
                    {
                        case eEncoderRequestOperations.RequestReadMifareStandard:
                            msgPayload = SymelorEncoderMessagesHelper.Instance.BuildReadMifareStandardMessage(
                                readMifareData, out messageIdx);
                            break;
                        case eEncoderRequestOperations.RequestReadMifareExpress:
                            msgPayload = SymelorEncoderMessagesHelper.Instance.BuildReadMiFareExpressMessage(
                                readMifareData, out messageIdx);
                            break;
                    }

                    if (msgPayload == null)
                    {
                        LogError(LogExtention.AddTransactionId(
                            LogExtention.AddMacAddress("Error building Read Mifare Card message.", messageData.MACAddress),
                            messageData.TransactionID), null);
                        throw new EncoderOperationException(EncoderFailureReason.OtherFailures);
                    }

                    Task<iDHSP_ReadMIFAREResult> tReadMifareCardResult;

                    // Created before sending. ProcessReadResultMessage completes it with the read
                    // reply. If the encoder answers with a transaction status instead,
                    // ProcessTransactionStatusMessage completes it with an Invalid read result.
                    lock (_cancelSyncLock)
                    {
                        _taskSyncReadResult = new TaskCompletionSource<iDHSP_ReadMIFAREResult>();
                        tReadMifareCardResult = _taskSyncReadResult.Task;
                    }

                    USBEncoderLib.Instance.SendMessage(msgPayload);

                    if (!tReadMifareCardResult.Wait(OperationTimeout))
                    {
                        throw new EncoderOperationException(EncoderFailureReason.Timeout);
                    }

                    var readCardResult = tReadMifareCardResult.Result;

                    // Null means TerminateCurrentTasks cancelled the read after the card was
                    // detected.
                    if (readCardResult is null)
                    {
                        readMifareCardResult = new ReadMifareCardResult
                        {
                            EncoderMacAddress = messageData.MACAddress,
                            TransactionID = messageData.TransactionID,
                            ReadStatus = eEncoderTransactionState.CompletedFailedCancelled
                        };

                        LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process ReadKey Request failed to perform successfully . Mifaretype: " + _readOperationName, messageData.MACAddress), messageData.TransactionID), null);
                    }
                    else
                    {
                        // Combines the detect step's media info with the read reply.
                        readMifareCardResult = MifareCardTools.Instance.BuildReadMifareCardResultMessage(mediaInfo, readCardResult);
                    }
                        
                    
                }
                else
                {
                    // No card within the detect wait gives CompletedFailedTimeout, returned
                    // without an exception.
                    readMifareCardResult = new ReadMifareCardResult
                    {
                        EncoderMacAddress = messageData.MACAddress,
                        TransactionID = messageData.TransactionID,
                        ReadStatus = eEncoderTransactionState.CompletedFailedTimeout
                    };
                    LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Card is not detected. - Mifaretype: " + _readOperationName, messageData.MACAddress), messageData.TransactionID), null);
                }

                if (Logger.IsDebugEnabled)
                {
                    // Falls back to an empty array because BitConverter.ToString throws on null,
                    // so a result without a UID logs as empty.
                    Logger.Debug("Return cardinfo.- CardUid:" + BitConverter.ToString(readMifareCardResult.CardUID ?? new byte[] { }) + " " + LogExtention.AddTransactionId(LogExtention.AddMacAddress("- Mifaretype: " + _readOperationName, messageData.MACAddress), messageData.TransactionID));
                }
                return readMifareCardResult;
            }
            catch (EncoderOperationException e)
            {
                LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process ReadKey Request failed to successfully perform .",
                    messageData.MACAddress), messageData.TransactionID), e);
                throw;
            }
            catch (Exception e)
            {
                string msg = LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process ReadKey Request failed to successfully perform .",
                    messageData.MACAddress), messageData.TransactionID);

                LogError(msg, e);
                throw new EncoderOperationException(EncoderFailureReason.OtherFailures, msg, e);
            }
            finally
            {
                // Cleared on every exit. The nested detect call has already cleared its own source
                // in its finally.
                _taskSyncReadResult = null;
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Ending ReadKey.");
                }
            }
        }

        #endregion

        #region Process generic messages

        /// <summary>
        /// Cancels any running encoding tasks.
        /// </summary>
        /// <param name="messageData">Encoder request data.</param>
        public void ProcessCancelOperationsRequest(EncoderClientRequest messageData)
        {
            // Not marked Synchronized, so it can run while a request method holds the instance
            // lock and waits, and that is what lets a cancel reach the wait. It sends a cancel
            // message to the encoder, then completes every pending source with null so waiting
            // callers return cancelled results.
            try
            {
                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData
                {
                    MACAddress = messageData.MACAddress, 
                    TransactionID = messageData.TransactionID
                };

                uint messageIdx;

                byte[] msgPayload = SymelorEncoderMessagesHelper.Instance.BuildCancelMessage(encoderMsgData, out messageIdx);
                USBEncoderLib.Instance.SendMessage(msgPayload);

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process Cancel Operations Request", messageData.MACAddress), messageData.TransactionID));
                }

                // Any nonzero status aborts. Passing 1 ends the pending waits without relying on
                // an encoder reply.
                TerminateCurrentTasks(1);
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process Cancel Operations Request failed to successfully perform.",
                    messageData.MACAddress), messageData.TransactionID), e);
                throw;
            }
        }

        /// <summary>
        /// Sends an identify request built from the request's MAC and transaction ID and returns
        /// without waiting. An Identify reply, if one comes, goes through the receive callback to
        /// ProcessIdentifyMessage.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public void ProcessSendIdentifyRequest(EncoderClientRequest messageData)
        {
            try
            {
                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData
                {
                    MACAddress = messageData.MACAddress,
                    TransactionID = messageData.TransactionID
                };

                uint messageIdx;

                byte[] msgPayload = SymelorEncoderMessagesHelper.Instance.BuildRequestIdentifyMessage(encoderMsgData, out messageIdx);
                if (USBEncoderLib.Instance is not null)
                {
                    USBEncoderLib.Instance.SendMessage(msgPayload);

                }

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process of Sending Identify Request", messageData.MACAddress), messageData.TransactionID));
                }
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Sending Identify Request failed to perform successfully.", messageData.MACAddress), messageData.TransactionID), e);
                throw;
            }
        }

        #endregion

        #region ProcessEraseKey

        /// <summary>
        /// Erases an existing key from the detected keycard/keyfob.
        /// </summary>
        /// <param name="messageData">Encoder request data.</param>
        /// <returns>The encoder result to pass back to the client diagnostics.</returns>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public EncoderEraseKeyResult ProcessEraseKey(EncoderClientRequest messageData)
        {
            try
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Process Erase Key", messageData.MACAddress), messageData.TransactionID));
                }

                // The UID is required up front because it is compared with the detected card
                // below.
                if (messageData.CardUID == null)
                {
                    throw new ArgumentNullException("CardUID");
                }

                // Initialize the encoder result.
                EncoderEraseKeyResult result = new EncoderEraseKeyResult { TransactionId = messageData.TransactionID };

                // Check the card to verify that the detected key is valid.
                MifareMediaInfo mediaInfo = ProcessDetectCardRequest(messageData);
                // A cancelled detect returns early with the cancel text as ErrorMessage instead of
                // throwing.
                if (mediaInfo.OperationWasCancelled)
                {
                    // It's all OK --- we may have received a new request (and the old one was cancelled) or we may
                    // have received a subsequent cancel request. In either case we only return back to the caller.
                    string message = string.Format("Erase key operation has been canceled for key with ID {0}.", new Hex(messageData.CardUID));
                    
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress(message, messageData.MACAddress), messageData.TransactionID));
                    }

                    result.ErrorMessage = message;
                    return result;
                }

                // Proceeds only when a card is detected and its UID matches the requested one byte
                // for byte. Otherwise the catch below logs and rethrows.
                if (!mediaInfo.CardDetected || !messageData.CardUID.SequenceEqual(mediaInfo.CardUID))
                {
                    throw new InvalidOperationException("Key ID mismatch or key not detected while trying to erase key.");
                }

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress(
                        string.Format("Detected key with ID {0}; proceeding with erase key.", new Hex(mediaInfo.CardUID)), messageData.MACAddress), messageData.TransactionID));
                }

                // Go on with the erase operation.
                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData {  MACAddress = messageData.MACAddress, TransactionID = messageData.TransactionID };
                Task<iDHSP_TransactionStatus> tTransactionStatus;
                // The source is created before the payload is built and sent. If building fails,
                // finally still clears it.
                lock (_cancelSyncLock)
                {
                    _taskSyncTransactionStatus = new TaskCompletionSource<iDHSP_TransactionStatus>();
                    tTransactionStatus = _taskSyncTransactionStatus.Task;
                }

                uint messageIdx;
                byte[] msgPayload = SymelorEncoderMessagesHelper.Instance.BuildCardEraseMessage(encoderMsgData, out messageIdx);
                if (msgPayload == null)
                {
                    throw new Exception("Could not create message payload to erase key.");
                }

                USBEncoderLib.Instance.SendMessage(msgPayload);
                // A timeout surfaces as TimeoutException, not EncoderOperationException.
                if (!tTransactionStatus.Wait(OperationTimeout))
                {
                    throw new TimeoutException("Erase Key Request timeout.");
                }

                var transactionStatus = tTransactionStatus.Result;
                // A cancel during the erase wait leaves IsSuccessful and ErrorMessage untouched in
                // the returned result.
                if (transactionStatus is not null)
                {
                    bool transStatus = (transactionStatus.TransStatus == iDHSP_TransactionStatus.eTransactionStatus.Success);

                    result.IsSuccessful = transStatus;
                    result.ErrorMessage = transactionStatus.ErrorString;
                }

                return result;
            }
            catch (Exception e)
            {
                // Logs the exception's message text with no exception object, then rethrows the
                // original unwrapped. Callers see ArgumentNullException,
                // InvalidOperationException, TimeoutException or whatever else occurred.
                LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Erase key failure: " + e.Message, messageData.MACAddress), messageData.TransactionID), null);
                throw;
            }
            finally
            {
                this._taskSyncTransactionStatus = null;
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Ending Process Erase Key Request.");
                }
            }
        }

        #endregion

        #region sending OnLine/OffLine messages

        /// <summary>
        /// Reports the attached encoder as Online through SetEncoderState. Does nothing when
        /// GetMACAddress returns empty.
        /// </summary>
        public void SetConnectedEncoderOnline()
        {
            string encoderMacAddress = GetMACAddress();
            if (string.IsNullOrEmpty(encoderMacAddress))
            {
                return;
            }

            SetEncoderState(new EncoderStateMessage
                {
                    ConnectionState = eEncoderConnectionState.Online,
                    EcoderMACAddress = encoderMacAddress,
                    SymelorEncoderMessageType = eEncoderMessageType.EncoderConnectionState,
                    ClientMachineName = Environment.MachineName
                }, "Detected a connected encoder.");
        }

        /// <summary>
        /// Same as SetConnectedEncoderOnline, but with Offline state and the caller's reason as the
        /// log text.
        /// </summary>
        public void SetConnectedEncoderOffline(string reason)
        {
            string encoderMacAddress = GetMACAddress();
            if (string.IsNullOrEmpty(encoderMacAddress))
            {
                return;
            }

            SetEncoderState(new EncoderStateMessage
            {
                ConnectionState = eEncoderConnectionState.Offline,
                EcoderMACAddress = encoderMacAddress,
                SymelorEncoderMessageType = eEncoderMessageType.EncoderConnectionState,
                ClientMachineName = Environment.MachineName
            }, reason);
        }

        #endregion
        #region ProcessCardRemovalWait

        /// <summary>
        /// This method asks the encoder to wait for the card to be removed.
        /// </summary>
        /// <param name="request">a EncoderClientRequest object containing the EncoderOperation, MACAddress and
        /// the TransactionID.</param>
        /// <returns>True when the card is no longer detected.</returns>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public bool ProcessCardRemovalWait(EncoderClientRequest request)
        {
            // Reuses the card detect source, so a Miscellaneous Control reply completes this wait.
            // ProcessDetectCardRequest shares that field, and the instance lock keeps the two from
            // running at the same time.
            try
            {
                Task<iDHSP_MiscellaneousControl> tMisc;

                lock (_cancelSyncLock)
                {
                    _taskSyncReceiveCardDetectFromEncoder = new TaskCompletionSource<iDHSP_MiscellaneousControl>();
                    tMisc = _taskSyncReceiveCardDetectFromEncoder.Task;
                }

                // Send errors are logged inside and not rethrown. A failed send therefore leaves
                // this method waiting the full OperationTimeout before it throws TimeoutException.
                SendCardRemovalWaitToEncoder(request.MACAddress, request.TransactionID);

                //wait for the reception of the card presence message
                if (!tMisc.Wait(OperationTimeout))
                {
                    throw new TimeoutException("Sending Card Removal Wait timeout.");
                }

                var misc = tMisc.Result;


                // True only for a real reply saying no card is present. A cancel (null) or a reply
                // still reporting a card gives false.
                return  misc is not null && (misc.CardDetectedVal == false);
            }
            catch (Exception ex)
            {
                LogError(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Sending Card Removal Wait command failed to perform successfully.",
                    request.MACAddress), request.TransactionID), ex);
                throw;
            }
            finally
            {
                // Cleared on every exit so later Miscellaneous Control replies are ignored.
                _taskSyncReceiveCardDetectFromEncoder = null;
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Ending Card Removal Wait Request.");
                }
            }
        }

        #endregion
        #endregion

        #region helper methods

        /// <summary>
        /// Always reports true.
        /// </summary>
        public async Task<bool> CanStart()
        {
            return true;
        }


        /// <summary>
        /// Normalizes and logs an encoder state. The state is forced to Offline while the SignalR
        /// hub is not connected, and the client service version is stamped on the message. A
        /// warning is logged only when the state differs from the last one seen by any caller.
        /// Exceptions are retried after a one second pause. The fourth failure stops the loop and
        /// logs an error, so there are at most four attempts and nothing is thrown.
        /// </summary>
        private static void SetEncoderState(EncoderStateMessage stateMsg, string reason)
        {
            bool retryOperation = true;
            int retries = 0;
            
            while (retryOperation)
            {
                try
                {
                    // Example: an Online report while the hub is disconnected is recorded and
                    // logged as Offline.
                    stateMsg.ConnectionState = EncoderClientService.IsSignalrHubConnected ? stateMsg.ConnectionState : eEncoderConnectionState.Offline;
                    stateMsg.ClientServiceVersion = GetClientServiceVersion();
                    if (_lastEncoderStatus != stateMsg.ConnectionState)
                    {
                        LogWarning(LogExtention.AddClientMachineName(LogExtention.AddMacAddress($"Encoder connection state changed to {stateMsg.ConnectionState}. {reason}", stateMsg.EcoderMACAddress), stateMsg.ClientMachineName));
                        _lastEncoderStatus = stateMsg.ConnectionState;
                    }


                    retryOperation = false;
                }
                catch (Exception ex)
                {
                    LogWarning(LogExtention.AddMacAddress("Setting EncoderState failed to perform successfully, retrying.", stateMsg.EcoderMACAddress), ex);


                    System.Threading.Thread.Sleep(1000);
                    retries++;
                    if (retries > 3)
                    {
                        retryOperation = false;
                        LogError(LogExtention.AddMacAddress("Setting EncoderState failed to perform successfully.", stateMsg.EcoderMACAddress), ex);

                    }

                }
            }

        }

        /// <summary>
        /// Entry point for every encoder message. It classifies the raw bytes and hands each class
        /// to its handler, which either completes the matching pending source or answers the
        /// encoder. Null messages are ignored. Exceptions are logged and not passed back to the
        /// library.
        /// </summary>
        private void ProcessMessagesReceivedFromEncoder(byte[] message)
        {
            try
            {
                if (message is null)
                {
                    return;
                }

                eEncoderMessageClass msgClass = SymelorEncoderMessagesHelper.Instance.IdentifyMessageClass(message);

                // Only the property code branch uses this deserializer.
                M_iDHSP idhsp = new M_iDHSP();

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddMacAddress(" Received ProcessMessagesReceivedFromEncoder message from the encoder. " +
                                                            $"mesgClass : {msgClass} ", GetMACAddress()));
                }

                switch (msgClass)
                {
                    case eEncoderMessageClass.MiscellaneousControl:
                        // A Miscellaneous Control message the helper cannot decode is dropped.
                        iDHSP_MiscellaneousControl misc = SymelorEncoderMessagesHelper.Instance.ReadEncoderMiscellaneousMessage(message);
                        if (misc is not null)
                        {
                            ProcessReceivedMiscMessage(misc);
                        }
                        break;
                    case eEncoderMessageClass.ACSPropertyCode:
                        if (idhsp.DeSerialize(message, true))
                        {
                            // A message of another type here raises InvalidCastException, which
                            // the outer catch logs.
                            iDHSP_ACSPropertyCode propertyCodeMessage = (iDHSP_ACSPropertyCode)idhsp.GetMessage();
                            if (propertyCodeMessage is not null)
                            {
                                // Answers with a property code addressed by the unique ID in the
                                // incoming message.
                                this.SendPropertyCodeToEncoder(propertyCodeMessage);
                            }
                        }

                        break;

                    case eEncoderMessageClass.EncoderIdentify:
                        ProcessIdentifyMessage(message);
                        break;

                    case eEncoderMessageClass.ReadMIFAREResult:
                        ProcessReadResultMessage(message);
                        break;

                    case eEncoderMessageClass.TransactionStatus:
                        ProcessTransactionStatusMessage(message);
                        break;
                    // Internal device status messages are dropped here without logging.
                    case eEncoderMessageClass.InternalDeviceStatusMesg:
                        break;
                    default:
                        // Unrecognized messages are logged as a warning with a hex dump.
                        LogWarning(LogExtention.AddMacAddress($"Could not identify incoming message.message: {new Hex(message)} ", GetMACAddress()), null);
                        break;
                }
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Receiving message from encoder failed to perform successfully", GetMACAddress()), e);
               
            }
        }

        /// <summary>
        /// Returns the identify payload for the library's IdentifyConsumerCallback, using
        /// transaction ID "0", this machine's name and port 0. If building fails, it logs and
        /// returns null.
        /// </summary>
        private byte[] BuildEncoderIdentifyMessage(string macAddress)
        {
            byte[] msgPayload = null;
            try
            {
                // Build and Send Identify message.
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddMacAddress("Build Identify Message request", macAddress));
                }

                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData
                {
                    EncoderOperation = SymelorEncoderMessageData.eEncoderOperations.RequestIdentify, MACAddress = macAddress, TransactionID = "0",
                    ServerName = Environment.MachineName, ServerPort = 0
                };

                uint messageIdx;

                msgPayload = SymelorEncoderMessagesHelper.Instance.BuildRequestIdentifyMessage(encoderMsgData, out messageIdx);
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Building EncoderIdentifyMessage failed to perform successfully", GetMACAddress()), e);
               
            }
            return msgPayload;
        }

        /// <summary>
        /// The status comes straight from the library. TerminateCurrentTasks ignores 0 and cancels
        /// every pending wait for any other value.
        /// </summary>
        private void ProcessInternalStatusMessage(uint status)
        {
            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Process internal status message- status:" + status + " ");
            }

            // Something bad happened down below... Aboooort!!!
            this.TerminateCurrentTasks(status);
        }

        /// <summary>
        /// Turns a library connection change into an EncoderStateMessage and passes it to
        /// SetEncoderState with a connected or disconnected reason. An empty MAC is dropped before
        /// any logging.
        /// </summary>
        private static void ProcessEncoderConnectionStatusMessage(bool onLine, string macAddress)
        {
            if (string.IsNullOrEmpty(macAddress))
            {
                return;
            }

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug(LogExtention.AddMacAddress("Process Encoder Connection Status Message - Connection: " + (onLine ? "OnLine" : "OffLine")
                    + " MacAddress : " + macAddress, macAddress));
            }


            EncoderStateMessage stateMsg = new EncoderStateMessage
            {
                ConnectionState = onLine ? eEncoderConnectionState.Online : eEncoderConnectionState.Offline,
                EcoderMACAddress = macAddress,
                SymelorEncoderMessageType = eEncoderMessageType.EncoderConnectionState,
                ClientMachineName = Environment.MachineName,
                ClientMachinePort = 0
            };

            
            var statusMessage = stateMsg.ConnectionState == eEncoderConnectionState.Online 
                                                ? "Encoder has been connected." 
                                                : "Encoder has been disconnected.";
            SetEncoderState(stateMsg, statusMessage);
        }

        /// <summary>
        /// A time request takes priority. It is answered with time and property code and never
        /// completes a pending detect. Any other Miscellaneous Control message completes the card
        /// detect source if one exists, which serves both ProcessDetectCardRequest and
        /// ProcessCardRemovalWait.
        /// </summary>
        private void ProcessReceivedMiscMessage(iDHSP_MiscellaneousControl msgMiscellaneousControlObj)
        {
            // The MAC is the hex form of the message's unique ID, so replies go to the encoder
            // that asked.
            string macAddress = new Hex(msgMiscellaneousControlObj.EncoderUniqueID).ToString();

            try
            {
                if (msgMiscellaneousControlObj.TimeRequest)
                {
                    // Send time and property code to the encoder
                    SendTimeToEncoder(macAddress);
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug(LogExtention.AddMacAddress("Send EncoderUniqueID to Encoder", macAddress));
                    }

                    SendPropertyCodeToEncoder(macAddress);
                }
                else if (_taskSyncReceiveCardDetectFromEncoder is not null)
                {
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug(LogExtention.AddMacAddress("Returning Miscellaneous Message response from Encoder", macAddress));
                    }

                    // TrySetResult drops a reply that races a cancel, or a second reply for the
                    // same wait, instead of throwing.
                    _ = _taskSyncReceiveCardDetectFromEncoder.TrySetResult(msgMiscellaneousControlObj);
                }
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Process Receiving MiscMessage failed to perform successfully", macAddress), e);
               
            }
        }
        /// <summary>
        /// Decodes a read result and completes the pending read source. With no pending read the
        /// result is discarded. A decode failure is thrown and then logged by the catch.
        /// </summary>
        private void ProcessReadResultMessage(byte[] message)
        {
            try
            {
                iDHSP_ReadMIFAREResult readResult = SymelorEncoderMessagesHelper.Instance.ReadMifareResultMessage(message);

                if (readResult is null) throw new Exception("Problem occured when reading the Mifare Read Result message.");

                this._taskSyncReadResult?.SetResult(readResult);
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Process of reading message failed to perform successfully" , GetMACAddress()), e);
                
            }
        }

        /// <summary>
        /// Handles an encoder's Identify reply. The OverrideRegistrationRequest setting decides
        /// whether EncoderOnline is raised with the encoder's MAC. That step is attempted up to
        /// three times, and the third failure is logged and rethrown into the outer catch, which
        /// logs again. Every error ends in the outer catch, so nothing reaches the receive
        /// callback.
        /// </summary>
        private void ProcessIdentifyMessage(byte[] message)
        {
            try
            {
                iDHSP_EncoderIdentification idMsg = SymelorEncoderMessagesHelper.Instance.ReadEncoderIdentificationMessage(message);
                if (idMsg is null) throw new Exception("Problem occured reading the encoder's Identify message.");

                bool overrideRegistrationRequestEnabled;

                try
                {
                    // Convert.ToBoolean returns false for a missing key. Unreadable text throws,
                    // and the catch treats it as false.
                    overrideRegistrationRequestEnabled = Convert.ToBoolean(ConfigurationManager.AppSettings["OverrideRegistrationRequest"]);
                }
                catch
                {
                    overrideRegistrationRequestEnabled = false;
                }


                EncoderInfo encoder = null;
                // Hex form of the encoder's unique ID, used as the MAC address in events and logs.
                string macAdress = new Hex(idMsg.EncoderUniqueID).ToString();


                if (!overrideRegistrationRequestEnabled)
                {
                    

                    // Notify that the encoder is online so that the Encoder Information
                    // is synchronized.
                    bool retryOperation = true;
                    int retriesCount = 0;
                    while (retryOperation)
                    {
                        try
                        {
                            EncoderInfoMessage encoderInfoMessage = new EncoderInfoMessage
                            {
                                Language = "en",
                                MacAddress = new Hex(idMsg.EncoderUniqueID).ToString()
                            };

                            // A handler exception here is what triggers the retry.
                            OnEncoderOnline(macAdress);
                            retryOperation = false;
                        }
                        catch (Exception ex)
                        {

                            retriesCount++;
                            // The first two failures sleep one second and loop. The third is
                            // logged and rethrown.
                            if (retriesCount < 3)
                            {
                                System.Threading.Thread.Sleep(1000);
                            }
                            else
                            {
                                LogError(LogExtention.AddMacAddress("Process of Identify Message failed to perform successfully. " , GetMACAddress()), ex);

                                throw;
                            }
                        }
                    }

                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Encoder Info Synchronization");
                    }
                }

                // Process Encoder Connection Type
                string machineName = Environment.MachineName;

                if (encoder is null) return;

                //Check if the client machine is registered to the system.
                if (!encoder.IsRegisteredInSystem)
                {
                    // Registration is required
                    bool retryOperation = true;
                    while (retryOperation)
                    {
                        try
                        {
                            RegisterPendingUSBEncoderMessage registerPendingUsbEncoderMessage = new RegisterPendingUSBEncoderMessage
                            {
                                ClientMachineName = machineName, ClientMachinePort = 0,
                                MacAddress = new Hex(idMsg.EncoderUniqueID).ToString(),
                                ClientServiceVersion = GetClientServiceVersion(),
                                EncoderVersion = idMsg.EncoderVersionStr
                            };

                            
                            retryOperation = false;
                        }
                        catch (Exception)
                        {
                            System.Threading.Thread.Sleep(1000);
                        }
                    }

                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("- IdentifyMessage: RegisterPendingUSBEncoder - ClientMachineName = " + machineName +
                                     LogExtention.AddTransactionId(LogExtention.AddMacAddress($" - ClientMachinePort = {0}", macAdress), idMsg.TransactionID.ToString()));
                    }
                }
                else
                {
                    // No registration required
                    if (encoder.IsUSBEncoder)
                    {
                        if (Logger.IsDebugEnabled)
                        {
                            Logger.Debug(LogExtention.AddMacAddress("IdentifyMessage: Sending Time and  Property Code messages", macAdress));
                        }

                       
                        SendTimeToEncoder(macAdress);
                        SendPropertyCodeToEncoder(macAdress);

                        // Set Encoder on-line.
                        SendRegisteredEncoderStatus(true, macAdress, machineName, 0, idMsg.EncoderVersionStr);
                        if (Logger.IsDebugEnabled)
                        {
                            Logger.Debug(LogExtention.AddMacAddress("IdentifyMessage: Send Registered Encoder Status", macAdress));
                        }
                    }
                    else
                    {
                        // Set encoder off-line

                        SendRegisteredEncoderStatus(false, macAdress, machineName, 0, idMsg.EncoderVersionStr);
                        if (Logger.IsDebugEnabled)
                        {
                            Logger.Debug(LogExtention.AddMacAddress("IdentifyMessage: Not USB encoder: Send Registered Encoder Status", macAdress));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Process of IdentifyMessage failed to perform successfully", GetMACAddress()), e);
                
            }
        }

        /// <summary>
        /// Builds a USB connection state for a registered encoder and passes it to SetEncoderState.
        /// The reason text tells a USB encoder (online) apart from one configured for TCP/IP
        /// (offline).
        /// </summary>
        private static void SendRegisteredEncoderStatus(bool onLine, string macAddress,
            string clientMachineName, int clientMachinePort, string encoderVersion)
        {
            // Create registered encoder status
            if (Logger.IsDebugEnabled)
            {
                Logger.Debug(LogExtention.AddMacAddress("Send Registered Encoder Status - ClientMachineName: " + clientMachineName +
                                                        $" - ClientMachinePort: {clientMachinePort}" + " - ConnectionState: " +
                                                        (onLine ? "Online" : "Offline"), macAddress));
            }

            var encoderStateMessage = new EncoderStateMessage
            {
                ConnectionState = onLine ? eEncoderConnectionState.Online : eEncoderConnectionState.Offline,
                EcoderMACAddress = macAddress,
                SymelorEncoderMessageType = eEncoderMessageType.EncoderConnectionState,
                ClientMachineName = clientMachineName,
                ClientMachinePort = clientMachinePort,
                EncoderConnectionType = eEncoderConnectionType.Usb,
                EncoderVersion = encoderVersion
            };
            var statusMessage = onLine ? "Received status data from USB encoder." : "Received status data from encoder, but it is configured to be used on TCP/IP.";
            SetEncoderState(encoderStateMessage, statusMessage);
        }

        /// <summary>
        /// Delivers a transaction status to whichever request is waiting, in priority order. An
        /// encode or erase source comes first. Next is a pending read, which gets an Invalid read
        /// result built from the status's IDs and sequence. With neither pending, the status
        /// cancels all waits through TerminateCurrentTasks(1), which at that point can only affect
        /// a card detect or removal wait.
        /// </summary>
        private void ProcessTransactionStatusMessage(byte[] message)
        {
            try
            {
                iDHSP_TransactionStatus transactionMessage = SymelorEncoderMessagesHelper.Instance.ReadEncoderTransactionStatusMessage(message);

                if (transactionMessage is null)
                {
                    throw new Exception(LogExtention.AddMacAddress("Problem occured when reading the encoder's Transaction Status message.",
                        GetMACAddress()));
                }

                // Nonzero error codes are logged even when a request will handle the status.
                if (transactionMessage.ErrorCode != 0)
                {
                    LogError("ErrorString: " + transactionMessage.ErrorString + "  " + $"ErrorCode : {transactionMessage.ErrorCode}", null);
                }

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddMacAddress($"ProcessTransactionStatusMessage ==> transactionMessage.TransStatus: {transactionMessage.TransStatus}", GetMACAddress()));
                }

                if (this._taskSyncTransactionStatus is not null)
                {
                    this._taskSyncTransactionStatus.SetResult(transactionMessage);
                }
                else if (this._taskSyncReadResult is not null)
                {
                    // The read operation does not return an instance of an iDHSP_ReadMIFAREResult upon erros.
                    // When this happens, we need to create the ReadMIFAREResult object here and send it to the task.
                    var taskReadResult = this._taskSyncReadResult;
                    var readResult = new iDHSP_ReadMIFAREResult(eEncoderMessageClass.ReadMIFAREResult)
                    {
                        TransactionID = transactionMessage.TransactionID,
                        EncoderUniqueID = transactionMessage.EncoderUniqueID,
                        ReadStatus = iDHSP_ReadMIFAREResult.eReadResult.Invalid,
                        MessageSequence = transactionMessage.MessageSequence
                    };

                    taskReadResult.SetResult(readResult);
                }
                else
                {
                    TerminateCurrentTasks(1);
                }
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Process of Transaction Status message failed to perform successfully", GetMACAddress()), e);
                
            }

        }

        /// <summary>
        /// Completes every pending source with null, which each waiting request reads as a
        /// cancellation. At debug level the state of all three sources is logged first, whatever
        /// the status.
        /// </summary>
        private void TerminateCurrentTasks(uint status)
        {
            if (Logger.IsDebugEnabled)
            {
                StringBuilder sb = new StringBuilder();
                sb.Append("TerminateCurrentTasks \r\n");
                sb.AppendFormat("  - status: {0}\r\n", status);
                sb.AppendFormat("  - _taskSyncReceiveCardDetectFromEncoder: {0}\r\n",
                    this._taskSyncReceiveCardDetectFromEncoder is not null ? _taskSyncReceiveCardDetectFromEncoder.ToString() : "_taskSyncReceiveCardDetectFromEncoder is null");
                sb.AppendFormat("  - _taskSyncEncodeResult: {0}\r\n",
                    this._taskSyncTransactionStatus is not null ? _taskSyncTransactionStatus.ToString() : "_taskSyncEncodeResult is null");
                sb.AppendFormat("  - _taskSyncReadResult: {0}\r\n",
                    this._taskSyncReadResult is not null ? _taskSyncReadResult.ToString() : "_taskSyncReadResult is null");

                Logger.Debug(sb.ToString());
            }

            // status is unsigned, so this returns only when it is 0. Any other value aborts.
            if (status <= 0) return; //status !=0 means something bad happend and all picture is aborted

            // Requests create their sources under the same lock, so each source is either
            // completed here or created after this block.
            lock (_cancelSyncLock)
            {
                // TrySetResult leaves already completed sources untouched instead of throwing.
                _ = _taskSyncReceiveCardDetectFromEncoder?.TrySetResult(null);
                    
                _ = _taskSyncTransactionStatus?.TrySetResult(null);

                _ = _taskSyncReadResult?.TrySetResult(null);
                
            }
        }

        /// <summary>
        /// Sends a time message for the given MAC through SendInternalMessage with 0 as second
        /// argument. ProcessReceivedMiscMessage calls it on a time request. Failures are logged,
        /// not thrown.
        /// </summary>
        public static void SendTimeToEncoder(string macAddress)
        {
            try
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddMacAddress("Send time to encoder", macAddress));
                }

                uint messageIdx;

                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData {MACAddress = macAddress};

                byte[] msgPayload = SymelorEncoderMessagesHelper.Instance.BuildEncoderTimeMessage(encoderMsgData, out messageIdx);
                if (msgPayload is not null)
                {
                    USBEncoderLib.Instance.SendInternalMessage(msgPayload, 0);
                }
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Send time to encoder failed to perform successfully" , macAddress), e);
                
            }

        }


        /// <summary>
        /// Differs from the static overload in three ways: it looks up the attached encoder's MAC,
        /// takes the instance lock so it cannot interleave with a request, and sends through
        /// SendMessage instead of SendInternalMessage.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        internal void SendTimeToEncoder()
        {
            string macAddress = GetMACAddress();
            try
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(LogExtention.AddMacAddress("Send time to encoder", macAddress));
                }

                uint messageIdx;

                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData {MACAddress = macAddress};

                byte[] msgPayload = SymelorEncoderMessagesHelper.Instance.BuildEncoderTimeMessage(encoderMsgData, out messageIdx);
                if (msgPayload is not null)
                {
                    USBEncoderLib.Instance.SendMessage(msgPayload);
                }
            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Send time to encoder failed to perform successfully", macAddress), e);
                
            }
        }


        /// <summary>
        /// Sends a property code for the given MAC through SendInternalMessage.
        /// ProcessReceivedMiscMessage calls it on a time request. Errors are logged, not thrown.
        /// </summary>
        public static void SendPropertyCodeToEncoder(string macAddress)
        {
            try
            {
                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData { MACAddress = macAddress };

                var msgPayload = SymelorEncoderMessagesHelper.Instance.BuildPropertyCodeMessage(encoderMsgData, 0, out var messageIdx);
                if (msgPayload is not null)
                {
                    USBEncoderLib.Instance.SendInternalMessage(msgPayload, 0);

                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Send PropertyCode to encoder");
                    }

                }

            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Send Property Code to encoder failed to perform successfully", macAddress), e);
               
            }

        }

        /// <summary>
        /// Sends a property code through SendMessage, the same path ConfigureEncoder uses for its
        /// configuration payload. Errors are logged with the looked-up MAC, not the argument.
        /// </summary>
        private void SendPropertyCodeToEncoderExternal(string macAddress)
        {
            try
            {
                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData { MACAddress = macAddress };

                var msgPayload = SymelorEncoderMessagesHelper.Instance.BuildPropertyCodeMessage(encoderMsgData, 0, out var messageIdx);
                if (msgPayload is not null)
                {
                    USBEncoderLib.Instance.SendMessage(msgPayload);

                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Send Property Code to Encoder External");
                    }
                }

            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Send PropertyCode to encoder external failed to perform successfully", GetMACAddress()), e);
               
            }

        }

        /// <summary>
        /// Answers an incoming property code message. The reply is addressed by the hex form of
        /// that message's unique ID and sent through SendInternalMessage.
        /// </summary>
        private void SendPropertyCodeToEncoder(iDHSP_ACSPropertyCode propertyCodeMessage)
        {
            try
            {
                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData { MACAddress =  new Hex(propertyCodeMessage.EncoderUniqueID).ToString() };

                var msgPayload = SymelorEncoderMessagesHelper.Instance.BuildPropertyCodeMessage(encoderMsgData, 0, out var messageIdx);
                if (msgPayload is not null)
                {
                    USBEncoderLib.Instance.SendInternalMessage(msgPayload, 0);

                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Send PropertyCode to encoder");
                    }
                }

            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Send Property Code to encoder failed to perform successfully" , GetMACAddress()), e);

            }
        }

        /// <summary>
        /// Builds and sends a card removal wait command. A null payload skips sending without an
        /// error, and exceptions are only logged. ProcessCardRemovalWait learns of either case only
        /// through its timeout.
        /// </summary>
        private static void SendCardRemovalWaitToEncoder(string macAddress, string transactionId)
        {
            try
            {
                SymelorEncoderMessageData encoderMsgData = new SymelorEncoderMessageData { MACAddress = macAddress, TransactionID = transactionId };

                var msgPayload = SymelorEncoderMessagesHelper.Instance.BuildCardRemovalWaitMessage(encoderMsgData, out var messageIdx);
                if (msgPayload is not null)
                {
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug(LogExtention.AddTransactionId(LogExtention.AddMacAddress("Send Card Removal Wait command to encoder", macAddress), transactionId));
                    }

                    USBEncoderLib.Instance.SendMessage(msgPayload);

                }

            }
            catch (Exception e)
            {
                LogError(LogExtention.AddMacAddress("Send Card Removal Wait message to encoder failed to perform successfully", macAddress), e);
               
            }

        }

        /// <summary>
        /// Version of the assembly that contains EncoderClientService, stamped on every state
        /// message.
        /// </summary>
        private static string GetClientServiceVersion()
        {
            return typeof(EncoderClientService).Assembly.GetName().Version.ToString();
        }
        
        /// <summary>
        /// Writes to both the logger and the event log source created above. The exception is
        /// passed only when one is given.
        /// </summary>
        private static void LogError(string msg, Exception ex = null)
        {
            if (ex == null)
            {
                Logger.Error(msg);
                EventLog.LogError(msg);
            }
            else
            {
                Logger.Error(msg, ex);
                EventLog.LogError(msg, ex);
            }
        }

        /// <summary>
        /// Same pairing for warnings, except that the event log receives the exception as text
        /// appended to the message.
        /// </summary>
        private static void LogWarning(string msg, Exception ex = null)
        {
            if (ex == null)
            {
                Logger.Warn(msg);
                EventLog.LogWarning(msg);
            }
            else
            {
                Logger.Warn(msg, ex);
                EventLog.LogWarning($"{msg} - {ex}");
            }
        }
        #endregion
    }
}
