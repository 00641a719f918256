/*
 * Bridges a server-side SignalR hub and a locally attached card encoder, so the server can drive
 * card reads, encodes, erases and configuration remotely. RunAsync builds the hub connection and
 * maps each hub method name to the matching interface method on this same instance. It also wires
 * connection events that keep the static connected flag and the encoder's online state in step.
 * Each hub-invoked operation acknowledges its task id, builds an EncoderClientRequest for
 * DevicesManager, fills a result object and sends it back through _proxyExecuteAction. RunAsync
 * assigns that delegate, so it must run before any acknowledgement, registration or response can
 * reach the hub.
 */
using Symelor.Framework.DeviceMessage.Lib.log;
using Symelor.Framework.Toolbox.Task;
using Symelor.Lodging.Common.Encoding;
using Symelor.Lodging.Common.Encoding.Interfaces;
using Symelor.Lodging.Common.Logging;
using Symelor.Lodging.Common.SignalR;
using Symelor.Lodging.Common.SignalR.Helpers;
using Symelor.Lodging.Device.ClientService.Services;
using Symelor.Serialization.Helper;
using Microsoft.AspNet.SignalR.Client;
using System;
using System.Configuration;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;

namespace Symelor.Lodging.Device.ClientService
{
    /// <summary>
    /// Client service wrapper for the EncoderClient
    /// </summary>
    /// <seealso cref="Symelor.Lodging.Common.Encoding.Interfaces.IEncoderServices" />
    public class EncoderClientService : IEncoderServices
    {
        /// <summary>
        /// Lazily created shared instance; only the Instance getter assigns it, and only while
        /// holding InstanceLock.
        /// </summary>
        private static EncoderClientService _instance;
        private static readonly ILogger Logger = LogManager.GetLogger<EncoderClientService>();
        private static readonly object InstanceLock = new object();
        /// <summary>
        /// Sends result objects back to the hub through the _proxyExecuteAction delegate; built
        /// from the WebAPIUrl setting in the constructor.
        /// </summary>
        private readonly ISignalRClientHelper _helper;
        /// <summary>
        /// Every public operation passes two delegates to this helper: the device work, then the
        /// step that sends the response.
        /// </summary>
        private readonly SignalRActionHelper _actionHelper;
        /// <summary>
        /// Becomes true once a disconnect has been reported and is reset on each connect, so a run
        /// of Disconnected transitions marks the encoder offline only once.
        /// </summary>
        private bool _sendStateMessage;
        /// <summary>
        /// Number of times the hub reached Connected; a value above zero on a new connect means
        /// this is a reconnect.
        /// </summary>
        private int _connectedStateCounter;
        private readonly TokenManager _tokenManager;
        /// <summary>
        /// Assigned in RunAsync and null before that. It refreshes the authorization header before
        /// every hub invoke and logs invoke failures instead of throwing them.
        /// </summary>
        private Func<string, object, Task> _proxyExecuteAction;

        /// <summary>
        /// Private, so instances come only from the Instance getter; reads WebAPIUrl from the app
        /// settings at construction.
        /// </summary>
        private EncoderClientService()
        {
            var serviceUrl = ConfigurationManager.AppSettings["WebAPIUrl"];
            _helper = new SignalRClientHelper(Logger, serviceUrl);
            _actionHelper = new SignalRActionHelper(Logger);
            _tokenManager = TokenManager.Instance;
        }

        /// <summary>
        /// Gets a value indicating whether this client is connected or not
        /// </summary>
        /// <value>
        ///   <c>true</c> if this client is connected; otherwise, <c>false</c>.
        /// </value>
        public static bool IsSignalrHubConnected { get; private set; }
        
        /// <summary>
        /// Gets the instance.
        /// <remarks>This DOES NOT provide a complete Singleton solution as this code can be called among different AppDomains.</remarks>
        /// </summary>
        /// <value>
        /// The instance.
        /// </value>
        public static EncoderClientService Instance
        {
            // Monitor.Enter with Monitor.Exit in finally acts like a lock statement, so two
            // threads in the same AppDomain cannot both see null and each build an instance.
            get
            {
                Monitor.Enter(InstanceLock);
                try
                {
                    if (_instance == null)
                    {
                        _instance = new EncoderClientService();
                    }

                    return _instance;
                }
                finally
                {
                    Monitor.Exit(InstanceLock);
                }
            }
        }

        /// <summary>
        /// Runs the client.
        /// </summary>
        public async Task RunAsync()
        {
            // Any setup failure, including a missing setting or a failed first Start, is caught by
            // the outer handler and logged, so callers always get a completed task and must not
            // rely on an exception to learn that the connection failed.
            try
            {
                // This is for self-signed certificate
                ServicePointManager.ServerCertificateValidationCallback +=
                    (sender, cert, chain, sslPolicyErrors) => true;

                // Handlers below call through the interface reference, so each hub message reaches
                // the IEncoderServices implementation of this instance.
                IEncoderServices client = this;

                //DOOR-5710: Connection via SignaLR fails during firmware update
                ServicePointManager.DefaultConnectionLimit = 10;

                // SignalrUrl is the hub address; WebAPIUrl, read in the constructor, is a separate
                // setting.
                var siteUrl = ConfigurationManager.AppSettings["SignalrUrl"];
                // A missing or empty setting throws; the outer catch logs it and no connection is
                // attempted.
                if (string.IsNullOrEmpty(siteUrl))
                {
                    throw new ArgumentNullException("SignalrUrl");
                }

                // Allows the transport up to one minute to connect before the attempt is treated
                // as failed.
                var hubConnection = new HubConnection(siteUrl)
                {
                    TransportConnectTimeout = TimeSpan.FromMinutes(1),
                };

                // The authorization header is set once before the first Start; _proxyExecuteAction
                // sets it again before every invoke.
                await _tokenManager.SetAuthorizationHeaderAsync(hubConnection);

                var macAddress = DevicesManager.Instance.GetMACAddress();

                // The MAC header is sent only when an encoder reports an address. Its value is the
                // group name, for example a MAC of 0011AABB becomes Usb0011AABB.
                if (!string.IsNullOrEmpty(macAddress))
                {
                    hubConnection.Headers.Add("MacAddress", GetGroupName(macAddress));
                }
                
                var version = Assembly.GetEntryAssembly().GetName().Version.ToString();
                hubConnection.Headers.Add("renrara-API-Version", $"CalletoClient;{version}");

                if (string.IsNullOrWhiteSpace(version))
                {
                    Logger.Warn("Could not determine assembly version; version is null or empty.");
                }

                // Every On registration below maps a hub call by name; the generic argument types
                // must match the order of arguments the server sends.
                var hubProxy = hubConnection.CreateHubProxy("EncoderHub");

                // The handler lambdas return tasks that the proxy does not await, so several hub
                // calls can be running on the device at the same time.
                hubProxy.On<Guid, string, uint, string, string>("ReadMifareExpress", (taskId, mac, transactionId, notifyTo, processId) => client.ReadMifareExpress(taskId, mac, transactionId, notifyTo, processId));

                hubProxy.On<Guid, string, uint, string, string>("RequestMifareCardInfo", (taskId, mac, transactionId, notifyTo, processId) => client.RequestMifareCardInfo(taskId, mac, transactionId, notifyTo, processId));

                hubProxy.On<Guid, string, string, string>("EncodeKey", (taskId, encodeKeyRequest, notifyTo, processId) => client.EncodeKey(taskId, encodeKeyRequest, notifyTo, processId));

                hubProxy.On<Guid, string, string, string>("SendRequestIdentify", (taskId, encoderMacAddress, notifyTo, processId) => client.SendRequestIdentify(taskId, encoderMacAddress, notifyTo, processId));

                hubProxy.On<Guid, string, string, string>("ConfigureEncoder", (taskId, configureEncoderRequest, notifyTo, processId) => client.ConfigureEncoder(taskId, configureEncoderRequest, notifyTo, processId));

                hubProxy.On<Guid, string, string, string>("GetEncoderConnectionState", (taskId, encoderMacAddress, notifyTo, processId) => client.GetEncoderConnectionState(taskId, encoderMacAddress, notifyTo, processId));

                hubProxy.On<Guid, string, string, string>("CancelOperations", (taskId, encoderMacAddress, notifyTo, processId) => client.CancelOperations(taskId, encoderMacAddress, notifyTo, processId));

                // EraseKey is the only call that carries a byte array, the UID of the card to
                // erase.
                hubProxy.On<Guid, string, uint, byte[], string, string>("EraseKey", (taskId, encoderMacAddress, transactionId, cardId, notifyTo, processId) => client.EraseKey(taskId, encoderMacAddress, transactionId, cardId, notifyTo, processId));

                hubProxy.On<Guid, string, uint, string, string>("DetectCardRemoval", (taskId, encoderMacAddress, transactionId, notifyTo, processId) => client.DetectCardRemoval(taskId, encoderMacAddress, transactionId, notifyTo, processId));

                // ReconnectEncoder takes no arguments and sends no acknowledgement.
                hubProxy.On("ReconnectEncoder", () => client.ReconnectEncoder());

                // Captures this connection and proxy. Because errors are only logged here,
                // SendAck, RegisterMacAddress and every response send never see hub invoke
                // failures.
                _proxyExecuteAction = async (methodName, data) =>
                {
                    try
                    {
                        await _tokenManager.SetAuthorizationHeaderAsync(hubConnection);
                        await hubProxy.Invoke(methodName, data).ConfigureAwait(false);
                    }
                    catch (Exception e)
                    {
                        Logger.Error(e);
                    }
                };

                // On a transport error the encoder is marked offline and the connection is
                // stopped; stopping raises Closed, whose handler below schedules a new Start.
                hubConnection.Error += exception =>
                    {
                        Logger.Warn("hubConnection.Error", exception);
                        try
                        {
                            // Error is a synchronous event, so the async offline step is run to
                            // completion here with RunSync before Stop is called.
                            AsyncHelper.RunSync(() => SetEncoderStateOff("Detected a Hub connection error."));
                            hubConnection.Stop();
                        }
                        catch (Exception ex)
                        {
                            Logger.Warn("hubConnection.Stop", ex);
                        }
                    };

                // This async handler is not awaited by the connection, so every exception is
                // caught inside it and logged.
                hubConnection.StateChanged += async state =>
                    {
                        try
                        {
                            Logger.Info($"State changed from {state.OldState} to {state.NewState} ");

                            // Only Connected counts as connected; Connecting and Reconnecting set
                            // the flag to false but do not mark the encoder offline.
                            var isConnected = state.NewState == ConnectionState.Connected;

                            IsSignalrHubConnected = isConnected;

                            if (isConnected)
                            {
                                // On the first connect the counter is 0, so no identify request is
                                // sent and the counter becomes 1. On a later reconnect it is 1, so
                                // SetDeviceTime runs and the counter becomes 2.
                                if (_connectedStateCounter > 0)
                                {
                                    SetDeviceTime();
                                }

                                // Clearing the flag here lets the next disconnect be reported
                                // again.
                                _sendStateMessage = false;
                                _connectedStateCounter++;
                                // The parameterless overload only marks the local encoder online;
                                // it does not invoke the hub.
                                await RegisterMacAddress().ConfigureAwait(false);
                            }
                            else
                            {
                                // Reconnecting does not reach this branch, so a brief drop that
                                // recovers never marks the encoder offline.
                                if (state.NewState == ConnectionState.Disconnected && !_sendStateMessage)
                                {
                                    var message = "EncoderClientService client is not connected by signalr";
                                    Logger.Warn(message);
                                    _sendStateMessage = true;
                                    await SetEncoderStateOff(message).ConfigureAwait(false);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.Error(ex);
                        }
                    };

                // After the connection closes, a new Start is tried five seconds later. Nothing
                // observes the continuation's task, so Start failures are caught and logged inside
                // it.
                hubConnection.Closed += () =>
                {
                    Logger.Info("hubConnection closed attempt to start again");
                    // ContinueWith with an async lambda finishes its outer task at the first
                    // await, so any retry logic must stay inside this lambda.
                    Task.Delay(5000).ContinueWith(async t =>
                    {
                        try
                        {
                            await hubConnection.Start().ConfigureAwait(false);
                        }
                        catch (Exception ex)
                        {
                            Logger.Warn("hubConnection.Start", ex);
                        }
                    });
                };

                // Raised by DevicesManager when an encoder appears. Registration with the hub
                // happens only while connected; otherwise the event is only logged, and the
                // connect handler marks the encoder online on the next Connected.
                DevicesManager.Instance.EncoderOnline += async mac =>
                    {
                        if (hubConnection.State == ConnectionState.Connected)
                        {
                            await RegisterMacAddress(mac).ConfigureAwait(false);
                        }
                        else
                        {
                            if (Logger.IsDebugEnabled)
                            {
                                Logger.DebugFormat("Signalr Hub is not connected. MacAddress  {0}", macAddress);
                            }
                        }
                    };

                // Everything is wired: open the connection to the lodging server's hub.
                await hubConnection.Start().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                // A Start failure is logged only; no retry is scheduled from here.
                Logger.Error("hub Connection Start failed to perform successfully", ex);
            }
        }

        /// <summary>
        /// Cancel all hanging opration from encoder
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderMacAddress">The value of the encoder Mac Address to which client service should send the command</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void
        /// </returns>
        public async Task CancelOperations(Guid taskId, string encoderMacAddress, string notifyTo, string processId)
        {
            // The acknowledgement is sent before the device work, so the server learns the task
            // arrived even if cancelling takes time or fails.
            await SendAck(taskId).ConfigureAwait(false);

            EncoderClientRequest request = null;
            var response = new AbortOperationInEncoderResult();

            await _actionHelper.ExecuteAction(async () =>
            {
                try
                {
                    Logger.Info(string.Format("[id: {0}]CancelOperations", taskId).AddMacAddress(encoderMacAddress));
                    // The request carries no operation, only the target MAC; DevicesManager
                    // decides what to cancel for that encoder.
                    request = new EncoderClientRequest
                    {
                        EncoderOperation = eEncoderRequestOperations.None,
                        MACAddress = encoderMacAddress,
                    };

                    DevicesManager.Instance.ProcessCancelOperationsRequest(request);

                    response.IsSuccessful = true;
                }
                catch (Exception ex)
                {
                    // On failure the exception message and type go into the response, which is
                    // still sent by the second delegate.
                    response.ErrorMessage = ex.Message;
                    response.ErrorType = ex.GetType();
                    Logger.Error("Cancel operations failed to perform successfully".AddMacAddress(encoderMacAddress), ex);
                }

                await Task.CompletedTask;
            },
            async () =>
            {
                // The response is routed to the notifyTo group and tagged with processId so the
                // server can match it to the request.
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// Configures the encoder(e.g. set Beeper loudness and value)
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="configureEncoderRequest">The configuration request async</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void.
        /// </returns>
        public async Task ConfigureEncoder(Guid taskId, string configureEncoderRequest, string notifyTo, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            // Declared outside the work delegate so the value read inside it stays available to
            // this method.
            var macAddress = string.Empty;
            EncoderClientRequest messageData = null;
            var response = new RequestIdentifyResult();

            await _actionHelper.ExecuteAction(async () =>
            {
                // The JSON request string is deserialized into EncoderConfigureRequest with
                // ToObject.
                var request = configureEncoderRequest.ToObject<EncoderConfigureRequest>();
                try
                {
                    macAddress = DevicesManager.Instance.GetMACAddress();
                    Logger.Info("Configure Encoder".AddMacAddress(macAddress).AddTransactionId(request.TransactionID));

                    // No attached encoder: the response carries NoEncoderConnectedFault, and the
                    // early return skips the device call.
                    if (string.IsNullOrEmpty(macAddress))
                    {
                        response.ErrorType = typeof(NoEncoderConnectedFault);
                        response.ErrorMessage = typeof(NoEncoderConnectedFault).Name;
                        return;
                    }

                    response.EncoderMacAddress = macAddress;

                    // This comparison is exact and case-sensitive, so a request for 00aa11 is
                    // rejected when the encoder reports 00AA11, unlike GetEncoderConnectionState,
                    // which ignores case.
                    if (request.EncoderMacAddress != macAddress)
                    {
                        response.ErrorType = typeof(NotValidEncoderMacAddressFault);
                        response.ErrorMessage = typeof(NotValidEncoderMacAddressFault).Name;
                        Logger.Error("ConfigureEncoder failed to perform successfully".AddMacAddress(request.EncoderMacAddress).AddTransactionId(request.TransactionID));
                        return;
                    }

                    // The configuration payload is forwarded unchanged; the encoder MAC and
                    // transaction id come from the request.
                    messageData = new EncoderClientRequest
                    {
                        EncoderOperation = eEncoderRequestOperations.RequestSendConfiguration,
                        MACAddress = request.EncoderMacAddress,
                        TransactionID = request.TransactionID,
                        Payload = request.ConfigureEncoderPayload
                    };

                    // Only reached when an encoder is attached and its MAC matches the request.
                    DevicesManager.Instance.ConfigureEncoder(messageData);

                    response.IsSuccessful = true;

                    await Task.CompletedTask;
                }
                catch (Exception ex)
                {
                    Logger.Error("Configure Encoder failed to perform successfully".AddMacAddress(request.EncoderMacAddress).AddTransactionId(request.TransactionID), ex);
                    // Unlike the fault cases above, a thrown exception leaves ErrorType unset and
                    // puts only the message in the response.
                    response.ErrorMessage = ex.Message;
                    response.IsSuccessful = false;
                }
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// Gets the state of the encoder.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderMacAddress">The Mac address of the encoder</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void.
        /// </returns>
        public async Task GetEncoderConnectionState(Guid taskId, string encoderMacAddress, string notifyTo, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            var response = new GetEncoderStateResult();

            await _actionHelper.ExecuteAction(async () =>
            {
                try
                {
                    // Online only when an encoder is attached and its MAC matches the requested
                    // one ignoring case. For example, with encoder 00AA11 attached, 00aa11 gives
                    // Online and 00BB22 gives Offline.
                    response.EncoderConnectionState = DevicesManager.Instance.EncoderOnLine() && string.Equals(DevicesManager.Instance.GetMACAddress(), encoderMacAddress, StringComparison.OrdinalIgnoreCase)
                        ? eEncoderConnectionState.Online : eEncoderConnectionState.Offline;
                    // Success means the state was determined, not that the encoder is online.
                    response.IsSuccessful = true;
                    Logger.Info("Get EncoderConnection State".AddMacAddress(encoderMacAddress));
                }
                catch (Exception ex)
                {
                    var message = string.Format("{0} {1}", "GetEncoderState function failed.", ex.Message);
                    response.ErrorMessage = message;
                    Logger.Error(message.AddMacAddress(encoderMacAddress), ex);
                }

                await Task.CompletedTask;
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// Gets the mac address of encoder
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void
        /// </returns>
        public async Task GetMACAddress(Guid taskId, string notifyTo, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            var response = new RequestIdentifyResult();

            await _actionHelper.ExecuteAction(async () =>
            {
                try
                {
                    var macAddress = DevicesManager.Instance.GetMACAddress();

                    response.EncoderMacAddress = macAddress;
                    // Success equals having an address: with no encoder attached the response
                    // reports failure with an empty address and no error message.
                    response.IsSuccessful = !string.IsNullOrEmpty(macAddress);
                }
                catch (Exception ex)
                {
                    response.ErrorMessage = ex.Message;
                    response.IsSuccessful = false;
                    Logger.Error("Get MACAddress failed to perform successfully", ex);
                }

                await Task.CompletedTask;
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// Gets the encoding operation status.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderId">The encoder identifier</param>
        /// <returns>
        /// Void.
        /// </returns>
        public Task GetEncodingOperationStatus(Guid taskId, int encoderId)
        {
            // The method is not async, so the exception is thrown directly to the caller rather
            // than through the returned task.
            throw new NotSupportedException();
        }

        /// <summary>
        /// Requests the mifare card information.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderMacAddress">The Mac address of the encoder</param>
        /// <param name="transactionId">The transaction identifier</param>
        /// <param name="clientId">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void
        /// </returns>
        public async Task RequestMifareCardInfo(Guid taskId, string encoderMacAddress, uint transactionId, string clientId, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            EncoderClientRequest request = null;
            // Starts non-null so the catch blocks have an object to fill if DevicesManager throws
            // before returning.
            var response = new MifareMediaInfo();

            await _actionHelper.ExecuteAction(async () =>
            {
                // The numeric transaction id is sent to the device layer as its decimal string,
                // for example 42 becomes "42".
                request = new EncoderClientRequest
                {
                    EncoderOperation = eEncoderRequestOperations.RequestCardInfo,
                    MACAddress = encoderMacAddress,
                    TransactionID = transactionId.ToString(),
                };

                try
                {
                    Logger.Info("Request MifareCard Info".AddMacAddress(encoderMacAddress).AddTransactionId(transactionId.ToString()));
                    // The result from DevicesManager replaces the preset response object and may
                    // be null, which is only logged.
                    response = DevicesManager.Instance.ProcessDetectCardRequest(request);

                    if (response == null)
                    {
                        var error = "The response for RequestMifareCardInfo is null.".AddMacAddress(encoderMacAddress)
                                                                                     .AddTransactionId(transactionId.ToString());

                        Logger.Error(error);
                    }
                    else
                    {
                        response.IsSuccessful = true;
                    }
                }
                catch (EncoderOperationException ex)
                {
                    var message = "Request Mifare Card Info failed to perform successfully.".AddMacAddress(encoderMacAddress)
                                                                                            .AddTransactionId(transactionId.ToString());

                    // Encoder failures report the failure reason name as the error message, not
                    // the exception text.
                    ProcessEncoderOperationException(response, ex, message);
                }
                catch (Exception ex)
                {
                    // Needed because the assignment above may have replaced the response with
                    // null.
                    if (response != null)
                    {
                        response.ErrorMessage = ex.Message;
                        response.ErrorType = ex.GetType();
                    }

                    var message = "Request Mifare Card Info failed to perform successfully.".AddMacAddress(encoderMacAddress)
                                                                                             .AddTransactionId(transactionId.ToString());

                    Logger.Error(message, ex);
                }

                await Task.CompletedTask;
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, clientId, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// encode key as an asynchronous operation.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encodeKeyRequestString">The Encode Key request as string</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void.
        /// </returns>
        public async Task EncodeKey(Guid taskId, string encodeKeyRequestString, string notifyTo, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            EncoderClientRequest request = null;
            // Stays null until DevicesManager returns a result.
            EncodingKeycardResult response = null;

            await _actionHelper.ExecuteAction(async () =>
            {
                try
                {
                    // The JSON request string is deserialized into EncoderEncodeKeyRequest with
                    // ToObject.
                    var encodeKeyRequest = encodeKeyRequestString.ToObject<EncoderEncodeKeyRequest>();

                    Logger.Info("Encode Key".AddMacAddress(encodeKeyRequest.EncoderMacAddress).AddTransactionId(encodeKeyRequest.TransactionID));
                    // The card UID, payload and card size are copied from the request into the
                    // device request unchanged.
                    request = new EncoderClientRequest
                    {
                        EncoderOperation = eEncoderRequestOperations.RequestEncodeKey,
                        MACAddress = encodeKeyRequest.EncoderMacAddress,
                        TransactionID = encodeKeyRequest.TransactionID,
                        CardUID = encodeKeyRequest.KeyUID,
                        Payload = encodeKeyRequest.KeyPayload,
                        CardSize = encodeKeyRequest.CardSize
                    };

                    // The result from DevicesManager becomes the response; a null result is
                    // logged.
                    response = DevicesManager.Instance.ProcessEncodeKeyRequest(request);

                    if (response == null)
                    {
                        var error = "The response for EncodeKey is null ."
                            .AddMacAddress(encodeKeyRequest.EncoderMacAddress)
                            .AddTransactionId(request.TransactionID);

                        Logger.Error(error);
                    }
                    else
                    {
                        response.IsSuccessful = true;
                    }

                    await Task.CompletedTask;
                }
                catch (EncoderOperationException ex)
                {
                    // An encoder failure can occur before any result exists, so one is created
                    // here to carry the failure reason back to the server.
                    if (response == null)
                    {
                        response = new EncodingKeycardResult();
                    }

                    ProcessEncoderOperationException(response, ex, "EncodeKey failed to perform successfully successfully");
                }
                catch (Exception ex)
                {
                    // For other exceptions, details are written only when a result object already
                    // exists.
                    if (response != null)
                    {
                        response.ErrorMessage = ex.Message;
                        response.ErrorType = ex.GetType();
                    }

                    Logger.Error("EncodeKey failed to perform successfully successfully", ex);
                }
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// Sends the request identify.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderMacAddress">The Mac Address of the encoder</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void.
        /// </returns>
        public async Task SendRequestIdentify(Guid taskId, string encoderMacAddress, string notifyTo, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            EncoderClientRequest request = null;
            var response = new RequestIdentifyResult();

            await _actionHelper.ExecuteAction(async () =>
            {
                try
                {
                    Logger.Info("Send Request Identify".AddMacAddress(encoderMacAddress));
                    request = new EncoderClientRequest
                    {
                        EncoderOperation = eEncoderRequestOperations.RequestIdentify,
                        MACAddress = encoderMacAddress,
                    };

                    // The identify request goes to the MAC given by the server, without checking
                    // it against the attached encoder.
                    DevicesManager.Instance.ProcessSendIdentifyRequest(request);

                    response.IsSuccessful = true;
                }
                catch (Exception ex)
                {
                    Logger.Error("Send Identify request failed to perform successfully".AddMacAddress(encoderMacAddress), ex);
                    response.ErrorMessage = ex.Message;
                    response.ErrorType = ex.GetType();
                }

                await Task.CompletedTask;
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// read mifare express as an asynchronous operation.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderMacAddress">The Mac Address of the encoder</param>
        /// <param name="transactionId">The transaction identifier</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void.
        /// </returns>
        public async Task ReadMifareExpress(Guid taskId, string encoderMacAddress, uint transactionId, string notifyTo, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            // Starts non-null so the catch blocks always have an object to write into.
            var response = new ReadMifareCardResult();

            await _actionHelper.ExecuteAction(async () =>
            {
                EncoderClientRequest request = null;

                try
                {
                    Logger.Info(string.Format("[id: {0}]Reading Card", taskId).AddMacAddress(encoderMacAddress).AddTransactionId(transactionId.ToString()));
                    request = new EncoderClientRequest
                    {
                        EncoderOperation = eEncoderRequestOperations.RequestReadMifareExpress,
                        MACAddress = encoderMacAddress,
                        TransactionID = transactionId.ToString(),
                    };

                    // The result from DevicesManager replaces the preset response object.
                    response = DevicesManager.Instance.ProcessReadKeyRequest(request);

                    // A null result is replaced with a fresh result holding the error text, so the
                    // server gets an explanation instead of nothing.
                    if (response == null)
                    {
                        var error = "The response for Read Mifare Express is null.";
                        response = new ReadMifareCardResult
                        {
                            ErrorMessage = error,
                        };

                        Logger.Error(error.AddMacAddress(encoderMacAddress).AddTransactionId(transactionId.ToString()));
                    }
                    else
                    {
                        response.IsSuccessful = true;
                    }

                    await Task.CompletedTask;
                }
                catch (EncoderOperationException ex)
                {
                    var msg = "Reading Card request failed to perform successfully".AddMacAddress(encoderMacAddress).AddTransactionId(transactionId.ToString());
                    // Encoder failures report the failure reason name as the error message.
                    ProcessEncoderOperationException(response, ex, msg);
                }
                catch (Exception ex)
                {
                    Logger.Error("Reading Card request failed to perform successfully"
                                    .AddMacAddress(encoderMacAddress)
                                    .AddTransactionId(transactionId.ToString()), ex);

                    response.ErrorType = ex.GetType();
                    response.ErrorMessage = ex.Message;
                }
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// set Is Encoder Registered In System as an asynchronous operation.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderMacAddress">The Mac Address of the encoder</param>
        /// <param name="encoderRegistered">True if encoder is registered else false</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void.
        /// </returns>
        public Task SetIsEncoderRegisteredInSystem(Guid taskId, string encoderMacAddress, bool encoderRegistered, string notifyTo, string processId)
        {
            // Not supported by this client; because the method is not async, the exception is
            // thrown directly rather than through the returned task.
            throw new NotSupportedException();
        }

        /// <summary>
        /// Erase key as an asynchronous operation.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderMacAddress">The Mac Address of the encoder</param>
        /// <param name="transactionId">The transaction identifier</param>
        /// <param name="cardId">The card identifier</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void.
        /// </returns>
        public async Task EraseKey(Guid taskId, string encoderMacAddress, uint transactionId, byte[] cardId, string notifyTo, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            // The transaction id is preset so an early failure still reports which transaction
            // failed.
            var response = new EncoderEraseKeyResult
            {
                TransactionId = transactionId.ToString()
            };

            await _actionHelper.ExecuteAction(async () =>
            {
                EncoderClientRequest request;
                try
                {
                    Logger.Info(string.Format("[id: {0}] {1}", taskId, "Erase Key")
                                           .AddMacAddress(encoderMacAddress)
                                           .AddTransactionId(transactionId.ToString()));

                    request = new EncoderClientRequest
                    {
                        EncoderOperation = eEncoderRequestOperations.RequestEraseKey,
                        MACAddress = encoderMacAddress,
                        TransactionID = transactionId.ToString(),
                        CardUID = cardId,
                    };

                    // The result from DevicesManager replaces the preset object, so its
                    // transaction id and success flag come from the device layer.
                    response = DevicesManager.Instance.ProcessEraseKey(request);

                    await Task.CompletedTask;
                }
                catch (Exception ex)
                {
                    // The catch writes to whichever object response holds at that point.
                    Logger.Error("Erase Key request failed to perform successfully".AddMacAddress(encoderMacAddress).AddTransactionId(transactionId.ToString()), ex);
                    response.ErrorType = ex.GetType();
                    response.ErrorMessage = ex.Message;
                    response.IsSuccessful = false;
                }
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// Detect card removal as an asynchronous operation. Blocking call.
        /// </summary>
        /// <param name="taskId">The task id</param>
        /// <param name="encoderMacAddress">The Mac Address of the encoder</param>
        /// <param name="transactionId">The transaction identifier</param>
        /// <param name="notifyTo">The value for notification group</param>
        /// <param name="processId">The id for the process</param>
        /// <returns>
        /// Void.
        /// </returns>
        public async Task DetectCardRemoval(Guid taskId, string encoderMacAddress, uint transactionId, string notifyTo, string processId)
        {
            await SendAck(taskId).ConfigureAwait(false);

            // The transaction id is preset here and kept, since this response object is never
            // replaced.
            var response = new EncoderDetectCardRemovalResult
            {
                TransactionId = transactionId.ToString()
            };

            await _actionHelper.ExecuteAction(async () =>
            {
                try
                {
                    Logger.Info(string.Format("[id: {0}] {1}", taskId, "Detect Card Removal")
                                                    .AddMacAddress(encoderMacAddress)
                                                    .AddTransactionId(transactionId.ToString()));

                    // No EncoderOperation is set, so the request carries that enum's default
                    // value.
                    EncoderClientRequest request = new EncoderClientRequest
                    {
                        MACAddress = encoderMacAddress,
                        TransactionID = transactionId.ToString(),
                    };

                    // The boolean returned by ProcessCardRemovalWait becomes the success flag of
                    // the response.
                    response.IsSuccessful = DevicesManager.Instance.ProcessCardRemovalWait(request);
                    await Task.CompletedTask;
                }
                catch (Exception ex)
                {
                    Logger.Error("Detect Card Removal request failed to perform successfully".AddMacAddress(encoderMacAddress).AddTransactionId(transactionId.ToString()), ex);
                    response.ErrorType = ex.GetType();
                    response.ErrorMessage = ex.Message;
                    response.IsSuccessful = false;
                }
            },
            async () =>
            {
                await _helper.SendResponse(_proxyExecuteAction, response, notifyTo, processId).ConfigureAwait(false);
            });
        }

        /// <summary>
        /// Reconnects the encoder.
        /// </summary>
        /// <returns>Void</returns>
        public async Task ReconnectEncoder()
        {
            // Invoked from the hub with no acknowledgement or response; failures are only logged.
            try
            {
                var macAddress = DevicesManager.Instance.GetMACAddress();
                Logger.Info("Reconnect Encoder request".AddMacAddress(macAddress));
                // Re-registers the attached encoder's group with the hub; an empty MAC registers
                // nothing.
                await RegisterMacAddress(macAddress).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                // The MAC is read again for the log because the local variable is out of scope in
                // the catch.
                Logger.Error("Reconnect to Encoder failed to perform successfully".AddMacAddress(DevicesManager.Instance.GetMACAddress()), ex);
            }
        }

        #region [Private Methods]

        /// <summary>
        /// Joins the hub group for this encoder by invoking RegisterMacAddress on the hub with the
        /// group name. An empty or null MAC is skipped without a hub call.
        /// </summary>
        private async Task RegisterMacAddress(string macAddress)
        {
            try
            {
                if (!string.IsNullOrEmpty(macAddress))
                {
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Register Mac Address".AddMacAddress(macAddress));
                    }

                    await _proxyExecuteAction("RegisterMacAddress", GetGroupName(macAddress)).ConfigureAwait(false);
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Register Mac Address failed to perform successfully".AddMacAddress(macAddress), ex);
            }
        }

        /// <summary>
        /// Unlike the overload taking a MAC, this one never calls the hub: it marks the attached
        /// encoder online locally, and does nothing when no MAC is reported.
        /// </summary>
        private async Task RegisterMacAddress()
        {
            try
            {
                var macAddress = DevicesManager.Instance.GetMACAddress();

                if (!string.IsNullOrEmpty(macAddress))
                {
                    DevicesManager.Instance.SetConnectedEncoderOnline();
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Register Mac Address".AddMacAddress(macAddress));
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Register MacAddress failed to perform successfully".AddMacAddress(DevicesManager.Instance.GetMACAddress()), ex);
            }

            // Awaits an already completed task, so the method finishes synchronously.
            await Task.FromResult(true);
        }

        /// <summary>
        /// Used by the transport error handler, where it runs through RunSync, and by the
        /// Disconnected branch; the reason string is passed on to DevicesManager.
        /// </summary>
        private async Task SetEncoderStateOff(string reason)
        {
            try
            {
                DevicesManager.Instance.SetConnectedEncoderOffline(reason);

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("SetEncoderStateOff".AddMacAddress(DevicesManager.Instance.GetMACAddress()));
                }
            }
            catch (Exception ex)
            {
                Logger.Error("SetEncoderStateOff failed to perform successfully".AddMacAddress(DevicesManager.Instance.GetMACAddress()), ex);
            }

            // Awaits an already completed task, so the method finishes synchronously.
            await Task.FromResult(true);
        }

        /// <summary>
        /// Sends OnEncoderAck with the task id. Failures are logged, including the
        /// NullReferenceException raised if RunAsync has not yet assigned _proxyExecuteAction, so
        /// an operation continues even when its acknowledgement was not sent.
        /// </summary>
        private async Task SendAck(Guid taskId)
        {
            try
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug(string.Format("Sendack for task {0}", taskId).AddMacAddress(DevicesManager.Instance.GetMACAddress()));
                }
                await _proxyExecuteAction("OnEncoderAck", taskId).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Prefixes the MAC with the name of the Usb connection type, for example AB12 becomes
        /// UsbAB12; used for both the connection header and hub registration.
        /// </summary>
        private string GetGroupName(string mac)
        {
            return eEncoderConnectionType.Usb.ToString() + mac;
        }

        /// <summary>
        /// On a reconnect it sends an identify request to the attached encoder through
        /// DevicesManager; nothing is sent when no MAC is reported.
        /// </summary>
        private void SetDeviceTime()
        {
            var macAddress = DevicesManager.Instance.GetMACAddress();
            if (!string.IsNullOrEmpty(macAddress))
            {
                var request = new EncoderClientRequest
                {
                    EncoderOperation = eEncoderRequestOperations.RequestIdentify,
                    MACAddress = macAddress,
                };

                DevicesManager.Instance.ProcessSendIdentifyRequest(request);
            }
        }

        /// <summary>
        /// Returns the name of the encoder failure reason, or an empty string when the exception is
        /// not an EncoderOperationException.
        /// </summary>
        private static string GetEncoderFailureReason(Exception ex)
        {
            EncoderOperationException exception = ex as EncoderOperationException;

            if (exception == null)
            {
                return string.Empty;
            }

            return exception.EncoderFailureReason.ToString();
        }

        /// <summary>
        /// Marks the response as failed, with the failure reason name as the error message; the
        /// message argument is only written to the log. A null exception leaves the response
        /// unchanged.
        /// </summary>
        private static void ProcessEncoderOperationException(SignalRClientResultBase response, EncoderOperationException ex, string message)
        {
            if (ex == null)
            {
                return;
            }

            response.IsSuccessful = false;
            response.ErrorMessage = GetEncoderFailureReason(ex);
            response.ErrorType = ex.GetType();
            Logger.Error(message, ex);
        }

        #endregion
    }
}
