using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Symelor.Lodging.Common.Encoding
{
  /// <summary>
  /// Enum for detailed encoder status responses
  /// </summary>
  [DataContract]
  public enum eEncoderAction
  {
    /// <summary>
    /// Action not defined
    /// </summary>
    [EnumMember]
    None,

    /// <summary>
    /// Non-editing state, signalled by the green LED on encoder illuminating
    /// </summary>
    [EnumMember]
    PresentKeycard,

    /// <summary>
    /// Editing state- red LED on encoder illuminating, and beep codes sounded
    /// </summary>
    [EnumMember]
    Busy,

    /// <summary>
    /// Warning for operator to remove keycard from encoder. Green and Red LED's on encoder flashing, and
    /// beep signal flashing
    /// </summary>
    [EnumMember]
    RemoveKeycard
  }

  /// <summary>
  /// Unknown is 0, so a new or default state message starts as Unknown.
  /// </summary>
  [DataContract]
  public enum eEncoderConnectionState
  {
    /// <summary>
    /// Encoders connection state is unknown
    /// </summary>
    [EnumMember]
    Unknown,
    /// <summary>
    /// Encoder is online/connected
    /// </summary>
    [EnumMember]
    Online,
    /// <summary>
    /// Encoder is not connected/online
    /// </summary>
    [EnumMember]
    Offline
  }

  /// <summary>
  /// The members carry EnumMember, as in the other enums here.
  /// </summary>
  [Serializable]
  [DataContract]
  [XmlRoot(Namespace = "http://com.Symelor/Common/Encoding")]
  public enum eEncoderConnectionType
  {
    /// <summary>
    /// Encoder connection type is unknown .
    /// </summary>
    [EnumMember]
    Unknown,
    /// <summary>
    /// Encoder is a TCP/IP based encoder implementation
    /// </summary>
    [EnumMember]
    TcpIp,
    /// <summary>
    /// Encoder is a USB based encoder implementation
    /// </summary>
    [EnumMember]
    Usb,
    /// <summary>
    /// Encoder is a serial based encoder implementation
    /// </summary>
    [EnumMember]
    Serial,
    /// <summary>
    /// Fdu and KDS carry no documentation; the names are used as they are.
    /// </summary>
    [EnumMember]
    Fdu,
    [EnumMember]
    KDS,
  }

  /// <summary>
  /// InternalMessage is fixed at 99, leaving room for new message types below it without changing
  /// its value.
  /// </summary>
  [DataContract]
  public enum eEncoderMessageType
  {
    /// <summary>
    /// Explicit unknown message
    /// </summary>

    [EnumMember]
    Unknown,
    /// <summary>
    /// Message holding the encoder connection state
    /// </summary>
    [EnumMember]
    EncoderConnectionState,

    /// <summary>
    /// Message holding the encoder processing state
    /// </summary>
    [EnumMember]
    EncoderProcessingState,

    /// <summary>
    /// Message holding the encoder transaction state
    /// </summary>
    [EnumMember]
    EncoderTransactionState,

    /// <summary>
    /// Message holding the key encoding state
    /// </summary>
    [EnumMember]
    KeyEncodingState,

    /// <summary>
    /// Message which shall be used for local encoder communication only.
    /// </summary>
    [EnumMember]
    InternalMessage = 99
  }

  /// <summary>
  /// Idle is 0, so a default value means idle; the two removal-waiting states tell an encode from a
  /// read.
  /// </summary>
  [DataContract]
  public enum eEncoderProcessingState
  {
    /// <summary>
    /// Encoder is idle.
    /// </summary>
    [EnumMember]
    Idle,
    /// <summary>
    /// Encoding operation is ongoing
    /// </summary>
    [EnumMember]
    Encoding,
    /// <summary>
    /// Read operation is ongoing
    /// </summary>
    [EnumMember]
    Reading,
    /// <summary>
    /// Waiting for the card is removed by the operator.
    /// </summary>
    [EnumMember]
    WaitingForCardRemovalEncoded,
    /// <summary>
    /// Waiting for the card is removed by the operator.
    /// </summary>
    [EnumMember]
    WaitingForCardRemovalRead,

    /// <summary>
    /// Encoder is aborting
    /// </summary>
    [EnumMember]
    Aborting,

    /// <summary>
    /// Encoder state is reserved
    /// </summary>
    [EnumMember]
    Reserved,

    /// <summary>
    /// Erasing operation is ongoing
    /// </summary>
    [EnumMember]
    Erasing
  }

  [DataContract]
  public enum eEncoderRegistrationState
  {
    /// <summary>
    /// Encoders registration state is unknown
    /// </summary>
    [EnumMember]
    Unknown,

    /// <summary>
    /// Encoder is registered in system
    /// </summary>
    [EnumMember]
    Registered,

    /// <summary>
    /// Encoder is not registered in system
    /// </summary>
    [EnumMember]
    Unregistered
  }

  /// <summary>
  /// Unknown is 0 and means no transaction is running; every member from CompletedSuccess on marks
  /// the end of a transaction.
  /// </summary>
  [DataContract]
  public enum eEncoderTransactionState
  {
    /// <summary>
    /// No Transaction is ongoing
    /// </summary>
    [EnumMember]
    Unknown,

    /// <summary>
    /// encoding/reading is ongoing
    /// </summary>
    [EnumMember]
    Pending,

    /// <summary>
    /// encoding/reading completed with success
    /// </summary>
    [EnumMember]
    CompletedSuccess,

    /// <summary>
    /// encoding/reading completed with failure
    /// </summary>
    [EnumMember]
    CompletedFailed,

    /// <summary>
    /// encoding/reading failed due to an invalid request
    /// </summary>
    [EnumMember]
    CompletedFailedInvalidRequest,

    /// <summary>
    /// encoding/reading was aborted due internal timeout
    /// </summary>
    [EnumMember]
    CompletedFailedTimeout,

    /// <summary>
    /// encoding/reading was cancelled
    /// </summary>
    [EnumMember]
    CompletedFailedCancelled
  }

  /// <summary>
  /// RFID is 0, and Virtual and BLuetooth are fixed at 10 and 11, so adding members changes none of
  /// these numbers.
  /// </summary>
  [Serializable]
  [DataContract]
  [XmlRoot(Namespace = "http://com.Symelor/Common/Encoding")]
  public enum eEncoderType
  {
    [EnumMember]
    RFID,

    [EnumMember]
    Virtual = 10,

    [EnumMember]
    BLuetooth = 11,
  }

  public static class SharedConstantStrings
  {
    /// <summary>
    /// Shared opening phrase for failure messages.
    /// </summary>
    public const string TheFailureReasonCouldBe = "The failure reason could be";

  }
}
