/*
 * Internal class declaring only an empty constructor, so creating one has no effect.
 */
using Symelor.Lodging.Mifare.Common;
using Symelor.Framework.DeviceMessage.Lib.MessageClassHelpers.Encoders;

namespace Symelor.Framework.DeviceMessage.Lib
{
    class SecureShiftMessagesHelper
    {
        public SecureShiftMessagesHelper()
        {
        }
    }
}
