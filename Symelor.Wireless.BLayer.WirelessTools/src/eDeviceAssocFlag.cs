/*
 * Names device association states with display text: joined is 1, offline is 2, and back online is
 * 0, which is this enum's default value.
 */
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    public enum eDeviceAssocFlag
    {
        [Framework.Toolbox.StringValue("Device has joined")]
        MHAL_DEVICE_JOIN_FLAG = 0x1,
        [Framework.Toolbox.StringValue("Device offline")]
        MHAL_DEVICE_OFFLINE_FLAG = 0x2,
        [Framework.Toolbox.StringValue("Device is back online")]
        MHAL_DEVICE_ONLINE_FLAG = 0x0
    }
}
