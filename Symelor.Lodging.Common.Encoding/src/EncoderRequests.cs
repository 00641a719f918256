using Symelor.Lodging.Common.Encoding.Interfaces;
using Symelor.Lodging.Mifare.Common;
using System;
using System.Runtime.Serialization;

namespace Symelor.Lodging.Common.Encoding
{
  /// <summary>
  /// Common fields for encoder requests; the derived request classes add only the data their
  /// operation needs.
  /// </summary>
  public class EncoderClientRequestBase
  {
    public string TransactionID { get; set; }
    public eEncoderConnectionType ConnectionType { get; set; }
    public string EncoderMacAddress { get; set; }
  }

  
  [DataContract]
  public class EncodingKeyData
  {
    ///<summary>
    /// Gets or sets the Encoder Mac Adress
    ///</summary>
    [DataMember]
    public string EncoderMACAddress { get; set; }

    ///<summary>
    /// Gets or sets the Key Data
    ///</summary>
    [DataMember]
    public byte[] KeyImage { get; set; }

    ///<summary>
    /// Gets or sets the Card Type, might be RFID, Bluetoth or Virtual
    ///</summary>
    [DataMember]
    public int CardType { get; set; }
  }

  /// <summary>
  /// Both Serializable and DataContract, so binary and data-contract serializers can each handle
  /// it; only members marked DataMember cross the data-contract boundary.
  /// </summary>
  [Serializable]
  [DataContract]
  public class EncoderInfo
  {
    [DataMember]
    public bool IsRegisteredInSystem { get; set; }

    [DataMember]
    public bool IsUSBEncoder { get; set; }
  }

  [Serializable]
  [DataContract]
  public class MifareMediaInfo : Lodging.Common.SignalR.SignalRClientResultBase
  {
    /// <summary>
    /// Defaults describe a blank card before any read: no card detected, unknown size, no UID, and
    /// IsVirging true.
    /// </summary>
    public MifareMediaInfo()
    {
      EncoderMACAddress = string.Empty;
      TransactionID = string.Empty;
      CardSize = MifareCardSize.Unknown;
      CardUID = null;
      CardDetected = false;
      IsMifarePlus = false;
      IsPersonalized = false;
      IsVirging = true;

    }
    /// <summary>
    /// StringLength(17) fits a colon-separated MAC such as "AA:BB:CC:DD:EE:FF", which is 17
    /// characters.
    /// </summary>
    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(17)]
    public string EncoderMACAddress { get; set; }

    [DataMember]
    public string TransactionID { get; set; }

    [DataMember]
    public MifareCardSize CardSize { get; set; }

    [DataMember]
    public byte[] CardUID { get; set; }

    [DataMember]
    public bool CardDetected { get; set; }

    /// <summary>
    /// Not set in the constructor, so it starts false like any bool field.
    /// </summary>
    [DataMember]
    public bool OperationWasCancelled { get; set; }

    [DataMember]
    public bool IsMifarePlus { get; set; }

    [DataMember]
    public bool IsPersonalized { get; set; }

    [DataMember]
    public bool IsVirging { get; set; }
  }


  [Serializable]
  [DataContract]
  public class RegisterPendingUSBEncoderMessage
  {
    /// <summary>
    /// The MAC-Address of the hardware component the message responsible for.
    /// </summary>
    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(17)]
    public string MacAddress { get;  set; }

    /// <summary>
    /// The assembly name of the client that instanced this message
    /// </summary>
    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(255)]
    public string ClientMachineName { get; set; }

    /// <summary>
    /// Client port for the TCP listener - not needed for serial client
    /// </summary>
    [DataMember]
    public int ClientMachinePort { get;  set; }

    /// <summary>
    /// The version of Calleto-Client, the client that is responsible for this encoder
    /// </summary>
    [DataMember]
    public string ClientServiceVersion { get; set; }


    /// <summary>
    /// The version of the encoder
    /// </summary>
    [DataMember]
    public string EncoderVersion { get; set; }

  }


  [Serializable]
  [DataContract]
  public class RegisterPendingSerialEncoderMessage
  {
    /// <summary>
    /// The MAC-Address of the hardware component the message responsible for.
    /// </summary>
    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(17)]
    public string MacAddress { get; set; }

    /// <summary>
    /// The assembly name of the client that instanced this message
    /// </summary>
    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(255)]
    public string ClientMachineName { get;  set; }

    /// <summary>
    /// Client port for the TCP listener - not needed for serial client
    /// </summary>
    [DataMember]
    public int ClientMachinePort { get; set; }

    /// <summary>
    /// The version of Calleto-Client, the client that is responsible for this encoder
    /// </summary>
    [DataMember]
    public string ClientServiceVersion { get; set; }

  }

  /// <summary>
  /// Data contract class which wraps information about an encoder
  /// </summary>
  [Serializable]
  [DataContract]
  public class EncoderInfoMessage
  {
    /// <summary>
    /// The MAC-Address of the hardware component whos serial/USB number we want to know.
    /// </summary>
    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(17)]
    public string MacAddress { get;  set; }

    /// <summary>
    /// The language.
    /// </summary>
    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(8)]
    public string Language { get;  set; }

  }

  [DataContract]
  public class ReadMifareCardResult : Lodging.Common.SignalR.SignalRClientResultBase
  {
    [DataMember]
    public string TransactionID { get; set; }

    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(17)]
    public string EncoderMacAddress { get; set; }

    [DataMember]
    public eEncoderTransactionState ReadStatus { get; set; }

    [DataMember]
    public uint ErrorCode { get; set; }

    [DataMember]
    public byte[] CardUID { get; set; }

    /// <summary>
    /// A jagged array, so each inner array can have its own length.
    /// </summary>
    [DataMember]
    public byte[][] KeyImage { get; set; }

    [DataMember]
    public MifareCardSize CardSize { get; set; }
  }

  [DataContract]
  public class EncodingKeycardResult : Lodging.Common.SignalR.SignalRClientResultBase
  {
    [DataMember]
    public string TransactionID { get; set; }

    [DataMember]
    [System.ComponentModel.DataAnnotations.StringLength(17)]
    public string EncoderMacAddress { get; set; }

    [DataMember]
    public bool EncodingStatus { get; set; }

    [DataMember]
    public uint ErrorCode { get; set; }
  }

  [DataContract]
  public class RequestIdentifyResult : Lodging.Common.SignalR.SignalRClientResultBase
  {
    /// <summary>
    /// Unlike the other results, the transaction ID here is a uint, not a string.
    /// </summary>
    [DataMember]
    public uint TransactionID { get; set; }

    [DataMember]
    public string EncoderMacAddress { get; set; }
  }

  /// <summary>
  /// The class has no DataContract attribute, so its DataMember marking has no effect under
  /// DataContractSerializer.
  /// </summary>
  public class GetEncoderStateResult : Lodging.Common.SignalR.SignalRClientResultBase
  {
    [DataMember]
    public eEncoderConnectionState EncoderConnectionState { get; set; }
  }

  public class AbortOperationInEncoderResult : Lodging.Common.SignalR.SignalRClientResultBase
  {

  }

  public class IsEncoderRegisteredInSystemResult : Lodging.Common.SignalR.SignalRClientResultBase
  {

  }

  public class EncoderIdentifyRequest : EncoderClientRequestBase
  {
  }

  public class EncoderMifareCardInfoRequest : EncoderClientRequestBase
  {
  }

  public class GenericEncoderEncodeKeyRequest : EncoderClientRequestBase
  {
    /// <summary>
    /// A second connection type beside the inherited ConnectionType; the two can hold different
    /// values.
    /// </summary>
    public eEncoderConnectionType EncoderConnectionType { get; set; }
    public byte[] KeyPayload { get; set; }
    public byte[] KeyUID { get; set; }
  }
  /// <summary>
  /// The Mifare variant keeps its card size as MifareCardSize, while the InSync variant below uses
  /// eInSyncCardSize.
  /// </summary>
  public class EncoderEncodeKeyRequest : GenericEncoderEncodeKeyRequest
  {
    public MifareCardSize CardSize { get; set; }
  }
  public class InSyncEncoderEncodeKeyRequest : GenericEncoderEncodeKeyRequest
  {
    public eInSyncCardSize CardSize { get; set; }
  }
  public class EncoderConfigureRequest : EncoderClientRequestBase
  {
    public string ConfigurationStationName { get; set; }
    public int ConfigurationStationPort { get; set; }
    public byte[] ConfigureEncoderPayload { get; set; }
  }


  public class EncoderReadMifareCardRequest : EncoderClientRequestBase
  {
  }

  public class EncoderGetStateRequest : EncoderClientRequestBase
  {
  }

  public class EncoderAbortOperationRequest : EncoderClientRequestBase
  {
  }

  public class EncodeGetMacAddressRequest : EncoderClientRequestBase
  {
    public string ConfigurationStationName { get; set; }
  }

  /// <summary>
  /// DataMember has no effect here, because the class has no DataContract attribute.
  /// </summary>
  public class EncoderEraseKeyRequest : EncoderClientRequestBase
  {
    [DataMember]
    public byte[] CardUid { get; set; }
  }
  public class EncoderEraseKeyResult : Lodging.Common.SignalR.SignalRClientResultBase
  {
    [DataMember]
    public string TransactionId { get; set; }
  }

  public class EncoderDetectCardRemovalRequest : EncoderClientRequestBase
  {
  }

  public class EncoderDetectCardRemovalResult : Lodging.Common.SignalR.SignalRClientResultBase
  {
    [DataMember]
    public string TransactionId { get; set; }
  }

  public class EncoderSetIsRegisteredInSystemRequest : EncoderClientRequestBase
  {
    public bool EncoderRegistered { get; set; }
  }

  public class NoEncoderConnectedFault
  {
  }

  public class NotValidEncoderMacAddressFault
  {
  }

  public class HubClientInformation
  {
    /// <summary>
    /// Initialised to empty strings, so a new instance never holds null in these fields.
    /// </summary>
    public string Name { get; set; } = string.Empty;
    public string Version { get; set; } = string.Empty;
    public string IpAddress { get; set; } = string.Empty;
  }

  public class ClientInformationRequest
  {
  }
  
  /// <summary>
  /// Stored in EncoderOperationException; the members take the numbers 0 to 5 in declaration order,
  /// so reordering them changes any stored numeric values.
  /// </summary>
  public enum EncoderFailureReason
  {
    FailedCommunication,
    Busy,
    FailedToDetectKey,
    FailedToEncodeKey,
    FailedToReadKey,
    OtherFailures,
    /// <summary>
    /// The encoder gave no answer within the operation's wait. Added after the first six, so their
    /// stored numbers stay as they were.
    /// </summary>
    Timeout
  }

  public static class EncoderNamingHelper
  {
    /// <summary>
    /// Naming for the SignalR Hub that provides the services for the encoder
    /// </summary>
    public const string ENCODER_HUB_NAME = "EncoderHub";
    /// <summary>
    /// Name under which the service API version is exchanged.
    /// </summary>
    public const string SERVICE_API_VERSION = "renrara-API-Version";
    /// <summary>
    /// Named used by Calleto-Client when reporting own services version
    /// </summary>
    public const string CALLETO_SERVICE_NAME = "CalletoClient";
  }
}
