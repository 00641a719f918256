/*
 * Wraps two HttpClient instances bound to one base URL to call a token endpoint and
 * bearer-authenticated JSON Web API routes, and packs typed responses into SignalrHubResponse
 * envelopes for a hub proxy. GetToken posts client credentials and returns a TokenReponse whose
 * AccessToken callers pass as the token argument of the Post, Get and Put methods. Each Web API
 * method strips one leading slash from the route, attaches the bearer header to that single
 * request, treats a non-success status as an error, and logs before rethrowing as
 * HttpRequestException. SendResponse instead logs and swallows its failures.
 */
using Symelor.Serialization.Helper;
using Symelor.Lodging.Common.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Linq;

namespace Symelor.Lodging.Common.SignalR.Helpers
{
    /// <summary>
    /// Token endpoint reply; the JsonProperty names map the snake_case fields and the dotted
    /// .issued and .expires keys when ReadAsAsync deserializes it with its JSON formatter.
    /// </summary>
    [JsonObject()]
    public class TokenReponse
    {
        [JsonProperty("access_token")]
        public string AccessToken { get; set; }
        [JsonProperty("token_type")]
        public string TokenType { get; set; }
        [JsonProperty("expires_in")]
        public int ExpiresIn { get; set; }
        [JsonProperty(".issued")]
        public DateTime Issued { get; set; }
        [JsonProperty(".expires")]
        public DateTime Expires { get; set; }

        [JsonIgnore]
        public bool IsTokenValid
        {
            get
            {
                return DateTime.UtcNow < Expires.AddMinutes(-1);
            }
        }
    }

    public class SignalRClientHelper : ISignalRClientHelper
    {
        private readonly ILogger _logger;
        private readonly HttpClient _httpClient = new HttpClient();
        /// <summary>
        /// Used only by GetToken; configured with the same base address and headers as _httpClient.
        /// </summary>
        private readonly HttpClient _httpTokenClient = new HttpClient();
        /// <summary>
        /// Static, so constructing another instance with a different URL changes the value every
        /// instance writes into its log messages, while each instance's clients keep the
        /// BaseAddress set in their own constructor.
        /// </summary>
        private static string _baseUrl;

        public SignalRClientHelper(ILogger logger, string url)
        {
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentNullException("url");
            }

            if (!url.EndsWith("/"))
            {
                url += "/";
            }

            _baseUrl = url;
            _logger = logger;

            var builder = new UriBuilder(_baseUrl);

            _httpTokenClient.BaseAddress = builder.Uri;
            _httpTokenClient.DefaultRequestHeaders.Accept.Clear();
            // Default headers apply to every request sent through the client; only the
            // Authorization header is set per request.
            _httpTokenClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("*/*"));
            _httpTokenClient.DefaultRequestHeaders.Connection.Clear();
            _httpTokenClient.DefaultRequestHeaders.Connection.Add("keep-alive");

            _httpClient.BaseAddress = builder.Uri;
            _httpClient.DefaultRequestHeaders.Accept.Clear();
            _httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("*/*"));
            _httpClient.DefaultRequestHeaders.Connection.Clear();
            _httpClient.DefaultRequestHeaders.Connection.Add("keep-alive");
        }

        #region Hub Client

        #region Signalr Hub
        /// <summary>
        /// Proxy receives a method name and a payload object; failures are logged and not rethrown,
        /// unlike the Web API methods below.
        /// </summary>
        public async Task SendResponse<T>(Func<string, object, Task> proxy, T response, string notifyTo, string processContext)
            where T : class
        {
            try
            {
                // MessageType is the short CLR name, so a payload of List<Room> is tagged "List`1"
                // and loses its element type.
                var signalrHubResponse = new SignalrHubResponse
                {
                    NotifyTo = notifyTo,
                    Message = HelperJson.ToJson(response),
                    MessageType = typeof(T).Name,
                    ProcessContext = processContext
                };

                // The hub method name "OnClientResponse" is fixed here; callers cannot choose
                // another target.
                await proxy("OnClientResponse", signalrHubResponse);
            }
            catch (Exception ex)
            {
                _logger.Error("SignalrHubResponse", ex);
            }
        }
        #endregion
        #endregion

        #region WebApi

        #region Extended From HttpClient

        public async Task<TokenReponse> GetToken(string clientId, string clientSecret)
        {
            try
            {
                // These checks sit inside the try, so a missing id or secret reaches the caller as
                // an HttpRequestException after being logged.
                if (string.IsNullOrEmpty(clientId))
                {
                    throw new ArgumentNullException("clientId");
                }

                if (string.IsNullOrEmpty(clientSecret))
                {
                    throw new ArgumentNullException("clientSecret");
                }

                // Builds a client-credentials form body by hand; EscapeDataString percent-encodes
                // characters such as & or = in the id or secret so they cannot split the form
                // fields.
                var content = new StringContent("grant_type=client_credentials&client_Id=" + Uri.EscapeDataString(clientId) + "&client_secret=" + Uri.EscapeDataString(clientSecret), System.Text.Encoding.UTF8, "application/x-www-form-urlencoded");
                var response = await _httpTokenClient.PostAsync("token", content);
                
                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException(
                        string.Format("StatusCode : {0} {1}"
                        , response.StatusCode
                        , response.ReasonPhrase));
                }

                return await response.Content.ReadAsAsync<TokenReponse>();
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                // Every failure, including the status error thrown above, is rethrown with only
                // the original message; the original exception object reaches only the log.
                throw new HttpRequestException(ex.Message);
            }
        }

       
        /// <summary>
        /// Post with Bearer Token
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="request"></param>
        /// <param name="apiUrl"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        public async Task PostAsync<T>(T request, string apiUrl, string token)
            where T : class
        {
            try
            {
                if (apiUrl.StartsWith("/"))
                {
                    apiUrl = apiUrl.Substring(1, apiUrl.Length - 1);
                }

                // The header goes on this request alone, not on the shared client, so overlapping
                // calls on one instance with different tokens each send their own token.
                var authorization = new AuthenticationHeaderValue("Bearer", token);

                var settings = new JsonSerializerSettings()
                {
                    DateFormatHandling = DateFormatHandling.IsoDateFormat,
                    Formatting = Formatting.Indented
                };

                // Serializes with ISO dates and indentation; the body is sent as UTF-8
                // application/json text.
                var contents = JsonConvert.SerializeObject(request, settings);

                // ConfigureAwait(false) lets the rest of the method continue on a pool thread,
                // since nothing after it needs the caller's context.
                var response = await _httpClient.SendAsync(new HttpRequestMessage(HttpMethod.Post, apiUrl) { Content = new StringContent(contents, System.Text.Encoding.UTF8, "application/json"), Headers = { Authorization = authorization } }).ConfigureAwait(false);

                // Thrown inside the try, so it is caught below, logged and wrapped again with the
                // same message.
                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException(
                        string.Format("StatusCode : {0} {1}"
                        , response.StatusCode
                        , response.ReasonPhrase));
                }
            }
            catch (Exception ex)
            {
                _logger.Error("PostAsync " + apiUrl, ex);
                throw new HttpRequestException(ex.Message);
            }
        }

        /// <summary>
        /// Post with Bearer Token
        /// </summary>
        /// <typeparam name="TRequest"></typeparam>
        /// <typeparam name="TResult"></typeparam>
        /// <param name="request"></param>
        /// <param name="apiUrl"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        public async Task<TResult> PostAsync<TRequest, TResult>(TRequest request, string apiUrl, string token)
            where TRequest : class
            where TResult : class
        {
            try
            {
                if (apiUrl.StartsWith("/"))
                {
                    apiUrl = apiUrl.Substring(1, apiUrl.Length - 1);
                }

                var authorization = new AuthenticationHeaderValue("Bearer", token);

                // ObjectContent serializes through JsonMediaTypeFormatter's own default settings,
                // not the ISO and indented settings built in the single-type PostAsync.
                var response = await _httpClient.SendAsync(new HttpRequestMessage(HttpMethod.Post, apiUrl) { Content = new ObjectContent<TRequest>(request, new JsonMediaTypeFormatter()), Headers = { Authorization = authorization } });

                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException(
                        string.Format("StatusCode : {0} {1}"
                        , response.StatusCode
                        , response.ReasonPhrase));
                }

                // Deserializes the body into TResult through the formatting extensions; an empty
                // or non-JSON body fails here and is wrapped like any other error.
                return await response.Content.ReadAsAsync<TResult>();
            }
            catch (Exception ex)
            {
                _logger.Error("PostAsync " + _baseUrl + "/" + apiUrl, ex);
                throw new HttpRequestException(ex.Message);
            }
        }

        /// <summary>
        /// Get with Bearer Token
        /// </summary>
        /// <typeparam name="TResult"></typeparam>        
        /// <param name="apiUrl"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        public async Task<TResult> GetAsync<TResult>(string apiUrl, KeyValuePair<string, string>[] queries, string token)
            where TResult : class
        {
            try
            {
                if (apiUrl.StartsWith("/"))
                {
                    apiUrl = apiUrl.Substring(1, apiUrl.Length - 1);
                }

                var authorization = new AuthenticationHeaderValue("Bearer", token);

                // Builds an absolute URI so any query already in apiUrl is parsed and kept.
                var builder = new UriBuilder(new Uri(_httpClient.BaseAddress, apiUrl));
                var query = HttpUtility.ParseQueryString(builder.Query);

                queries.ToList().ForEach(q =>
                {
                    // Assigning by key overwrites: apiUrl "rooms?page=1" with queries page=2 and
                    // size=10 yields "rooms?page=2&size=10", and a key repeated in queries keeps
                    // its last value. A null queries array or a null value throws and is wrapped
                    // as HttpRequestException.
                    query[q.Key] = q.Value.ToString();
                });

                // The collection's ToString URL-encodes keys and values when writing them back.
                builder.Query = query.ToString();

                var response = await _httpClient.SendAsync(new HttpRequestMessage(HttpMethod.Get, builder.Uri) { Headers = { Authorization = authorization } });

                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException(
                        string.Format("StatusCode : {0} {1}"
                        , response.StatusCode
                        , response.ReasonPhrase));
                }

                return await response.Content.ReadAsAsync<TResult>();
            }
            catch (Exception ex)
            {
                _logger.Error("PostAsync " + _baseUrl + "/" + apiUrl, ex);
                throw new HttpRequestException(ex.Message);
            }
        }

        public async Task<TResult> GetAsync<TResult>(string apiUrl, string token)
            where TResult : class
        {
            try
            {
                if (apiUrl.StartsWith("/"))
                {
                    apiUrl = apiUrl.Substring(1, apiUrl.Length - 1);
                }

                var authorization = new AuthenticationHeaderValue("Bearer", token);
                // The route goes unchanged into the request, so any query string must already be
                // encoded in apiUrl.
                var response = await _httpClient.SendAsync(new HttpRequestMessage(HttpMethod.Get, apiUrl) { Headers = { Authorization = authorization } });

                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException(
                        string.Format("StatusCode : {0} {1}"
                        , response.StatusCode
                        , response.ReasonPhrase));
                }

                return await response.Content.ReadAsAsync<TResult>();
            }
            catch (Exception ex)
            {
                _logger.Error("GetAsync " + _baseUrl + "/" + apiUrl, ex);
                throw new HttpRequestException(ex.Message);
            }
        }

        /// <summary>
        /// Unlike the other methods, TRequest and TResult carry no class constraint, so value types
        /// are accepted for both.
        /// </summary>
        public async Task<TResult> PutAsync<TRequest, TResult>(TRequest request, string apiUrl, string token)
        {
            try
            {
                if (apiUrl.StartsWith("/"))
                {
                    apiUrl = apiUrl.Substring(1, apiUrl.Length - 1);
                }

                var authorization = new AuthenticationHeaderValue("Bearer", token);
                // Same ObjectContent serialization as the two-type PostAsync; the reply body is
                // read into TResult.
                var response = await _httpClient.SendAsync(new HttpRequestMessage(HttpMethod.Put, apiUrl) { Content = new ObjectContent<TRequest>(request, new JsonMediaTypeFormatter()), Headers = { Authorization = authorization } });

                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException(
                        string.Format("StatusCode : {0} {1}"
                        , response.StatusCode
                        , response.ReasonPhrase));
                }

                return await response.Content.ReadAsAsync<TResult>();
            }
            catch (Exception ex)
            {
                _logger.Error("PostAsync " + _baseUrl + "/" + apiUrl, ex);
                throw new HttpRequestException(ex.Message);
            }
        }

        public async Task PutAsync<T>(T request, string apiUrl, string token)
            where T : class
        {
            try
            {
                if (apiUrl.StartsWith("/"))
                {
                    apiUrl = apiUrl.Substring(1, apiUrl.Length - 1);
                }

                var authorization = new AuthenticationHeaderValue("Bearer", token);

                var settings = new JsonSerializerSettings()
                {
                    DateFormatHandling = DateFormatHandling.IsoDateFormat,
                    Formatting = Formatting.Indented
                };
                
                HelperJson.ToJsonString(request);
                // Serializes the same way as the single-type PostAsync and sends the text with
                // PUT; only the status code of the reply is checked.
                var contents = JsonConvert.SerializeObject(request, settings);

                var response = await _httpClient.SendAsync(new HttpRequestMessage(HttpMethod.Put, apiUrl) { Content = new StringContent(contents, System.Text.Encoding.UTF8, "application/json"), Headers = { Authorization = authorization } }).ConfigureAwait(false);

                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException(
                        string.Format("StatusCode : {0} {1}"
                        , response.StatusCode
                        , response.ReasonPhrase));
                }
            }
            catch (Exception ex)
            {
                _logger.Error("PostAsync " + apiUrl, ex);
                throw new HttpRequestException(ex.Message);
            }
        }

        #endregion

        #endregion
    }
}
