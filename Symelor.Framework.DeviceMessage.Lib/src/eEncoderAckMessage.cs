/*
 * Encoder acknowledgement results; Error is implicitly 65265, one past Success.
 */
using Symelor.Lodging.Mifare.Common;

namespace Symelor.Framework.DeviceMessage.Lib
{
    public enum eEncoderAckMessage
    {
        None,
        Success = 65264,
        Error,
        Unsupported = 65267
    }
}
