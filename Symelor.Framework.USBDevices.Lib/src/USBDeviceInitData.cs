/*
 * Plain settable container for USB device setup values: product and vendor IDs, a service name and
 * collision delay options, with no validation.
 */
using System.Runtime.CompilerServices;

namespace Symelor.Framework.USBDevices.Lib
{
    public class USBDeviceInitData
    {
        public int ProductID { get; set; }

        public int VendorID { get; set;}

        public string ServiceName { get; set; }

        public int CollisionMinDelay { get; set; }

        public int CollisionMaxDelay { get; set; }

        public bool EnableIncrementalCollisionTimeout { get; set; }
    }
}
