using System;
using System.Runtime.Serialization;

namespace Symelor.Lodging.Common.Encoding
{
  /// <summary>
  /// Card size of an InSync encode request (InSyncEncoderEncodeKeyRequest); the Mifare requests
  /// keep theirs as MifareCardSize. Unknown is 0, so an unset request reads as Unknown.
  /// </summary>
  [Serializable]
  [DataContract]
  public enum eInSyncCardSize
  {
    [EnumMember]
    Unknown,

    [EnumMember]
    Mifare1K,

    [EnumMember]
    Mifare4K,

    [EnumMember]
    MifareUltralight
  }
}
