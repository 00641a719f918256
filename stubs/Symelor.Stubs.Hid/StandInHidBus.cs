// Stand-in (stubs/Symelor.Stubs.Hid): the devices plugged into the stand-in USB bus.
using System.Collections.Generic;
using System.Linq;

namespace Symelor.Stubs.Hid
{
    /// <summary>
    /// The stand-in USB bus: the devices that are plugged in, as the stand-in HID enumeration
    /// lists them.
    /// </summary>
    public static class StandInHidBus
    {
        private static readonly object BusLock = new object();
        private static readonly List<StandInHidDevice> Devices = new List<StandInHidDevice>();

        public static void Attach(StandInHidDevice device)
        {
            lock (BusLock)
            {
                if (!Devices.Contains(device))
                {
                    Devices.Add(device);
                }
            }
        }

        /// <summary>Unplugs a device: it leaves the enumeration and its link is ended.</summary>
        public static void Detach(StandInHidDevice device)
        {
            lock (BusLock)
            {
                Devices.Remove(device);
            }

            device.Disconnect();
        }

        public static IList<StandInHidDevice> Snapshot()
        {
            lock (BusLock)
            {
                return Devices.ToList();
            }
        }

        public static StandInHidDevice FindByPath(string devicePath)
        {
            lock (BusLock)
            {
                return Devices.FirstOrDefault(d => string.Equals(d.DevicePath, devicePath, System.StringComparison.OrdinalIgnoreCase));
            }
        }
    }
}
