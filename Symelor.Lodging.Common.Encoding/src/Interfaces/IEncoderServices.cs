/*
 * Declares callback delegates for encoder status and messages, and the IEncoderServices contract
 * of asynchronous encoder operations. Every method returns a plain Task, so no result value comes
 * back through the call itself. Most operations take a taskId, the encoder MAC address, a notifyTo
 * target and a processId.
 */
using Symelor.Lodging.Common.Encoding;
using System;
using System.Threading.Tasks;

namespace Symelor.Lodging.Common.Encoding.Interfaces
{
  public delegate void EncoderStatusCallbackHandler(bool online, string macAddress);
  public delegate void InternalEncoderStatusCallbackHandler(uint status);

  public delegate void EncoderMessageCallbackHandler(byte[] message);
  /// <summary>
  /// The only delegate that returns data: bytes produced for the given MAC address.
  /// </summary>
  public delegate byte[] EncoderIdentifyMessageCallbackHandler(string macAddress);

  public interface IEncoderServices
  {
    Task ReconnectEncoder();

    /// <summary>
    /// The request arrives as a string, so the implementation must parse it before use.
    /// </summary>
    Task ConfigureEncoder(Guid taskId, string configureEncoderRequest, 
      string notifyTo, string processId);

    Task GetMACAddress(Guid taskId, string notifyTo, string processId);

    Task GetEncoderConnectionState(Guid taskId, string encoderMacAddress, 
      string notifyTo, string processId);

    Task EncodeKey(Guid taskId, string encodeKeyRequestString, 
      string notifyTo, string processId);

    /// <summary>
    /// Unlike the other operations, this one selects the encoder by an int id and takes no notifyTo
    /// or processId.
    /// </summary>
    Task GetEncodingOperationStatus(Guid taskId, int encoderId);

    Task ReadMifareExpress(Guid taskId, string encoderMacAddress,
      uint transactionId, string notifyTo, string processId);

    Task SetIsEncoderRegisteredInSystem(Guid taskId, string encoderMacAddress,
      bool encoderRegistered, string notifyTo, string processId);

    /// <summary>
    /// Takes clientId where the other operations take notifyTo.
    /// </summary>
    Task RequestMifareCardInfo(Guid taskId, string encoderMacAddress,
      uint transactionId, string clientId, string processId);

    Task CancelOperations(Guid taskId, string encoderMacAddress, 
      string notifyTo, string processId);

    Task SendRequestIdentify(Guid taskId, string encoderMacAddress, 
      string notifyTo, string processId);

    Task EraseKey(Guid taskId, string encoderMacAddress, uint transactionId, 
      byte[] cardId, string notifyTo, string processId);

    Task DetectCardRemoval(Guid taskId, string encoderMacAddress,
      uint transactionId, string notifyTo, string processId);
  }


}
