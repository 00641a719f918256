/*
 * Internal class holding no data; its constructor does nothing.
 */
using System.Xml.Serialization;

using Symelor.Lodging.Mifare.Common;

namespace Symelor.Framework.DeviceMessage.Lib
{
    class SecureShiftMessageData
    {
        public SecureShiftMessageData()
        {
        }
    }
}
