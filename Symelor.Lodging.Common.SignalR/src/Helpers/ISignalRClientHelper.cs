/*
 * Declares the operations a hub client helper offers: packing a typed response into a hub call
 * through a caller-supplied proxy, fetching a client-credentials token, and bearer-authenticated
 * JSON POST, GET and PUT calls whose apiUrl is a route relative to a configured base address.
 */
using System;
using System.Threading.Tasks;

namespace Symelor.Lodging.Common.SignalR.Helpers
{
    public interface ISignalRClientHelper
    {
        Task SendResponse<T>(Func<string, object, Task> proxy, T response, string notifyTo, string processContext) where T : class;
        Task<TokenReponse> GetToken(string clientId, string clientSecret);
        Task PostAsync<T>(T request, string apiUrl, string token) where T : class;
        Task<TResult> PostAsync<TRequest, TResult>(TRequest request, string apiUrl, string token) where TRequest : class where TResult : class;
        Task<TResult> GetAsync<TResult>(string apiUrl, System.Collections.Generic.KeyValuePair<string, string>[] queries, string token) where TResult : class;
        Task<TResult> GetAsync<TResult>(string apiUrl, string token) where TResult : class;
        Task<TResult> PutAsync<TRequest, TResult>(TRequest request, string apiUrl, string token);
        Task PutAsync<T>(T request, string apiUrl, string token) where T : class;
    }
}
