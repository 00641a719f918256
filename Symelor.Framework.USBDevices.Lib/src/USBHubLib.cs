/*
 * Declares an empty public class with only a parameterless constructor.
 */
using usblib.HID;

namespace Symelor.Framework.USBDevices.Lib
{
    public class USBHubLib
    {
        public USBHubLib()
        {
            
        }

        
    }
}
