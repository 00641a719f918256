/*
 * Device kinds for message headers: None is 0, Encoder 1, SecureShiftAdvanced 2.
 */
using System.Text;

namespace Symelor.Framework.DeviceMessage.Lib
{
    public enum   eSymelorLodgingDeviceTypes 
    {
        None,
        Encoder,
        SecureShiftAdvanced,
    }
}
