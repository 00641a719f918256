/*
 * Drives a USB HID encoder and a USB hub, both found by vendor and product id through HIDManager
 * and reached through FileStreams that are opened again whenever they are missing or closed. A
 * background loop reads 33-byte reports from the encoder and passes each packet to the current
 * state object (idle, sending or receiving). Those states carry out an ENQ/ACK handshake, then the
 * data, then a four-byte message acknowledgement. A one-permit SemaphoreSlim lets only one
 * exchange in either direction use the bus at a time, and outgoing sends block until the loop
 * completes a TaskCompletionSource with the encoder's reply. A second loop polls for the hub and
 * reports when it appears or disappears. Set ConsumerCallback and IdentifyConsumerCallback, then
 * call StartListenToEncoder, before calling SendMessage.
 */
using System;
using System.Configuration;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using usblib.HID;
using Symelor.Lodging.Common.Logging;

namespace Symelor.Framework.USBDevices.Lib
{
    /// <summary>
    /// Used as a single instance through Instance; Dispose stops both loops and closes the encoder
    /// stream.
    /// </summary>
    public class USBEncoderLib : IDisposable
    {
        #region "Delegates and Events"

        /// <summary>
        /// Receives the encoder's HID serial number and returns the bytes of the identify message
        /// that the listening loop sends whenever the service is (re)starting.
        /// </summary>
        public delegate byte[] GetEncoderIdentifyMesgCallbackHandler(string macAddress);

        public delegate void EncoderMesgCallbackHandler(byte[] message);

        /// <summary>
        /// Called by the hub loop with the hub's serial number and true when the hub is first seen,
        /// and with the same serial and false once it disappears; the loop ignores the returned
        /// value.
        /// </summary>
        public delegate bool HubMesgCallbackHandler(string mac,bool usbConnected);

        /// <summary>
        /// The encoder loop invokes this with 1 when a read fails and returns no data.
        /// </summary>
        public delegate void InternalEncoderStatusCallbackHandler(uint status);

        /// <summary>
        /// Invoked with false and the last connected device's serial number when a failed read has
        /// dropped the encoder stream.
        /// </summary>
        public delegate void EncoderConnectionStatusCallbackHandler( bool onLine, string macAddress);

        #endregion "Delegates and Events"

        #region "Member Data"

        private const string LibExceptionHeader = "Symelor USB Device Lib: ";
        // Encoder Device
        private const int EncoderVendorId = 7446 ;
        private const int EncoderProductId = 49153;
        // Usb Hub
        private const int HubVendorId = 7446;
        private const int HUbProductId = 49154;
        // Encoder Info
        private const int EncoderPacketLength = 33;
        private const int EncoderMessageBufferLength = 32;
        // Hub Info
        private const int HubPacketLength = 33;
        private const int HubMessageBufferLength = 32;

        /// <summary>
        /// Guards only the lazy creation of the single instance.
        /// </summary>
        private static readonly object Padlock = new object();

        private static readonly ILogger Logger = LogManager.GetLogger<USBEncoderLib>();

        private static USBEncoderLib _instance;
        /// <summary>
        /// Static and overwritten by every GetUsbConnection call for either device type, so it
        /// holds the info of whichever device was connected last; the identify request and the
        /// offline callback read its SerialNumber.
        /// </summary>
        private static HIDInfoSet _encoderHIDInfo;
        private FileStream _fStream;
        private FileStream _hubfStream;
        private Task _listenToEncoderTask;
        private Task _listenToHubTask;
        /// <summary>
        /// Created by SendingComState.Send for each phase of an outgoing exchange and completed
        /// from the listening thread by the sending state's handlers; null while no send is
        /// waiting.
        /// </summary>
        private TaskCompletionSource<byte[]> _taskSyncReadFromEncoder;
        /// <summary>
        /// True while the identify request still has to go out; SendRequestIdentify clears it after
        /// a successful send, and losing the stream or any loop error sets it again.
        /// </summary>
        private bool _serviceStarting = true;

        private readonly BaseComState _idleState;
        private readonly BaseComState _sendingState;
        private readonly BaseComState _receivingState;
        /// <summary>
        /// The one permit is held for a whole exchange: an outgoing Send takes it before ENQ, and
        /// IdleComState takes it when the encoder sends ENQ, keeping it until ReceivingComState
        /// gets the data or times out.
        /// </summary>
        private readonly SemaphoreSlim _busAccess = new SemaphoreSlim(1, 1);

        /// <summary>
        /// Written both by the caller's thread inside Send and by the listening thread in the
        /// packet, timeout and error handlers.
        /// </summary>
        private BaseComState _currentState;

        private EncoderMesgCallbackHandler EncoderMessageCallback;
        private HubMesgCallbackHandler HUbMessageCallback;
        private GetEncoderIdentifyMesgCallbackHandler _getIdentifyMessageCallback;
        private InternalEncoderStatusCallbackHandler _internalEncoderStatusCallback;
        private EncoderConnectionStatusCallbackHandler _encoderConnectionStatusCallback;

        /// <summary>
        /// Reconnects on demand whenever the stream is null, unreadable or unwritable, so any
        /// access may enumerate HID devices; returns null while no encoder is attached.
        /// </summary>
        private FileStream StreamToEncoder
        {
            get
            {
                if (_fStream == null || (_fStream.CanRead == false || _fStream.CanWrite == false))
                {
                    _fStream = GetUsbConnection(eDeviceType.Encoder);
                }
                return _fStream;
            }
        }
        private FileStream StreamToHub
        {
            get
            {
                if (_hubfStream == null || (_hubfStream.CanRead == false || _hubfStream.CanWrite == false))
                {
                    _hubfStream = GetUsbConnection(eDeviceType.Hub);
                }
                return _hubfStream;
            }
        }

        /// <summary>
        /// Enumerates HID devices on every access rather than caching the result.
        /// </summary>
        private bool _encoderConnected
        {
            get
            {
                return GetEncoderInfo(eDeviceType.Encoder) != null;
            }
        }

        private bool _hubConnected
        {
            get
            {
                return GetEncoderInfo(eDeviceType.Hub) != null;
            }
        }

        private CancellationTokenSource _cancellationTokenSourceListiningTask;
        private System.Threading.CancellationToken _cancellationTokenListeningLoop;

        #endregion "Member Data"

        #region "Constructor"

        #endregion "Constructor"

        #region "Interface Method Implementation"

        /// <summary>
        /// The private constructor makes this the only way to get an instance; the lock keeps
        /// concurrent first calls from creating two.
        /// </summary>
        public static USBEncoderLib Instance
        {
            get { lock (Padlock) { return _instance ?? (_instance = new USBEncoderLib()); } }
        }

        /// <summary>
        /// Set true by SendRequestIdentify once the identify message is sent and a serial number is
        /// known; the loop sets it false on a lost stream, a missing device or any error.
        /// </summary>
        public bool EncoderOnline { get; protected set; }

        /// <summary>
        /// Assigning a non-null handler adds it to the multicast delegate instead of replacing it,
        /// so two assignments subscribe both; assigning null removes every handler. Subscribers
        /// receive each incoming message after the encoder has been acknowledged.
        /// </summary>
        public EncoderMesgCallbackHandler ConsumerCallback
        {
            get { return EncoderMessageCallback;  }
            set
            {
                if (value != null)
                {
                    EncoderMessageCallback += value;                  
                }
                else
                {
                    EncoderMessageCallback = null;
                }
            }
        }
        /// <summary>
        /// Uses the same add-or-clear assignment rule as ConsumerCallback.
        /// </summary>
        public HubMesgCallbackHandler HubConsumerCallback
        {
            get { return HUbMessageCallback;  }
            set
            {
                if (value != null)
                {
                    HUbMessageCallback += value;
                }
                else
                {
                    HUbMessageCallback = null;
                }
            }
        }

        /// <summary>
        /// Uses the same add-or-clear rule; with several handlers, invoking a multicast delegate
        /// yields the last handler's returned array.
        /// </summary>
        public GetEncoderIdentifyMesgCallbackHandler IdentifyConsumerCallback
        {
            get { return _getIdentifyMessageCallback;  }
            set
            {
                if (value != null)
                {
                    _getIdentifyMessageCallback += value;
                }
                else
                {
                    _getIdentifyMessageCallback = null;
                }
            }
        }


        /// <summary>
        /// Uses the same add-or-clear assignment rule as ConsumerCallback.
        /// </summary>
        public InternalEncoderStatusCallbackHandler InternalEncoderStatusCallback
        {
            get { return _internalEncoderStatusCallback; }
            set
            {
                if (value != null)
                {
                    _internalEncoderStatusCallback += value;
                }
                else
                {
                    _internalEncoderStatusCallback = null;
                }
            }
        }

        /// <summary>
        /// Uses the same add-or-clear assignment rule as ConsumerCallback.
        /// </summary>
        public EncoderConnectionStatusCallbackHandler EncoderConnectionStatusCallback
        {
            get { return _encoderConnectionStatusCallback; }
            set
            {
                if (value != null) { _encoderConnectionStatusCallback += value; }
                else { _encoderConnectionStatusCallback = null; }
            }
        }

        /// <summary>
        /// Selects the vendor and product id pair; GetEncoderInfo leaves both ids at zero for any
        /// other value.
        /// </summary>
        public enum eDeviceType
        {
            Encoder = 1,
            Hub = 2
        }
        #endregion "Interface Method Implementation"

        #region "Public Interface Methods"
        /// <summary>
        /// The three state objects are created once and swapped through _currentState; each one
        /// reads its timeouts from app settings here, so a non-numeric setting makes Instance
        /// throw.
        /// </summary>
        private USBEncoderLib()
        {
            _idleState = new IdleComState(this);
            _sendingState = new SendingComState(this);
            _receivingState = new ReceivingComState(this);
            _currentState = _idleState;
            EncoderOnline = false;
        }

        #region "Public Methods"

        /// <summary>
        /// The loops are stopped before the stream is closed for the last time, because stopping
        /// itself closes the stream to unblock a pending read.
        /// </summary>
        public void Dispose()
        {
            StopListenToEncoderThread();
            StopListenToUsbHubThread();
            CloseFStream();
        }

        /// <summary>
        /// Sends without any handshake, and the stream is closed after each message; nothing is
        /// sent when no hub is attached.
        /// </summary>
        public void SendtoUsbHub(byte[] message)
        {
            SendHubOnUsb(message);
        }

        /// <summary>
        /// Synchronized locks on this instance, so concurrent calls cannot start two loops; only
        /// the first call after construction or a stop starts one.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public void StartListenToEncoder()
        {
            if (ConsumerCallback == null)
            {
                throw new InvalidOperationException(string.Format("{0} The ConsumerCallback is not set.  You cannot use this class without a callback consumer method.", LibExceptionHeader));
            }

            if (_getIdentifyMessageCallback == null)
            {
                throw new InvalidOperationException(string.Format("{0} The IdentifyConsumerCallback is not set.  You cannot use this class without a identify callback consumer method.", LibExceptionHeader));
            }

            if (_listenToEncoderTask == null)
            {
                _cancellationTokenSourceListiningTask = new CancellationTokenSource();
                _cancellationTokenListeningLoop = _cancellationTokenSourceListiningTask.Token;
                // The field holds the OnlyOnFaulted continuation, not the loop itself; when the
                // loop ends normally the continuation is cancelled, so waiting on it in
                // StopListenToEncoderThread throws an AggregateException that is handled there.
                _listenToEncoderTask = Task.Run(() => ListenToEncoderThread(), _cancellationTokenListeningLoop).ContinueWith(t => Logger.Warn("Error detected in USB encoder reading thread", t.Exception), TaskContinuationOptions.OnlyOnFaulted);
            }
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public void StartListenToUsbHub()
        {
            // Unlike the encoder, no callback is checked here; a missing HubConsumerCallback
            // faults inside the loop and is logged there.
            if (_listenToHubTask == null)
            {
                _cancellationTokenSourceListiningTask = new CancellationTokenSource();
                _cancellationTokenListeningLoop = _cancellationTokenSourceListiningTask.Token;
                _listenToHubTask = Task.Run(() => ListenToHubThread(), _cancellationTokenListeningLoop).ContinueWith(t => Logger.Warn("Error detected in USB hub reading thread", t.Exception), TaskContinuationOptions.OnlyOnFaulted);
            }
        }
        #endregion "Public Methods"

        #region "Get Methods"

        /// <summary>
        /// Returns the HID serial number of the first matching device, or an empty string when none
        /// is attached.
        /// </summary>
        public string GetMACAddress(eDeviceType devideType)
        {
            var onlyMacAddress = string.Empty;
            var encoderInfo = GetEncoderInfo(devideType);
            if (encoderInfo != null)
            {
                onlyMacAddress = encoderInfo.SerialNumber;
            }
            return onlyMacAddress;
        }

        /// <summary>
        /// Returns the product id as a decimal string, or "0" when no encoder is attached.
        /// </summary>
        public string GetEncoderProdId()
        {
            UInt16 prodId = 0;
            var encoderInfo = GetEncoderInfo(eDeviceType.Encoder);
            if (encoderInfo != null)
            {
                prodId = encoderInfo.ProductID;
            }
            return prodId.ToString();
        }

        /// <summary>
        /// The instance lock serializes callers, and the current state decides whether the bus
        /// permit still has to be taken. A send only completes because the listening loop passes
        /// the encoder's replies back, which is why the loop has to be running.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public void SendMessage(byte[] messageToEncoder)
        {
            if (messageToEncoder == null)
            {
                throw new ArgumentNullException("messageToEncoder");
            }

            if (_listenToEncoderTask == null)
            {
                throw new InvalidOperationException("Symelor USB Device Lib: Encoder listening task has not been started. Please call StartListenToEncoder() before calling this method.");
            }

            _currentState.Send(messageToEncoder);
        }

        /// <summary>
        /// Runs a whole exchange on the caller's thread by reading replies itself, outside the
        /// state machine and the bus semaphore: ENQ, one report that must start with ACK, the data,
        /// then one report whose first four payload bytes must match the message acknowledgement.
        /// Returns false when any step fails.
        /// </summary>
        public bool SendInternalMessage(byte[] messageToEncoder, int deviceId = 0)
        {
            var isSent = false;
            if (messageToEncoder == null)
            {
                throw new ArgumentNullException("messageToEncoder");
            }
            // One-byte placeholder; ReadFromUsb replaces it with the 32-byte payload when a report
            // arrives, so index 0 is always the first payload byte.
            var receivedBuffer = new byte[1];
            if (SendInquiryHandshakeToEncoder())
            {
                ReadFromUsb(ref receivedBuffer);
                if (IsAckHandshakeFromEncoder(receivedBuffer[0]))
                {
                    var dataSentCount = SendOnUsb(messageToEncoder);
                    if (dataSentCount == messageToEncoder.Length)
                    {
                        var dhsReceivedBuffer = new byte[4];
                        var receivedCount = ReadFromUsb(ref dhsReceivedBuffer);
                        // ReadFromUsb returns 32 for a full report and -1 when nothing was read or
                        // an IOException occurred.
                        if (receivedCount > 0)
                        {
                            isSent = IsDHSPAckMessageFromEncoder(dhsReceivedBuffer);
                        }
                    }
                }
            }
            return isSent;
        }

        #endregion "Get Methods"

        #endregion "Public Interface Methods"

        #region "Private Methods"

        /// <summary>
        /// Returns null when no matching device is enumerated, which callers treat as offline, but
        /// throws when a device is found and Connect still returns no stream.
        /// </summary>
        private FileStream GetUsbConnection(eDeviceType deviceType)
        {
            FileStream fStream = null;
            _encoderHIDInfo = GetEncoderInfo(deviceType);
            if (_encoderHIDInfo != null)
            {
                fStream = HIDManager.Connect(_encoderHIDInfo.DevicePath, 256, true);
                if (fStream == null)
                {
                    throw new Exception(string.Format("{0} Could not retrieve a connection for the encoder {1}", LibExceptionHeader, _encoderHIDInfo.ProductString));
                }
            }
            return fStream;
        }

        /// <summary>
        /// Only the first matching device is used when several are attached; the result is null
        /// when none match.
        /// </summary>
        private static HIDInfoSet GetEncoderInfo(eDeviceType deviceType)
        {
            int vendorId = 0;
            int productId = 0;

            if (deviceType == eDeviceType.Encoder)
            {
                vendorId = EncoderVendorId;
                productId = EncoderProductId;
            }
            else if (deviceType == eDeviceType.Hub)
            {
                vendorId = HubVendorId;
                productId = HUbProductId;
            }

            var hidInfoSets = HIDManager.GetInfoSets(vendorId, productId);
            if (hidInfoSets.Count <= 0)
            {
                return null;
            }

            return hidInfoSets[0];
        }

        /// <summary>
        /// Order matters: cancel so the loop condition ends, close the stream so a blocked Read
        /// fails, then wait. The finally block clears the task and token source so
        /// StartListenToEncoder can start a new loop.
        /// </summary>
        private void StopListenToEncoderThread()
        {
            if (_listenToEncoderTask == null)
            {
                return;
            }

            try
            {
                _cancellationTokenSourceListiningTask?.Cancel();
                CloseFStream();
                _listenToEncoderTask.Wait();
            }
            catch (AggregateException aex)
            {
                aex.Handle(x =>
                {
                    Logger.Warn($"Error detected while stopping encoder USB service: {x.Message}", x);
                    return true;
                });
            }
            finally
            {
                _listenToEncoderTask.Dispose();
                _listenToEncoderTask = null;
                _cancellationTokenSourceListiningTask?.Dispose();
                _cancellationTokenSourceListiningTask = null;
                CloseFStream();
            }
        }

        /// <summary>
        /// Follows the same cancel, close and wait sequence as the encoder stop and resets the task
        /// so StartListenToUsbHub can run again.
        /// </summary>
        private void StopListenToUsbHubThread()
        {
            if (_listenToHubTask == null)
            {
                return;
            }

            try
            {
                _cancellationTokenSourceListiningTask?.Cancel();
                CloseHubFStream();
                _listenToHubTask.Wait();
            }
            catch (AggregateException aex)
            {
                aex.Handle(x =>
                {
                    Logger.Warn($"Error detected while stopping Hub USB service: {x.Message}", x);
                    return true;
                });
            }
            finally
            {
                _listenToHubTask.Dispose();
                _listenToHubTask = null;
                _cancellationTokenSourceListiningTask?.Dispose();
                _cancellationTokenSourceListiningTask = null;
                CloseHubFStream();
            }
        }

        //Receive Thread
        private void ListenToEncoderThread()
        {
            Task identifyTask = null;

            // Each pass makes sure there is a stream, starts the identify request if needed, then
            // reads one message on a pool task. It waits up to the current state's ReadDelay and
            // routes the message, the failure or the timeout to that state.
            while (!_cancellationTokenListeningLoop.IsCancellationRequested)
            {
                try
                {
                    if (StreamToEncoder != null)
                    {
                        if (_serviceStarting)
                        {
                            // At most one identify request runs at a time; one still waiting for
                            // its acknowledgement is not duplicated.
                            if (identifyTask == null || identifyTask.IsCompleted == true)
                            {
                                // This has to run off this thread: SendRequestIdentify calls
                                // SendMessage, which blocks until this loop delivers the encoder's
                                // ACK.
                                identifyTask = Task.Run(() => SendRequestIdentify(), _cancellationTokenListeningLoop);
                            }
                        }

                        var readTask = Task.Run(() => ReadMessageFromEncoder(), _cancellationTokenListeningLoop);
                        // IdleComState's ReadDelay of -1 waits without limit; the receiving and
                        // sending states bound the wait, defaulting to 4000 ms.
                        if (readTask.Wait(_currentState.ReadDelay))
                        {
                            // A null result means ReadMessageFromEncoder caught an IOException and
                            // has already closed the stream.
                            if (readTask.Result != null)
                            {
                                _currentState.HandleEncoderPacket(readTask.Result);
                            }
                            else
                            {
                                //Encoder Status is Offline
                                _internalEncoderStatusCallback(1);
                                // When the stream is gone, the service is put back into starting
                                // mode so the identify request is sent again after reconnecting.
                                if (_fStream == null)
                                {
                                    _serviceStarting = true;
                                    EncoderOnline = false;
                                    _encoderConnectionStatusCallback(EncoderOnline, _encoderHIDInfo.SerialNumber);
                                }
                            }
                        }
                        else
                        {
                            // The abandoned read may still fail once the stream is closed; this
                            // continuation observes its exception so it is not left unobserved.
                            readTask.ContinueWith(t =>
                            {
                                t.Exception?.Handle(e => true);
                            }, TaskContinuationOptions.OnlyOnFaulted);
                            // The state reacts before the stream is closed; closing is what ends
                            // the pending Read and forces a reconnect on the next pass.
                            _currentState.HandleTimeout();
                            CloseFStream();
                        }
                    }
                    else
                    {
                        //Encoder Status
                        Task.Delay(500, _cancellationTokenListeningLoop).Wait();
                        // Reached while no encoder is enumerated; the loop polls every 500 ms, and
                        // a cancellation during the delay arrives in the AggregateException
                        // handler below.
                        _serviceStarting = true;
                        EncoderOnline = false;
                    }
                }
                catch (AggregateException aex)
                {
                    // Faulted read tasks (through readTask.Result) and cancelled delays both
                    // arrive here; cancellations are logged at Debug and all other errors at
                    // Error.
                    aex.Handle(x =>
                    {
                        if (x is TaskCanceledException || x is OperationCanceledException)
                        {
                            Logger.Debug($"ListenToEncoderThread Operation Canceled: {x.Message}");
                        }
                        else
                        {
                            Logger.Error($"ListenToEncoderThread exception: {x.Message}", x);
                        }
                        return true;
                    });
                    _serviceStarting = true;
                    EncoderOnline = false;
                    CloseFStream();
                    // HandleError lets the current state release the bus permit or cancel a
                    // waiting sender so the next exchange is not blocked.
                    _currentState.HandleError();
                }
                catch (Exception ex)
                {
                    // Errors outside a task, such as GetUsbConnection throwing or a callback
                    // failing, get the same recovery.
                    Logger.Error($"ListenToEncoderThread exception: {ex.Message}", ex);
                    CloseFStream();
                    _serviceStarting = true;
                    EncoderOnline = false;
                    _currentState.HandleError();
                }
            }
        }

        private void ListenToHubThread()
        {
            // sendConnectionState arms the "connected" report; hasConnected records that a
            // "disconnected" report is owed.
            var sendConnectionState = true;
            var hasConnected = false;
            var macAddress = String.Empty;

            while (!_cancellationTokenListeningLoop.IsCancellationRequested)
            {
                try
                {
                    if (_hubConnected)
                    {
                        if (sendConnectionState)
                        {
                            hasConnected = true;
                            macAddress = GetMACAddress(eDeviceType.Hub);
                            // Wait(3000) bounds how long a slow callback holds the loop; the
                            // callback keeps running after that. A fault inside the callback
                            // surfaces here as an AggregateException.
                            Task.Run(() => HubConsumerCallback.Invoke(macAddress,true), _cancellationTokenListeningLoop).Wait(3000);
                            sendConnectionState = false;
                            // After announcing a hub, the loop pauses for 20 s before going back
                            // to 1-second polling.
                            Task.Delay(20000, _cancellationTokenListeningLoop).Wait();
                        }

                        Task.Delay(1000, _cancellationTokenListeningLoop).Wait();
                    }
                    else
                    {
                        if (hasConnected)
                        {
                            // The serial saved at connection time is reused because the departed
                            // hub can no longer be queried.
                            Task.Run(() => HubConsumerCallback.Invoke(macAddress, false), _cancellationTokenListeningLoop).Wait(3000);
                        }
                        hasConnected = false;
                        Task.Delay(1000, _cancellationTokenListeningLoop).Wait();
                        sendConnectionState = true;
                    }
                }
                catch (AggregateException aex)
                {
                    aex.Handle(x =>
                    {
                        if (x is TaskCanceledException || x is OperationCanceledException)
                        {
                            Logger.Debug($"ListenToUsbHubThread Operation Canceled: {x.Message}");
                        }
                        else
                        {
                            Logger.Error($"ListenToUsbHubThread exception: {x.Message}", x);
                        }
                        return true;
                    });
                    // Errors re-arm the connected report, so the next successful pass announces
                    // the hub again.
                    sendConnectionState = true;
                    CloseHubFStream();
                }
                catch (Exception ex)
                {
                    Logger.Error($"ListenToUsbHubThread exception: {ex.Message}", ex);
                    sendConnectionState = true;
                    CloseHubFStream();
                }
            }
        }

        /// <summary>
        /// Reads one report and returns its 32-byte payload unchanged unless it starts with the
        /// four sync bytes. In that case bytes 4 to 7 give the total length, counted from the start
        /// of the first payload, and further reports are read until that many bytes are collected.
        /// For example, length 70 takes 32 + 32 + 6 bytes from three reports and returns 70 bytes.
        /// </summary>
        private byte[] ReadMessageFromEncoder()
        {
            byte[] outBuffer;
            try
            {
                var encoderBuffer = new byte[EncoderPacketLength];
                // The byte count returned by Read is not checked; a short read leaves zeros in the
                // unread part of the buffer.
                StreamToEncoder.Read(encoderBuffer, 0, EncoderPacketLength);
                // A payload that starts with ACK is returned at once so that the sending state's
                // handshake wait is completed.
                if (IsAckHandshakeFromEncoder(encoderBuffer[1]))
                {
                    outBuffer = new byte[EncoderMessageBufferLength];
                    Array.Copy(encoderBuffer, 1, outBuffer, 0, EncoderMessageBufferLength);
                    return outBuffer;
                }
                else
                {
                    outBuffer = new byte[EncoderMessageBufferLength];
                    Array.Copy(encoderBuffer, 1, outBuffer, 0, EncoderMessageBufferLength);

                    if (IdentifyEncoderMessageStartSync(outBuffer))
                    {
                        var messageLength = GetMessageLength(outBuffer);
                        // The first report already counts as 32 bytes, so smaller lengths,
                        // including negative ones from a high top byte, are rejected.
                        // InvalidDataException is not an IOException, so it faults the read task
                        // and reaches the loop's AggregateException handler.
                        if (messageLength < EncoderMessageBufferLength)
                        {
                            throw new InvalidDataException(string.Format("{0} Invalid message length {1} received from the encoder.", LibExceptionHeader, messageLength));
                        }
                        using (var messageStream = new MemoryStream())
                        {
                            messageStream.Write(encoderBuffer, 1, EncoderMessageBufferLength);
                            var bytesRead = EncoderMessageBufferLength;
                            while (bytesRead < messageLength)
                            {
                                // Each continuation report reuses the buffer; its leading byte is
                                // skipped when it is appended.
                                StreamToEncoder.Read(encoderBuffer, 0, EncoderPacketLength);
                                int cnt;
                                // Full 32-byte payloads are taken until the last report, which
                                // contributes only the remaining count, so padding is dropped.
                                if ((messageLength - bytesRead) > EncoderMessageBufferLength)
                                {
                                    cnt = EncoderMessageBufferLength;
                                }
                                else
                                {
                                    cnt = messageLength - bytesRead;
                                }
                                messageStream.Write(encoderBuffer, 1, cnt);
                                bytesRead = bytesRead + cnt;
                            }
                            outBuffer = messageStream.ToArray();
                        }
                    }
                }
            }
            catch (IOException ioex)
            {
                // An IOException drops the stream and returns null, which the loop treats as the
                // encoder being offline.
                Logger.Debug("ReadMessageFromEncoder IOException", ioex);
                CloseFStream();
                return null;
            }
            return outBuffer;
        }

        /// <summary>
        /// Sends a message to the ESS on startup to identify/retrieve what kind of ESS it is
        /// </summary>
        private void SendRequestIdentify()
        {
            try
            {
                Logger.Debug("Sending Request Identify");
                //We need to make sure this is sent when the Encoder is in Idle
                System.Threading.Thread.Sleep(500);

                // If no identify callback is set this yields null and SendMessage throws
                // ArgumentNullException; the exception is caught below and _serviceStarting stays
                // true, so the loop tries again.
                byte[] EncoderIdentifyMessage = _getIdentifyMessageCallback?.Invoke(_encoderHIDInfo.SerialNumber);

                SendMessage(EncoderIdentifyMessage);
                // Reached only when SendMessage returned without throwing.
                _serviceStarting = false;
                
                if(_encoderHIDInfo != null && !String.IsNullOrEmpty(_encoderHIDInfo.SerialNumber))
                {
                    // Being online depends on a non-empty serial number, so a device without one
                    // never goes online here, and no connection callback is raised from this
                    // method.
                    if (!EncoderOnline)
                    {
                        EncoderOnline = true;
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are only logged; because _serviceStarting is still true, the loop
                // starts another attempt once this task completes.
                Logger.Debug("Encoder initialization terminated with an exception.", ex);
            }
        }

        private static bool IdentifyEncoderMessageStartSync(byte[] inBuffer)
        {
            // Compares the first four payload bytes with a fixed start-of-message pattern.
            return ((inBuffer[0] == 0xA1) && (inBuffer[1] == 0xB2) && (inBuffer[2] == 0xC3) && (inBuffer[3] == 0xD4));
        }

        private static int GetMessageLength(byte[] inBuffer)
        {
            // Little-endian 32-bit value from payload bytes 4 to 7; for example bytes 70, 1, 0, 0
            // give 70 + 256 = 326.
            return inBuffer[4] + (inBuffer[5] << 8) + (inBuffer[6] << 16) + (inBuffer[7] << 24);
        }

        private static bool IsInquiryHanshakeFromEncoder(byte inVal)
        {
            return (inVal == (byte)eHandShake.ENQ);
        }

        /// <summary>
        /// The single ENQ byte goes out as a zero-padded report; the result is false only when
        /// SendOnUsb finds no encoder stream and returns 0.
        /// </summary>
        private bool SendInquiryHandshakeToEncoder()
        {
            var sendBuffer = new byte[1];
            sendBuffer[0] = (byte)eHandShake.ENQ;
            return (SendOnUsb(sendBuffer) > 0);
        }

        private static bool IsAckHandshakeFromEncoder(byte inVal)
        {
            return (inVal == (byte)eHandShake.ACK);
        }

        /// <summary>
        /// Sends the ACK byte the same way; IdleComState and ReceivingComState use it to accept or
        /// re-accept an encoder-initiated exchange.
        /// </summary>
        private bool SendAckHandshakeToEncoder()
        {
            var sendBuffer = new byte[1];
            sendBuffer[0] = (byte)eHandShake.ACK;
            return (SendOnUsb(sendBuffer) > 0);
        }

        private static bool IsDHSPAckMessageFromEncoder(byte[] inBuffer)
        {
            // The same four-byte pattern is expected from the encoder after sending data and is
            // sent back by SendDHSPAckToEncoder after receiving data.
            return ((inBuffer[0] == 0xF0) && (inBuffer[1] == 0xFE) && (inBuffer[2] == 0x30) && (inBuffer[3] == 0x00));
        }

        private void SendDHSPAckToEncoder()
        {
            var sendBuffer = new byte[4];
            sendBuffer[0] = 0xF0;
            sendBuffer[1] = 0xFE;
            sendBuffer[2] = 0x30;
            sendBuffer[3] = 0x00;
            SendOnUsb(sendBuffer);
        }

        /// <summary>
        /// Replaces outBuffer with a 32-byte payload only when at least one byte was read and
        /// returns the count minus the leading byte: 32 for a full report, -1 when nothing was read
        /// or on IOException. Any other exception closes and clears the stream before rethrowing.
        /// </summary>
        private int ReadFromUsb(ref byte[] outBuffer)
        {
            int bytesRead;
            try
            {
                //ESS Read from File Stream reads a packet size of 33 bytes. 
                var readBuffer = new byte[EncoderPacketLength];
                //Read from ESS
                bytesRead = StreamToEncoder.Read(readBuffer, 0, EncoderPacketLength);
                if (bytesRead > 0)
                {
                    outBuffer = new byte[EncoderMessageBufferLength];
                    Array.Copy(readBuffer, 1, outBuffer, 0, EncoderMessageBufferLength);
                }
            }
            catch (IOException ioex)
            {
                Logger.Error($"ReadFromUsb: Catched IOException: {ioex.Message}");
                return -1;
            }
            // restore ESS File Stream to Null on Exceptions so that it reconnects when being used again
            catch (Exception)
            {
                if (StreamToEncoder != null)
                {
                    StreamToEncoder.Close();
                    StreamToEncoder.Dispose();
                    _fStream = null;
                }
                throw;
            }
            return (bytesRead - 1);
        }

        /// <summary>
        /// Splits the message into 32-byte chunks, each written at offset 1 of a zeroed 33-byte
        /// report, so the last chunk is zero-padded. For example, 70 bytes go out as 32, 32 and 6
        /// bytes in three writes with 10 ms pauses. Returns the full length, or 0 when there is no
        /// stream; an empty array writes nothing and also returns 0.
        /// </summary>
        private int SendOnUsb(byte[] bufferToSend)
        {
            var bytesSent = 0;
            var dataIndex = 0;
            var bytesLeft = bufferToSend.Length;

            // StreamToEncoder may reconnect here, so sending also works right after the loop has
            // closed the stream.
            if (StreamToEncoder == null) { return bytesSent; }

            while (bytesLeft != 0)
            {
                var sendBuffer = new byte[EncoderPacketLength];
                Array.Clear(sendBuffer, 0, sendBuffer.Length);
                if (bytesLeft > EncoderMessageBufferLength)
                {
                    Array.Copy(bufferToSend, dataIndex, sendBuffer, 1, EncoderMessageBufferLength);
                    dataIndex += EncoderMessageBufferLength;
                }
                else
                {
                    Array.Copy(bufferToSend, dataIndex, sendBuffer, 1, bytesLeft);
                    dataIndex += bytesLeft;
                }
                //The ESS recieves 33 bytes.
                StreamToEncoder.Write(sendBuffer, 0, sendBuffer.Length);
                // Flush buffer to ensure all message sent. Originally the writes to the encoder started to drop messages since it was not finished reading the stream.
                StreamToEncoder.Flush();
                bytesLeft = bufferToSend.Length - dataIndex;
                //We have to sleep to ensure that Encoder has time to read the packet else the encoder misses/drops packets. 
                System.Threading.Thread.Sleep(10);
            }
            bytesSent = bufferToSend.Length;

            return bytesSent;
        }


        /// <summary>
        /// Uses the same chunking and padding as SendOnUsb, but closes the hub stream after each
        /// message so the next send reconnects.
        /// </summary>
        private int SendHubOnUsb(byte[] bufferToSend)
        {
            var bytesSent = 0;
            var dataIndex = 0;
            var bytesLeft = bufferToSend.Length;

            if (StreamToHub == null) { return bytesSent; }

            while (bytesLeft != 0)
            {
                var sendBuffer = new byte[HubPacketLength];
                Array.Clear(sendBuffer, 0, sendBuffer.Length);
                if (bytesLeft > HubMessageBufferLength)
                {
                    Array.Copy(bufferToSend, dataIndex, sendBuffer, 1, HubMessageBufferLength);
                    dataIndex += HubMessageBufferLength;
                }
                else
                {
                    Array.Copy(bufferToSend, dataIndex, sendBuffer, 1, bytesLeft);
                    dataIndex += bytesLeft;
                }
                //The hub recieves 33 bytes.
                StreamToHub.Write(sendBuffer, 0, sendBuffer.Length);
                // Flush buffer to ensure all message sent.
                StreamToHub.Flush();
                bytesLeft = bufferToSend.Length - dataIndex;
                //We have to sleep to ensure that the device has time to read the packet else it misses/drops packets. 
                System.Threading.Thread.Sleep(10);
            }
            bytesSent = bufferToSend.Length;
            CloseHubFStream();

            return bytesSent;
        }

        /// <summary>
        /// Any error from closing is ignored, and the field is always nulled so the next
        /// StreamToEncoder access reconnects; the stop path also uses this to unblock a pending
        /// Read.
        /// </summary>
        private void CloseFStream()
        {
            try
            {
                // restore ESS File Stream to Null so that it reconnects when being used again
                if (_fStream != null)
                {
                    _fStream.Close();
                    _fStream.Dispose();
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                _fStream = null;
            }
        }

        /// <summary>
        /// Works like CloseFStream for the hub stream, so the next StreamToHub access reconnects.
        /// </summary>
        private void CloseHubFStream()
        {
            try
            {
                // restore hub File Stream to Null so that it reconnects when being used again
                if (_hubfStream != null)
                {
                    _hubfStream.Close();
                    _hubfStream.Dispose();
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                _hubfStream = null;
            }
        }

        #endregion "Private Methods"

        #region State classes



        /// <summary>
        /// Each state defines how the listening loop handles a received packet, a read timeout and
        /// an error, how long the loop waits for a read, and how a send request takes the bus. The
        /// three instances are shared through Parent's fields.
        /// </summary>
        private abstract class BaseComState
        {
            /// <summary>
            /// 4000 ms is ReceivingComState's read wait and the default acknowledgement wait of
            /// SendingComState.
            /// </summary>
            protected const int DefaultAckTimeout = 4000;
            private const int BusReservationTimeout = 15000;

            protected readonly USBEncoderLib Parent;
            protected readonly int BusAccessTimeout;

            protected BaseComState(USBEncoderLib parent)
            {
                Parent = parent;

                var reservationTimeout = System.Configuration.ConfigurationManager.AppSettings["Encoder.BusReservationTimeout"];
                // The appSetting "Encoder.BusReservationTimeout" overrides the 15000 ms default;
                // it is read once per state instance, and a non-numeric value throws
                // FormatException.
                BusAccessTimeout = (reservationTimeout == null ? BusReservationTimeout : int.Parse(reservationTimeout));
            }

            protected internal abstract void HandleEncoderPacket(byte[] data);
            protected internal abstract void HandleTimeout();
            protected internal abstract int ReadDelay { get; }
            protected internal abstract void HandleError();
            protected internal abstract void Send(byte[] data, bool useLock = true);

            /// <summary>
            /// The concrete class name prefixes every state log line.
            /// </summary>
            protected string CurrentState => GetType().Name;
        }

        /// <summary>
        /// This state is active whenever no exchange is in progress.
        /// </summary>
        private class IdleComState : BaseComState
        {
            internal IdleComState(USBEncoderLib parent) : base(parent)
            {
            }

            protected internal override void HandleEncoderPacket(byte[] data)
            {
                if (IsInquiryHanshakeFromEncoder(data[0]))
                {
                    Logger.Debug($"[{CurrentState}] Received ENQ request from encoder");
                    // Wait(0) tries without blocking: this runs on the listening thread, and
                    // blocking it would stop the ACK that an outgoing Send is waiting for from
                    // being delivered. When taken, the permit stays held until ReceivingComState
                    // releases it.
                    if (Parent._busAccess.Wait(0))
                    {
                        Logger.Debug($"[{CurrentState}] Sending ACK to encoder");
                        Parent.SendAckHandshakeToEncoder();
                        Parent._currentState = Parent._receivingState; //Wait for data reception.
                    }
                    else
                    {
                        //Sending outgoing data; ignore the encoder initiated handshake for now
                        Logger.Debug($"[{CurrentState}] Detected an outgoing data exchange; cannot start data reception from encoder.");
                    }
                }
                else
                {
                    Logger.Debug($"[{CurrentState}] Unexpected data received from encoder");
                }       
            }

            protected internal override void Send(byte[] data, bool useLock = true)
            {
                if (!Parent._busAccess.Wait(BusAccessTimeout))
                {
                    throw new TimeoutException($"Could not get access to encoder within {BusAccessTimeout} milliseconds delay.");
                }

                // useLock is false because the permit was just taken here; SendingComState.Send
                // releases it in its finally block.
                Parent._sendingState.Send(data, (false));
            }

            /// <summary>
            /// Nothing to do, since the loop never times out a read in this state.
            /// </summary>
            protected internal override void HandleTimeout()
            { }

            protected internal override int ReadDelay => -1;

            protected internal override void HandleError()
            {
                // The count is checked first because releasing a one-permit SemaphoreSlim that is
                // already free throws SemaphoreFullException.
                if (Parent._busAccess.CurrentCount == 0)
                {
                    Parent._busAccess.Release(1);
                }
            }
        }

        /// <summary>
        /// This state is entered after Idle answered the encoder's ENQ with ACK while holding the
        /// bus permit; the next data packet completes the exchange.
        /// </summary>
        private class ReceivingComState : BaseComState
        {
            internal ReceivingComState(USBEncoderLib parent) : base(parent)
            {
            }

            protected internal override void HandleEncoderPacket(byte[] data)
            {
                // A repeated ENQ means the encoder did not see the ACK, so the ACK is sent again
                // and the state stays the same.
                if (IsInquiryHanshakeFromEncoder(data[0]))
                {
                    Logger.Debug($"[{CurrentState}] Received ENQ request - Resending ACK handshake");
                    Parent.SendAckHandshakeToEncoder();
                }
                else
                {
                    Logger.Debug($"[{CurrentState}] Received data from encoder - Sending Message ACK to encoder.");
                    // The encoder is acknowledged before the consumers run; they run on the
                    // listening thread, so a slow callback delays the next read.
                    Parent.SendDHSPAckToEncoder();

                    // consume (echo) message data. 
                    Parent.EncoderMessageCallback?.Invoke(data);

                    Parent._currentState = Parent._idleState;
                    // Returning to idle and releasing the permit ends the incoming exchange so
                    // queued sends can proceed.
                    Parent._busAccess.Release();
                }
            }

            protected internal override void Send(byte[] data, bool useLock = true)
            {
                // A send requested during reception waits up to BusAccessTimeout for the incoming
                // exchange to finish.
                if (!Parent._busAccess.Wait(BusAccessTimeout))
                {
                    throw new TimeoutException($"Could not get access to encoder within {BusAccessTimeout} milliseconds delay.");
                }

                Parent._sendingState.Send(data, false);
            }

            protected internal override void HandleTimeout()
            {
                // No data arrived within 4000 ms of the ACK, so the exchange is abandoned and the
                // bus is freed.
                Logger.Debug($"[{CurrentState}] Timeout on receiving bytes from the encoder");
                Parent._currentState = Parent._idleState;
                Parent._busAccess.Release();
            }

            protected internal override int ReadDelay => DefaultAckTimeout;

            protected internal override void HandleError()
            {
                // A loop error during reception likewise returns to idle and frees the permit
                // taken on ENQ.
                Parent._currentState = Parent._idleState;
                Parent._busAccess.Release();
            }
        }

        private class SendingComState : BaseComState
        {
            internal SendingComState(USBEncoderLib parent) : base(parent)
            {
                // The appSetting "Encoder.AckTimeout" overrides the 4000 ms default and is used
                // both for the loop's read wait and for each of Send's waits.
                var ackTimeout = System.Configuration.ConfigurationManager.AppSettings["Encoder.AckTimeout"];
                ReadDelay = (ackTimeout == null ?  DefaultAckTimeout : int.Parse(ackTimeout));
            }

            protected internal override void HandleEncoderPacket(byte[] data)
            {
                // Runs on the listening thread and completes whichever wait Send currently has
                // open: the handshake wait for ACK, or the data wait for the four-byte
                // acknowledgement.
                if (IsAckHandshakeFromEncoder(data[0]))
                {
                    Logger.Debug($"[{CurrentState}] Received ACK handshake from Encoder.");
                    Parent._taskSyncReadFromEncoder?.SetResult(data);        
                }
                else if (IsDHSPAckMessageFromEncoder(data))
                {
                    Logger.Debug($"[{CurrentState}] Received Message ACK from encoder");
                    Parent._taskSyncReadFromEncoder?.SetResult(data);
                    // Only the message acknowledgement returns the state to idle; after a plain
                    // ACK the state stays in sending for the data phase.
                    Parent._currentState = Parent._idleState;
                }
                else if (IsInquiryHanshakeFromEncoder(data[0]))
                {
                    Logger.Debug($"[{CurrentState}] ENQ collision detected");
                    //We saw this when encoder is still initializing during power up. We just ignore and let it handle the timeout. 
                }
                else
                {
                    Logger.Debug($"[{CurrentState}] Received unexpected message from encoder.");
                    // Cancelling makes the sender's Wait throw an AggregateException, which
                    // reaches the SendMessage caller.
                    Parent._taskSyncReadFromEncoder?.SetCanceled();
                    Parent._currentState = Parent._idleState;
                }
            }

            protected internal override void HandleTimeout()
            {
                Logger.Debug($"[{CurrentState}] Timeout while sending message to encoder.");
                // The sender's Wait rethrows this TimeoutException wrapped in an
                // AggregateException.
                Parent._taskSyncReadFromEncoder?.SetException(new TimeoutException($"Encoder did not respond within {ReadDelay} milliseconds."));
                Parent._currentState = Parent._idleState;
            }

            protected internal override int ReadDelay { get; }

            protected internal override void HandleError()
            {
                // A loop error cancels any pending wait so the sender fails instead of waiting out
                // its timeout.
                Parent._taskSyncReadFromEncoder?.SetCanceled();
                Parent._currentState = Parent._idleState;
            }

            protected internal override void Send(byte[] data, bool useLock = true)
            {
                // useLock is true only when SendMessage finds this state already current; Idle and
                // Receiving take the permit themselves and pass false.
                if(useLock)
                { 
                    if (!Parent._busAccess.Wait(BusAccessTimeout))
                    {
                        throw new TimeoutException($"Could not get access to encoder within {BusAccessTimeout} milliseconds delay.");
                    }
                }

                try
                {
                    // Switching first makes the loop route the encoder's replies to this state's
                    // handler and use its ReadDelay.
                    Parent._currentState = Parent._sendingState;

                    // The completion source exists before ENQ is sent, so an early ACK has
                    // something to complete.
                    Parent._taskSyncReadFromEncoder = new TaskCompletionSource<byte[]>();
                    var inquiryTask = Parent._taskSyncReadFromEncoder.Task;

                    Logger.Debug( $"[{CurrentState}] Sending ENQ inquiry handshake to encoder.");

                    // When no stream exists nothing is sent and no exception is raised; the
                    // finally block still frees the bus.
                    if (Parent.SendInquiryHandshakeToEncoder())
                    {
                        if (!inquiryTask.Wait(Parent._sendingState.ReadDelay))
                        {
                            throw new TimeoutException($"ENQ inquiry handshake not acknowledged by encoder.");    
                        }

                        if (IsAckHandshakeFromEncoder(inquiryTask.Result[0]))
                        {
                            // A fresh completion source is needed for the data phase because the
                            // handshake one has already completed.
                            Parent._taskSyncReadFromEncoder = new TaskCompletionSource<byte[]>();
                            var dhspTask = Parent._taskSyncReadFromEncoder.Task;

                            Logger.Debug( $"[{CurrentState}] Sending data to encoder.");
                            // The returned byte count is not checked; success depends only on the
                            // acknowledgement that follows.
                            Parent.SendOnUsb(data);


                            if (!dhspTask.Wait(Parent._sendingState.ReadDelay))
                            {
                                throw new TimeoutException($"Data not acknowledged by encoder.");
                            }

                            if (!IsDHSPAckMessageFromEncoder(dhspTask.Result))
                            {
                                throw new Exception("USB encoder message acknowledgement error.");
                            }
                        }
                        else
                        {
                            throw new Exception("USB encoder handshake error with encoder.");
                        }
                    }
                }
                catch (Exception)
                {
                    // Any failure returns the state to idle before rethrowing to the caller.
                    Parent._currentState = Parent._idleState;
                    throw;
                }
                finally
                {
                    // Clearing the source makes late replies from the listening thread skip their
                    // ?. calls; releasing here frees the permit whether this method or
                    // Idle/Receiving took it.
                    Parent._taskSyncReadFromEncoder = null;
                    Parent._busAccess.Release();
                }
            }
        }

        #endregion
    }
}
