// Stand-in (stubs/Symelor.Stubs.Hid): replacement for the hid.dll, setupapi.dll and kernel32 entry points of usblib.HID's NativeMethods.
using Microsoft.Win32.SafeHandles;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using usblib.HID;

namespace Symelor.Stubs.Hid
{
    /// <summary>
    /// Replacement for the hid.dll, setupapi.dll and kernel32 entry points that HIDManager calls,
    /// answering from the stand-in bus (StandInHidBus) instead of Windows. Installed through the
    /// appSetting usblib.HID.EntryPoints = "Symelor.Stubs.Hid.StandInHidEntryPoints, Symelor.Stubs.Hid"
    /// or in code with NativeMethods.EntryPoints = new StandInHidEntryPoints().
    /// </summary>
    public class StandInHidEntryPoints : IHidEntryPoints
    {
        /// <summary>GUID_DEVINTERFACE_HID, as HidD_GetHidGuid gives it on Windows.</summary>
        public static readonly Guid HidClassGuid = new Guid("4d1e55b2-f16f-11cf-88cb-001111000030");

        private const int StatusSuccess = NativeMethods.HidP.HIDP_STATUS_SUCCESS;
        private const int StatusInvalidPreparsedData = unchecked((int)0xC0110001); // HIDP_STATUS_INVALID_PREPARSED_DATA

        private readonly object _lock = new object();
        private readonly Dictionary<IntPtr, IList<StandInHidDevice>> _infoSets = new Dictionary<IntPtr, IList<StandInHidDevice>>();
        private readonly Dictionary<IntPtr, StandInHidDevice> _preparsed = new Dictionary<IntPtr, StandInHidDevice>();
        private readonly ConditionalWeakTable<SafeHandle, StandInHidDevice> _handles = new ConditionalWeakTable<SafeHandle, StandInHidDevice>();
        private long _nextToken = 0x5100;

        public void HidD_GetHidGuid(out Guid hidGuid)
        {
            hidGuid = HidClassGuid;
        }

        public IntPtr SetupDiGetClassDevs(ref Guid classGuid, string enumerator, IntPtr hwndParent, int flags)
        {
            var devices = classGuid == HidClassGuid ? StandInHidBus.Snapshot() : new List<StandInHidDevice>();
            lock (_lock)
            {
                var token = NewToken();
                _infoSets[token] = devices;
                return token;
            }
        }

        public bool SetupDiEnumDeviceInterfaces(IntPtr deviceInfoSet, int deviceInfoData, ref Guid interfaceClassGuid, uint memberIndex, ref NativeMethods.DeviceInterfaceData deviceInterfaceData)
        {
            var devices = GetInfoSet(deviceInfoSet);
            if (devices == null || memberIndex >= devices.Count || deviceInterfaceData.Size != Marshal.SizeOf(typeof(NativeMethods.DeviceInterfaceData)))
            {
                return false;
            }

            deviceInterfaceData.InterfaceClassGuid = interfaceClassGuid;
            deviceInterfaceData.Flags = 1; // SPINT_ACTIVE
            deviceInterfaceData.Reserved = new IntPtr(memberIndex + 1);
            return true;
        }

        public bool SetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref NativeMethods.DeviceInterfaceData deviceInterfaceData, IntPtr deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData)
        {
            var device = GetInterfaceDevice(deviceInfoSet, deviceInterfaceData);
            if (device == null)
            {
                return false;
            }

            // Size query: as on Windows the call itself fails (insufficient buffer).
            requiredSize = (uint)(4 + 2 * (device.DevicePath.Length + 1));
            return false;
        }

        public bool SetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref NativeMethods.DeviceInterfaceData deviceInterfaceData, ref NativeMethods.DeviceInterfaceDetailData deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData)
        {
            var device = GetInterfaceDevice(deviceInfoSet, deviceInterfaceData);
            // The header size check of SetupAPI: 8 in a 64-bit process, 5 (or 6) in a 32-bit one.
            var size = deviceInterfaceDetailData.Size;
            if (device == null || (size != 8 && size != 5 && size != 6))
            {
                return false;
            }

            deviceInterfaceDetailData.DevicePath = device.DevicePath;
            requiredSize = (uint)(4 + 2 * (device.DevicePath.Length + 1));
            return true;
        }

        public bool SetupDiDestroyDeviceInfoList(IntPtr deviceInfoSet)
        {
            lock (_lock)
            {
                return _infoSets.Remove(deviceInfoSet);
            }
        }

        public SafeFileHandle CreateFile(string fileName, uint desiredAccess, uint shareMode, IntPtr securityAttributes, uint creationDisposition, uint flagsAndAttributes, IntPtr templateFile)
        {
            var device = StandInHidBus.FindByPath(fileName);
            if (device == null)
            {
                return new SafeFileHandle(NativeMethods.InvalidHandleValue, false);
            }

            SafeFileHandle handle;
            if ((desiredAccess & (uint)NativeMethods.eFileAccess.GENERIC_WRITE) != 0)
            {
                // Read/write: a real link to the device, wrapped by HIDManager in a FileStream.
                handle = device.Connect();
            }
            else
            {
                // Query only: a token handle that no stream is built on and nothing needs to close.
                lock (_lock)
                {
                    handle = new SafeFileHandle(NewToken(), false);
                }
            }

            lock (_lock)
            {
                _handles.Remove(handle);
                _handles.Add(handle, device);
            }

            return handle;
        }

        public bool HidD_GetAttributes(SafeHandle hidDeviceObject, ref NativeMethods.HIDD_ATTRIBUTES attributes)
        {
            var device = GetDevice(hidDeviceObject);
            if (device == null || attributes.Size != Marshal.SizeOf(typeof(NativeMethods.HIDD_ATTRIBUTES)))
            {
                return false;
            }

            attributes.VendorID = device.VendorId;
            attributes.ProductID = device.ProductId;
            attributes.VersionNumber = device.VersionNumber;
            return true;
        }

        public bool HidD_GetSerialNumberString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength)
        {
            var device = GetDevice(hidDeviceObject);
            if (device == null || string.IsNullOrEmpty(device.SerialNumber))
            {
                return false;
            }

            return CopyString(device.SerialNumber, buffer, bufferLength);
        }

        public bool HidD_GetProductString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength)
        {
            var device = GetDevice(hidDeviceObject);
            return device != null && CopyString(device.ProductString, buffer, bufferLength);
        }

        public bool HidD_GetPreparsedData(SafeFileHandle hidDeviceObject, out IntPtr preparsedData)
        {
            preparsedData = IntPtr.Zero;
            var device = GetDevice(hidDeviceObject);
            if (device == null)
            {
                return false;
            }

            lock (_lock)
            {
                preparsedData = NewToken();
                _preparsed[preparsedData] = device;
            }

            return true;
        }

        public bool HidD_FreePreparsedData(IntPtr preparsedData)
        {
            lock (_lock)
            {
                return _preparsed.Remove(preparsedData);
            }
        }

        public int HidP_GetCaps(IntPtr preparsedData, out NativeMethods.HidPCaps capabilities)
        {
            StandInHidDevice device;
            lock (_lock)
            {
                _preparsed.TryGetValue(preparsedData, out device);
            }

            capabilities = default(NativeMethods.HidPCaps);
            if (device == null)
            {
                return StatusInvalidPreparsedData;
            }

            capabilities.Usage = 1;
            capabilities.UsagePage = 0xFF00; // vendor-defined
            capabilities.InputReportByteLength = device.InputReportByteLength;
            capabilities.OutputReportByteLength = device.OutputReportByteLength;
            capabilities.Reserved = new ushort[17];
            capabilities.NumberLinkCollectionNodes = 1;
            return StatusSuccess;
        }

        private static bool CopyString(string value, StringBuilder buffer, int bufferLength)
        {
            if (buffer == null)
            {
                return false;
            }

            buffer.Clear();
            buffer.Append(value.Length < bufferLength ? value : value.Substring(0, Math.Max(0, bufferLength - 1)));
            return true;
        }

        private IntPtr NewToken()
        {
            _nextToken += 0x10;
            return new IntPtr(_nextToken);
        }

        private IList<StandInHidDevice> GetInfoSet(IntPtr deviceInfoSet)
        {
            lock (_lock)
            {
                IList<StandInHidDevice> devices;
                return _infoSets.TryGetValue(deviceInfoSet, out devices) ? devices : null;
            }
        }

        private StandInHidDevice GetInterfaceDevice(IntPtr deviceInfoSet, NativeMethods.DeviceInterfaceData data)
        {
            var devices = GetInfoSet(deviceInfoSet);
            var index = data.Reserved.ToInt64() - 1;
            if (devices == null || index < 0 || index >= devices.Count)
            {
                return null;
            }

            return devices[(int)index];
        }

        private StandInHidDevice GetDevice(SafeHandle handle)
        {
            if (handle == null || handle.IsInvalid || handle.IsClosed)
            {
                return null;
            }

            lock (_lock)
            {
                StandInHidDevice device;
                return _handles.TryGetValue(handle, out device) ? device : null;
            }
        }
    }
}
