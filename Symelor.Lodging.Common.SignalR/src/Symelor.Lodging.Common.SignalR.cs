/*
 * Declares the data shapes exchanged over the SignalR hub: a DataContract result base with a
 * success flag and error details, a request envelope, and the response envelope built by
 * SignalRClientHelper.SendResponse.
 */
namespace Symelor.Lodging.Common.SignalR
{
    using Symelor.Lodging.Common.Logging;
    using Newtonsoft.Json;
    using Serialization.Helper;
    using System;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Runtime.Serialization;
    #region Base
    [DataContract]
    public class SignalRClientResultBase
    {
        [DataMember]
        public Type ErrorType { get; set; }
        [DataMember]
        public string ErrorMessage { get; set; }
        [DataMember]
        public bool IsSuccessful { get; set; }
    }
    #endregion

    public class SignalrHubRequest
    {
        public string ProcessId { get; set; }
        public string MessageType { get; set; }
        public string Message { get; set; }
        public string ClientId { get; set; }
    }

    /// <summary>
    /// Filled by SendResponse: Message holds the JSON text of the payload and MessageType its short
    /// type name, so a receiver picks the type by name before deserializing Message.
    /// </summary>
    public class SignalrHubResponse
    {
        public string ProcessContext { get; set; }
        public string MessageType { get; set; }
        public string Message { get; set; }
        public string NotifyTo { get; set; }
    }
}
