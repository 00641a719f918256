using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Symelor.Lodging.Common.Encoding;
using Symelor.Lodging.Common.Logging;
using Symelor.Lodging.Common.SignalR;
using Symelor.Lodging.Common.SignalR.Helpers;
using Symelor.Serialization.Helper;
using Xunit;

namespace Symelor.Devices.Tests
{
    /// <summary>Symelor.Lodging.Common.SignalR: the hub response envelope, the token request and the action helper.</summary>
    public class SignalRHelperTests
    {
        private static readonly ILogger Logger = LogManager.GetLogger<SignalRHelperTests>();

        [Fact]
        public async Task SendResponseWrapsTheResultInTheEnvelope()
        {
            var helper = new SignalRClientHelper(Logger, "http://127.0.0.1:1/api");
            string method = null;
            object data = null;
            Func<string, object, Task> proxy = (m, d) =>
            {
                method = m;
                data = d;
                return Task.CompletedTask;
            };

            var result = new EncodingKeycardResult { TransactionID = "12", EncodingStatus = true, IsSuccessful = true };
            await helper.SendResponse(proxy, result, "desk-1", "process-9");

            Assert.Equal("OnClientResponse", method);
            var envelope = Assert.IsType<SignalrHubResponse>(data);
            Assert.Equal("EncodingKeycardResult", envelope.MessageType);
            Assert.Equal("desk-1", envelope.NotifyTo);
            Assert.Equal("process-9", envelope.ProcessContext);
            var back = HelperJson.ToObject<EncodingKeycardResult>(envelope.Message);
            Assert.Equal("12", back.TransactionID);
            Assert.True(back.EncodingStatus);
        }

        [Fact]
        public async Task AFailingHubInvokerIsLoggedNotThrown()
        {
            var helper = new SignalRClientHelper(Logger, "http://127.0.0.1:1/");
            await helper.SendResponse((m, d) => throw new InvalidOperationException("hub gone"), new GetEncoderStateResult(), "x", "y");
        }

        [Fact]
        public async Task GetTokenPostsTheClientCredentialsAndReadsTheToken()
        {
            using (var server = new OneShotHttpServer(200, "{\"access_token\":\"abc\",\"token_type\":\"bearer\",\"expires_in\":3600,\".expires\":\"" + DateTime.UtcNow.AddHours(1).ToString("o") + "\"}"))
            {
                var helper = new SignalRClientHelper(Logger, server.BaseUrl + "auth");
                var token = await helper.GetToken("encoder-audience", "s&cret=1");

                Assert.Equal("abc", token.AccessToken);
                Assert.Equal("bearer", token.TokenType);
                Assert.Equal(3600, token.ExpiresIn);
                Assert.True(token.IsTokenValid);
                Assert.Equal("POST", server.Method);
                Assert.Equal("/auth/token", server.Path);
                Assert.Equal("grant_type=client_credentials&client_Id=encoder-audience&client_secret=s%26cret%3D1", server.Body);
            }
        }

        [Fact]
        public async Task GetTokenTurnsEveryFailureIntoHttpRequestException()
        {
            var helper = new SignalRClientHelper(Logger, "http://127.0.0.1:1/");
            await Assert.ThrowsAsync<HttpRequestException>(() => helper.GetToken(null, "secret"));
            await Assert.ThrowsAsync<HttpRequestException>(() => helper.GetToken("id", ""));

            using (var server = new OneShotHttpServer(401, "{}"))
            {
                var refused = new SignalRClientHelper(Logger, server.BaseUrl);
                var ex = await Assert.ThrowsAsync<HttpRequestException>(() => refused.GetToken("id", "secret"));
                Assert.Contains("Unauthorized", ex.Message);
            }
        }

        [Fact]
        public async Task OverlappingPostsEachCarryTheirOwnToken()
        {
            using (var server = new OneShotHttpServer(200, "{}", 2))
            {
                var helper = new SignalRClientHelper(Logger, server.BaseUrl);
                var held = new HeldRequest();
                // The first post is held while its body is written; the second runs meanwhile.
                var first = Task.Run(() => helper.PostAsync(held, "first", "token-a"));
                Assert.True(held.Entered.Wait(5000));
                await helper.PostAsync(new HubClientInformation(), "second", "token-b");
                held.Release.Set();
                await first;

                Assert.Equal("Bearer token-a", server.Authorizations["/first"]);
                Assert.Equal("Bearer token-b", server.Authorizations["/second"]);
            }
        }

        [Fact]
        public void ATokenCloseToItsExpiryIsNoLongerValid()
        {
            Assert.False(new TokenReponse { Expires = DateTime.UtcNow.AddSeconds(30) }.IsTokenValid);
            Assert.True(new TokenReponse { Expires = DateTime.UtcNow.AddMinutes(5) }.IsTokenValid);
        }

        [Fact]
        public async Task TheActionHelperRunsTheCallbackEvenWhenTheActionFails()
        {
            var helper = new SignalRActionHelper(Logger);
            var callbackRan = false;
            await helper.ExecuteAction(() => throw new InvalidOperationException("boom"), () =>
            {
                callbackRan = true;
                return Task.CompletedTask;
            });
            Assert.True(callbackRan);

            // A failing callback is logged too, and a missing one is skipped.
            await helper.ExecuteAction(() => Task.CompletedTask, () => throw new InvalidOperationException("late"));
            await helper.ExecuteAction(() => Task.CompletedTask, null);
        }

        /// <summary>A request whose body is written only once the test releases it.</summary>
        private sealed class HeldRequest
        {
            public readonly ManualResetEventSlim Entered = new ManualResetEventSlim();
            public readonly ManualResetEventSlim Release = new ManualResetEventSlim();

            public string Name
            {
                get
                {
                    Entered.Set();
                    Release.Wait(5000);
                    return "held";
                }
            }
        }

        /// <summary>
        /// Answers one HTTP request (or the number given) on a loopback port and records it: the last
        /// one's method, path and body, and each path's Authorization header.
        /// </summary>
        private sealed class OneShotHttpServer : IDisposable
        {
            private readonly HttpListener _listener = new HttpListener();
            private readonly Task _serving;

            public OneShotHttpServer(int status, string json, int requests = 1)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                var port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();

                BaseUrl = "http://127.0.0.1:" + port + "/";
                _listener.Prefixes.Add(BaseUrl);
                _listener.Start();
                _serving = Task.Run(() =>
                {
                    for (var i = 0; i < requests; i++)
                    {
                        var context = _listener.GetContext();
                        Method = context.Request.HttpMethod;
                        Path = context.Request.Url.AbsolutePath;
                        Authorizations[Path] = context.Request.Headers["Authorization"];
                        using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                        {
                            Body = reader.ReadToEnd();
                        }

                        var bytes = Encoding.UTF8.GetBytes(json);
                        context.Response.StatusCode = status;
                        context.Response.ContentType = "application/json";
                        context.Response.ContentLength64 = bytes.Length;
                        context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                        context.Response.Close();
                    }
                });
            }

            public string BaseUrl { get; }
            public Dictionary<string, string> Authorizations { get; } = new Dictionary<string, string>();
            public string Method { get; private set; }
            public string Path { get; private set; }
            public string Body { get; private set; }

            public void Dispose()
            {
                try
                {
                    _serving.Wait(2000);
                }
                catch (AggregateException)
                {
                }

                _listener.Close();
            }
        }
    }
}
