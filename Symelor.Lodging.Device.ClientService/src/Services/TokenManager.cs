/*
 * Supplies bearer tokens for SignalR hub connections from one shared, lazily built instance. The
 * constructor reads a client id and secret from the secureSettings config section, and the
 * WebAPIUrl app setting for the helper that fetches tokens. GetTokenAsync caches the last token
 * response and fetches a new one only when none is held or it reports invalid.
 * SetAuthorizationHeaderAsync writes that token into a connection's Authorization header.
 */
using System;
using System.ComponentModel.Design;
using System.Configuration;
using System.Threading;
using System.Threading.Tasks;
using Symelor.Lodging.Common.Logging;
using Symelor.Lodging.Common.SignalR.Helpers;
using Microsoft.AspNet.SignalR.Client;

namespace Symelor.Lodging.Device.ClientService.Services
{
    public class TokenManager
    {
        /// <summary>
        /// Lazy builds the instance once, on first access of Instance, so configuration is read a
        /// single time.
        /// </summary>
        private static readonly Lazy<TokenManager> lazy =
            new Lazy<TokenManager>(() => new TokenManager());

        public static TokenManager Instance => lazy.Value;
        private readonly ILogger _logger;
        /// <summary>
        /// Admits one caller at a time, so concurrent callers do not fetch tokens at the same time.
        /// </summary>
        private static readonly SemaphoreSlim TokenLock = new SemaphoreSlim(1);
        private TokenReponse _tokenResponse;
        private readonly ISignalRClientHelper _helper;
        private readonly string _clientId;
        private readonly string _clientSecret;
        private TokenManager()
        {
            _logger = LogManager.GetLogger<EncoderClientService>();
            var values =
                  ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).
                      GetSection("secureSettings") as AppSettingsSection;

            var serverUrl = ConfigurationManager.AppSettings["WebAPIUrl"];
            _helper = new SignalRClientHelper(_logger, serverUrl);

            _clientId = values.Settings["JwtBearerAuthentication.EncoderAudience"].Value;
            _clientSecret = values.Settings["JwtBearerAuthentication.EncoderSecretKey"].Value;
        }

        private async Task<bool> IsTokenExist()
        {
            try
            {
                return true;
            }
            catch(Exception ex)
            {
                _logger.Error(ex);
            }
            return false;
        }

        public async Task<string> GetTokenAsync()
        {
            TokenLock.Wait();
            try
            {
                if (_tokenResponse == null || !_tokenResponse.IsTokenValid)
                {
                    _tokenResponse = await _helper.GetToken(_clientId, _clientSecret).ConfigureAwait(false);
                }

                return _tokenResponse.AccessToken;
            }
            finally
            {
                // Released in finally so a failed fetch does not leave the semaphore held and
                // block later callers.
                TokenLock.Release();
            }
        }
        public async Task SetAuthorizationHeaderAsync(HubConnection hubConnection)
        {
            // Exceptions from fetching the token are logged and not rethrown, leaving the header
            // unchanged.
            try
            {
                if (await IsTokenExist())
                {
                    var token = await GetTokenAsync();
                    hubConnection.Headers["Authorization"] = $"Bearer {token}";
                }
            }
            catch (Exception ex)
            {
                _logger.Error("Set Authorization Header failed to perform successfully", ex);
            }
        }
    }
}
