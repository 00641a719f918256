// Stand-in (stubs/Symelor.Stubs.EncoderHub): a plain stand-in for the lodging server's SignalR 2 hub "EncoderHub".
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Symelor.Stubs.EncoderHub
{
    /// <summary>
    /// A plain stand-in for the lodging server's SignalR 2 hub "EncoderHub": just enough of the
    /// SignalR 2 wire protocol (negotiate, connect over server-sent events or long polling, start,
    /// send, poll, abort, ping) on a loopback port for the encoder client service to connect, take
    /// orders and answer. Orders are pushed with Push (or the order helpers); what the clients
    /// invoke on the hub (OnEncoderAck, OnClientResponse, RegisterMacAddress) is logged and kept in
    /// Calls.
    /// </summary>
    public sealed class EncoderHubServer : IDisposable
    {
        public const string HubName = "EncoderHub";

        private readonly HttpListener _listener = new HttpListener();
        private readonly ConcurrentDictionary<string, HubClient> _clients = new ConcurrentDictionary<string, HubClient>();
        private readonly List<HubCall> _calls = new List<HubCall>();
        private readonly object _callsLock = new object();
        private readonly TextWriter _log;
        private readonly CancellationTokenSource _stop = new CancellationTokenSource();
        private long _messageId;

        public EncoderHubServer(int port, TextWriter log = null)
        {
            Port = port;
            _log = log;
            BaseUrl = "http://127.0.0.1:" + port + "/";
            _listener.Prefixes.Add(BaseUrl);
        }

        public int Port { get; }

        /// <summary>The URL the client's HubConnection is given (SignalrUrl).</summary>
        public string BaseUrl { get; }

        /// <summary>Clients whose transport is open.</summary>
        public IReadOnlyList<HubClient> Clients => _clients.Values.Where(c => !c.Closed).ToList();

        /// <summary>Every hub method a client invoked, oldest first.</summary>
        public IReadOnlyList<HubCall> Calls
        {
            get
            {
                lock (_callsLock)
                {
                    return _calls.ToList();
                }
            }
        }

        public event Action<HubCall> CallReceived;

        public void Start()
        {
            _listener.Start();
            Task.Run(() => AcceptLoop());
            Write("listening on " + BaseUrl + "signalr (hub " + HubName + ")");
        }

        public void Dispose()
        {
            _stop.Cancel();
            foreach (var client in _clients.Values)
            {
                client.Close();
            }

            try
            {
                _listener.Close();
            }
            catch (Exception)
            {
            }
        }

        #region Orders

        /// <summary>Invokes a client method of the hub on every connected client.</summary>
        public int Push(string method, params object[] args)
        {
            var id = "d-" + Interlocked.Increment(ref _messageId);
            var message = new JObject
            {
                ["C"] = id,
                ["M"] = new JArray(new JObject
                {
                    ["H"] = HubName,
                    ["M"] = method,
                    ["A"] = JArray.FromObject(args ?? new object[0])
                })
            }.ToString(Formatting.None);

            var sent = 0;
            foreach (var client in Clients)
            {
                if (client.Send(message))
                {
                    sent++;
                }
            }

            Write("-> " + method + "(" + string.Join(", ", (args ?? new object[0]).Select(Show)) + ") to " + sent + " client(s)");
            return sent;
        }

        public Guid EncodeKey(string encodeKeyRequestJson, string notifyTo, string processId) => Order("EncodeKey", t => new object[] { t, encodeKeyRequestJson, notifyTo, processId });
        public Guid ReadMifareExpress(string mac, uint transactionId, string notifyTo, string processId) => Order("ReadMifareExpress", t => new object[] { t, mac, transactionId, notifyTo, processId });
        public Guid RequestMifareCardInfo(string mac, uint transactionId, string clientId, string processId) => Order("RequestMifareCardInfo", t => new object[] { t, mac, transactionId, clientId, processId });
        public Guid SendRequestIdentify(string mac, string notifyTo, string processId) => Order("SendRequestIdentify", t => new object[] { t, mac, notifyTo, processId });
        public Guid ConfigureEncoder(string configureEncoderRequestJson, string notifyTo, string processId) => Order("ConfigureEncoder", t => new object[] { t, configureEncoderRequestJson, notifyTo, processId });
        public Guid GetEncoderConnectionState(string mac, string notifyTo, string processId) => Order("GetEncoderConnectionState", t => new object[] { t, mac, notifyTo, processId });
        public Guid CancelOperations(string mac, string notifyTo, string processId) => Order("CancelOperations", t => new object[] { t, mac, notifyTo, processId });
        public Guid EraseKey(string mac, uint transactionId, byte[] cardId, string notifyTo, string processId) => Order("EraseKey", t => new object[] { t, mac, transactionId, cardId, notifyTo, processId });
        public Guid DetectCardRemoval(string mac, uint transactionId, string notifyTo, string processId) => Order("DetectCardRemoval", t => new object[] { t, mac, transactionId, notifyTo, processId });
        public void ReconnectEncoder() => Push("ReconnectEncoder");

        private Guid Order(string method, Func<Guid, object[]> args)
        {
            var taskId = Guid.NewGuid();
            Push(method, args(taskId));
            return taskId;
        }

        #endregion

        #region Waiting for what comes back

        public HubCall WaitForCall(Func<HubCall, bool> match, TimeSpan timeout)
        {
            var deadline = DateTime.UtcNow + timeout;
            while (true)
            {
                var call = Calls.FirstOrDefault(match);
                if (call != null || DateTime.UtcNow > deadline)
                {
                    return call;
                }

                Thread.Sleep(25);
            }
        }

        public bool WaitForClient(TimeSpan timeout)
        {
            var deadline = DateTime.UtcNow + timeout;
            while (DateTime.UtcNow < deadline)
            {
                if (Clients.Any(c => c.Started))
                {
                    return true;
                }

                Thread.Sleep(25);
            }

            return false;
        }

        /// <summary>The OnEncoderAck call for a task, or null when none came in time.</summary>
        public HubCall WaitForAck(Guid taskId, TimeSpan timeout)
        {
            return WaitForCall(c => c.Method == "OnEncoderAck" && c.Args.Count > 0 && (string)c.Args[0] == taskId.ToString(), timeout);
        }

        /// <summary>The OnClientResponse call for a process id, or null when none came in time.</summary>
        public HubCall WaitForResponse(string processId, TimeSpan timeout)
        {
            return WaitForCall(c => c.Method == "OnClientResponse" && c.Response != null && (string)c.Response["ProcessContext"] == processId, timeout);
        }

        #endregion

        #region HTTP

        private void AcceptLoop()
        {
            while (!_stop.IsCancellationRequested)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    if (_stop.IsCancellationRequested)
                    {
                        return;
                    }

                    continue;
                }

                Task.Run(() => Handle(context));
            }
        }

        private void Handle(HttpListenerContext context)
        {
            try
            {
                var path = context.Request.Url.AbsolutePath.TrimEnd('/');
                var verb = path.Substring(path.LastIndexOf('/') + 1).ToLowerInvariant();
                var query = context.Request.QueryString;
                switch (verb)
                {
                    case "negotiate":
                        Negotiate(context);
                        break;
                    case "connect":
                    case "reconnect":
                        Connect(context, verb == "reconnect");
                        break;
                    case "start":
                        WithClient(context, client =>
                        {
                            client.Started = true;
                            Write("client " + client.ConnectionId + " started over " + client.Transport);
                            Json(context, new JObject { ["Response"] = "started" });
                        });
                        break;
                    case "send":
                        WithClient(context, client => Receive(context, client));
                        break;
                    case "poll":
                        WithClient(context, client => Poll(context, client));
                        break;
                    case "abort":
                        WithClient(context, client =>
                        {
                            Write("client " + client.ConnectionId + " aborted");
                            client.Close();
                            Json(context, new JObject());
                        });
                        break;
                    case "token":
                        Token(context);
                        break;
                    case "ping":
                        Json(context, new JObject { ["Response"] = "pong" });
                        break;
                    default:
                        context.Response.StatusCode = 404;
                        context.Response.Close();
                        break;
                }
            }
            catch (Exception ex)
            {
                Write("request failed: " + ex.Message);
                try
                {
                    context.Response.StatusCode = 500;
                    context.Response.Close();
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// The lodging server's token endpoint ({WebAPIUrl}token), as a plain stand-in for its
        /// sign-in: every client-credentials request gets a bearer token valid for an hour.
        /// </summary>
        private void Token(HttpListenerContext context)
        {
            string body;
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
            {
                body = reader.ReadToEnd();
            }

            var form = HttpUtility.ParseQueryString(body);
            if (context.Request.HttpMethod != "POST" || form["grant_type"] != "client_credentials" || string.IsNullOrEmpty(form["client_Id"]))
            {
                context.Response.StatusCode = 400;
                context.Response.Close();
                return;
            }

            var issued = DateTime.UtcNow;
            var token = "standin-" + Guid.NewGuid().ToString("N");
            Write("token issued to " + form["client_Id"]);
            Json(context, new JObject
            {
                ["access_token"] = token,
                ["token_type"] = "bearer",
                ["expires_in"] = 3600,
                [".issued"] = issued.ToString("o"),
                [".expires"] = issued.AddHours(1).ToString("o")
            });
        }

        private void Negotiate(HttpListenerContext context)
        {
            var client = new HubClient(Guid.NewGuid().ToString(), Convert.ToBase64String(Guid.NewGuid().ToByteArray()));
            foreach (string name in context.Request.Headers)
            {
                client.Headers[name] = context.Request.Headers[name];
            }

            _clients[client.ConnectionToken] = client;
            var protocol = context.Request.QueryString["clientProtocol"] ?? "2.1";
            Write("negotiate from " + Describe(client));
            Json(context, new JObject
            {
                ["Url"] = "/signalr",
                ["ConnectionToken"] = client.ConnectionToken,
                ["ConnectionId"] = client.ConnectionId,
                ["KeepAliveTimeout"] = 20.0,
                ["DisconnectTimeout"] = 30.0,
                ["ConnectionTimeout"] = 110.0,
                ["TryWebSockets"] = false,
                ["ProtocolVersion"] = protocol,
                ["TransportConnectTimeout"] = 5.0,
                ["LongPollDelay"] = 0.0
            });
        }

        private void Connect(HttpListenerContext context, bool reconnect)
        {
            WithClient(context, client =>
            {
                var transport = context.Request.QueryString["transport"] ?? string.Empty;
                client.Transport = transport;
                var init = new JObject { ["C"] = "d-" + Interlocked.Read(ref _messageId), ["M"] = new JArray() };
                if (!reconnect)
                {
                    init["S"] = 1;
                }

                if (transport == "serverSentEvents")
                {
                    var response = context.Response;
                    response.ContentType = "text/event-stream";
                    response.SendChunked = true;
                    response.Headers["Cache-Control"] = "no-cache";
                    var stream = response.OutputStream;
                    client.AttachStream(stream, response);
                    client.WriteRaw("data: initialized\n\n");
                    client.WriteRaw("data: " + init.ToString(Formatting.None) + "\n\n");
                    Write("client " + client.ConnectionId + (reconnect ? " reconnected" : " connected") + " (server-sent events)");

                    // Keep the stream open, with a keep-alive now and then, until the client goes.
                    while (!client.Closed && !_stop.IsCancellationRequested)
                    {
                        if (client.WaitClosed(TimeSpan.FromSeconds(8)))
                        {
                            break;
                        }

                        client.WriteRaw("data: {}\n\n");
                    }

                    client.DetachStream();
                    try
                    {
                        response.Close();
                    }
                    catch (Exception)
                    {
                    }
                }
                else if (transport == "longPolling")
                {
                    Write("client " + client.ConnectionId + (reconnect ? " reconnected" : " connected") + " (long polling)");
                    if (reconnect)
                    {
                        Poll(context, client);
                    }
                    else
                    {
                        Json(context, init);
                    }
                }
                else
                {
                    context.Response.StatusCode = 400;
                    context.Response.Close();
                }
            });
        }

        private void Poll(HttpListenerContext context, HubClient client)
        {
            var messages = client.TakeQueued(TimeSpan.FromSeconds(10));
            var merged = new JArray();
            foreach (var message in messages)
            {
                foreach (var item in (JArray)JObject.Parse(message)["M"])
                {
                    merged.Add(item);
                }
            }

            Json(context, new JObject { ["C"] = "d-" + Interlocked.Read(ref _messageId), ["M"] = merged });
        }

        private void Receive(HttpListenerContext context, HubClient client)
        {
            string body;
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
            {
                body = reader.ReadToEnd();
            }

            var data = HttpUtility.ParseQueryString(body)["data"];
            var invocation = JObject.Parse(data);
            var call = new HubCall(client.ConnectionId, (string)invocation["H"], (string)invocation["M"], (JArray)invocation["A"] ?? new JArray());
            lock (_callsLock)
            {
                _calls.Add(call);
            }

            Write("<- " + call);
            CallReceived?.Invoke(call);
            Json(context, new JObject { ["I"] = invocation["I"] });
        }

        private void WithClient(HttpListenerContext context, Action<HubClient> action)
        {
            var token = context.Request.QueryString["connectionToken"];
            HubClient client;
            if (token == null || !_clients.TryGetValue(token, out client))
            {
                context.Response.StatusCode = 403;
                context.Response.Close();
                return;
            }

            action(client);
        }

        private static void Json(HttpListenerContext context, JObject body)
        {
            var bytes = Encoding.UTF8.GetBytes(body.ToString(Formatting.None));
            context.Response.ContentType = "application/json; charset=UTF-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        #endregion

        private static string Describe(HubClient client)
        {
            var shown = new[] { "MacAddress", "renrara-API-Version", "Authorization" }
                .Where(h => client.Headers.ContainsKey(h))
                .Select(h => h + "=" + client.Headers[h]);
            return "client " + client.ConnectionId + " [" + string.Join(", ", shown) + "]";
        }

        private static string Show(object value)
        {
            if (value is byte[] bytes)
            {
                return BitConverter.ToString(bytes).Replace("-", string.Empty);
            }

            return value is string s ? "\"" + (s.Length > 80 ? s.Substring(0, 77) + "..." : s) + "\"" : Convert.ToString(value);
        }

        private void Write(string line)
        {
            var log = _log;
            if (log != null)
            {
                lock (log)
                {
                    log.WriteLine("[hub] " + line);
                    log.Flush();
                }
            }
        }
    }

    /// <summary>One connected client of the stand-in hub.</summary>
    public sealed class HubClient
    {
        private readonly object _lock = new object();
        private readonly ManualResetEventSlim _closed = new ManualResetEventSlim(false);
        private readonly BlockingCollection<string> _queue = new BlockingCollection<string>();
        private Stream _stream;
        private HttpListenerResponse _response;

        internal HubClient(string connectionId, string connectionToken)
        {
            ConnectionId = connectionId;
            ConnectionToken = connectionToken;
        }

        public string ConnectionId { get; }
        public string ConnectionToken { get; }
        public string Transport { get; internal set; }
        public bool Started { get; internal set; }
        public bool Closed => _closed.IsSet;

        /// <summary>The HTTP headers the client sent with its negotiate request.</summary>
        public IDictionary<string, string> Headers { get; } = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        internal void AttachStream(Stream stream, HttpListenerResponse response)
        {
            lock (_lock)
            {
                _stream = stream;
                _response = response;
            }
        }

        internal void DetachStream()
        {
            lock (_lock)
            {
                _stream = null;
                _response = null;
            }
        }

        internal bool Send(string message)
        {
            if (Closed)
            {
                return false;
            }

            lock (_lock)
            {
                if (_stream != null)
                {
                    return WriteRaw("data: " + message + "\n\n");
                }
            }

            _queue.Add(message);
            return true;
        }

        internal bool WriteRaw(string text)
        {
            lock (_lock)
            {
                if (_stream == null)
                {
                    return false;
                }

                try
                {
                    var bytes = Encoding.UTF8.GetBytes(text);
                    _stream.Write(bytes, 0, bytes.Length);
                    _stream.Flush();
                    return true;
                }
                catch (Exception)
                {
                    Close();
                    return false;
                }
            }
        }

        internal IList<string> TakeQueued(TimeSpan wait)
        {
            var taken = new List<string>();
            string first;
            if (_queue.TryTake(out first, wait))
            {
                taken.Add(first);
                string next;
                while (_queue.TryTake(out next))
                {
                    taken.Add(next);
                }
            }

            return taken;
        }

        internal bool WaitClosed(TimeSpan wait) => _closed.Wait(wait);

        internal void Close()
        {
            _closed.Set();
        }
    }

    /// <summary>A hub method a client invoked.</summary>
    public sealed class HubCall
    {
        internal HubCall(string connectionId, string hub, string method, JArray args)
        {
            ConnectionId = connectionId;
            Hub = hub;
            Method = method;
            Args = args;
            At = DateTime.Now;
        }

        public string ConnectionId { get; }
        public string Hub { get; }
        public string Method { get; }
        public JArray Args { get; }
        public DateTime At { get; }

        /// <summary>For OnClientResponse: the SignalrHubResponse envelope.</summary>
        public JObject Response => Method == "OnClientResponse" && Args.Count > 0 ? Args[0] as JObject : null;

        /// <summary>For OnClientResponse: the result inside the envelope.</summary>
        public JObject Result
        {
            get
            {
                var message = (string)Response?["Message"];
                return message == null ? null : JObject.Parse(message);
            }
        }

        public override string ToString()
        {
            if (Response != null)
            {
                return string.Format("OnClientResponse {0} notifyTo={1} process={2}: {3}",
                    Response["MessageType"], Response["NotifyTo"], Response["ProcessContext"], Response["Message"]);
            }

            return Method + "(" + string.Join(", ", Args.Select(a => a.ToString(Formatting.None))) + ")";
        }
    }
}
