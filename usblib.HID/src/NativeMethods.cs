using Microsoft.Win32.SafeHandles;
using System;
using System.Configuration;
using System.Runtime.InteropServices;
using System.Text;

namespace usblib.HID
{
    /// <summary>
    /// The entry points of hid.dll, setupapi.dll and kernel32.dll that HIDManager calls. A
    /// replacement for all of them (for a machine without those DLLs) implements this interface
    /// and is installed through NativeMethods.EntryPoints.
    /// </summary>
    public interface IHidEntryPoints
    {
        void HidD_GetHidGuid(out Guid hidGuid);
        IntPtr SetupDiGetClassDevs(ref Guid classGuid, string enumerator, IntPtr hwndParent, int flags);
        bool SetupDiEnumDeviceInterfaces(IntPtr deviceInfoSet, int deviceInfoData, ref Guid interfaceClassGuid, uint memberIndex, ref NativeMethods.DeviceInterfaceData deviceInterfaceData);
        bool SetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref NativeMethods.DeviceInterfaceData deviceInterfaceData, IntPtr deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData);
        bool SetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref NativeMethods.DeviceInterfaceData deviceInterfaceData, ref NativeMethods.DeviceInterfaceDetailData deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData);
        bool SetupDiDestroyDeviceInfoList(IntPtr deviceInfoSet);
        SafeFileHandle CreateFile(string fileName, uint desiredAccess, uint shareMode, IntPtr securityAttributes, uint creationDisposition, uint flagsAndAttributes, IntPtr templateFile);
        bool HidD_GetAttributes(SafeHandle hidDeviceObject, ref NativeMethods.HIDD_ATTRIBUTES attributes);
        bool HidD_GetSerialNumberString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength);
        bool HidD_GetProductString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength);
        bool HidD_GetPreparsedData(SafeFileHandle hidDeviceObject, out IntPtr preparsedData);
        bool HidD_FreePreparsedData(IntPtr preparsedData);
        int HidP_GetCaps(IntPtr preparsedData, out NativeMethods.HidPCaps capabilities);
    }

    /// <summary>
    /// The project's P/Invoke class: the Windows HID, SetupAPI and kernel32 declarations and
    /// structures that HIDManager calls. Each call goes through EntryPoints, which is the Windows
    /// DLLs (Win32) unless a replacement is installed: by code (NativeMethods.EntryPoints = ...)
    /// or by the appSetting "usblib.HID.EntryPoints" naming a type that implements
    /// IHidEntryPoints ("Namespace.Type, Assembly"). HIDManager itself does not change.
    /// </summary>
    public static class NativeMethods
    {
        public const string EntryPointsSetting = "usblib.HID.EntryPoints";

        public static readonly IntPtr InvalidHandleValue = new IntPtr(-1);

        private static readonly object EntryPointsLock = new object();
        private static IHidEntryPoints _entryPoints;

        /// <summary>
        /// The implementation the calls go to. Read once from the appSetting on first use; a
        /// setting that names no loadable type throws on first use, so a mistyped name shows.
        /// </summary>
        public static IHidEntryPoints EntryPoints
        {
            get
            {
                lock (EntryPointsLock)
                {
                    if (_entryPoints == null)
                    {
                        _entryPoints = LoadConfiguredEntryPoints() ?? new Win32();
                    }

                    return _entryPoints;
                }
            }
            set
            {
                lock (EntryPointsLock)
                {
                    _entryPoints = value;
                }
            }
        }

        private static IHidEntryPoints LoadConfiguredEntryPoints()
        {
            var typeName = ConfigurationManager.AppSettings[EntryPointsSetting];
            if (string.IsNullOrWhiteSpace(typeName))
            {
                return null;
            }

            var type = Type.GetType(typeName.Trim(), true);
            return (IHidEntryPoints)Activator.CreateInstance(type);
        }

        #region Constants and structures

        [Flags]
        public enum eDevice : int
        {
            DigcfPresent = 0x02,
            DigcfDeviceInterface = 0x10,
        }

        [Flags]
        public enum eFileAccess : uint
        {
            GENERIC_READ = 0x80000000,
            GENERIC_WRITE = 0x40000000,
        }

        [Flags]
        public enum eFileShare : uint
        {
            FILE_SHARE_READ = 0x00000001,
            FILE_SHARE_WRITE = 0x00000002,
        }

        public enum eCreationDisposition : uint
        {
            OPEN_EXISTING = 3,
        }

        [Flags]
        public enum eFileFlag : uint
        {
            FILE_FLAG_OVERLAPPED = 0x40000000,
        }

        /// <summary>
        /// NTSTATUS values returned by the HidP_ functions.
        /// </summary>
        public static class HidP
        {
            public const int HIDP_STATUS_SUCCESS = 0x00110000;
        }

        /// <summary>SP_DEVICE_INTERFACE_DATA</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct DeviceInterfaceData
        {
            public int Size;
            public Guid InterfaceClassGuid;
            public int Flags;
            public IntPtr Reserved;
        }

        /// <summary>SP_DEVICE_INTERFACE_DETAIL_DATA with room for a 256-character path.</summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Auto)]
        public struct DeviceInterfaceDetailData
        {
            public int Size;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public string DevicePath;
        }

        /// <summary>HIDD_ATTRIBUTES</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct HIDD_ATTRIBUTES
        {
            public int Size;
            public ushort VendorID;
            public ushort ProductID;
            public ushort VersionNumber;
        }

        /// <summary>HIDP_CAPS</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct HidPCaps
        {
            public ushort Usage;
            public ushort UsagePage;
            public ushort InputReportByteLength;
            public ushort OutputReportByteLength;
            public ushort FeatureReportByteLength;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 17)]
            public ushort[] Reserved;
            public ushort NumberLinkCollectionNodes;
            public ushort NumberInputButtonCaps;
            public ushort NumberInputValueCaps;
            public ushort NumberInputDataIndices;
            public ushort NumberOutputButtonCaps;
            public ushort NumberOutputValueCaps;
            public ushort NumberOutputDataIndices;
            public ushort NumberFeatureButtonCaps;
            public ushort NumberFeatureValueCaps;
            public ushort NumberFeatureDataIndices;
        }

        #endregion

        #region Entry points called by HIDManager

        public static void HidD_GetHidGuid(out Guid hidGuid) => EntryPoints.HidD_GetHidGuid(out hidGuid);

        public static IntPtr SetupDiGetClassDevs(ref Guid classGuid, string enumerator, IntPtr hwndParent, int flags)
            => EntryPoints.SetupDiGetClassDevs(ref classGuid, enumerator, hwndParent, flags);

        public static bool SetupDiEnumDeviceInterfaces(IntPtr deviceInfoSet, int deviceInfoData, ref Guid interfaceClassGuid, uint memberIndex, ref DeviceInterfaceData deviceInterfaceData)
            => EntryPoints.SetupDiEnumDeviceInterfaces(deviceInfoSet, deviceInfoData, ref interfaceClassGuid, memberIndex, ref deviceInterfaceData);

        public static bool SetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref DeviceInterfaceData deviceInterfaceData, IntPtr deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData)
            => EntryPoints.SetupDiGetDeviceInterfaceDetail(deviceInfoSet, ref deviceInterfaceData, deviceInterfaceDetailData, deviceInterfaceDetailDataSize, ref requiredSize, deviceInfoData);

        public static bool SetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref DeviceInterfaceData deviceInterfaceData, ref DeviceInterfaceDetailData deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData)
            => EntryPoints.SetupDiGetDeviceInterfaceDetail(deviceInfoSet, ref deviceInterfaceData, ref deviceInterfaceDetailData, deviceInterfaceDetailDataSize, ref requiredSize, deviceInfoData);

        public static bool SetupDiDestroyDeviceInfoList(IntPtr deviceInfoSet) => EntryPoints.SetupDiDestroyDeviceInfoList(deviceInfoSet);

        public static SafeFileHandle CreateFile(string fileName, uint desiredAccess, uint shareMode, IntPtr securityAttributes, uint creationDisposition, uint flagsAndAttributes, IntPtr templateFile)
            => EntryPoints.CreateFile(fileName, desiredAccess, shareMode, securityAttributes, creationDisposition, flagsAndAttributes, templateFile);

        public static bool HidD_GetAttributes(SafeHandle hidDeviceObject, ref HIDD_ATTRIBUTES attributes) => EntryPoints.HidD_GetAttributes(hidDeviceObject, ref attributes);

        public static bool HidD_GetSerialNumberString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength)
            => EntryPoints.HidD_GetSerialNumberString(hidDeviceObject, buffer, bufferLength);

        public static bool HidD_GetProductString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength)
            => EntryPoints.HidD_GetProductString(hidDeviceObject, buffer, bufferLength);

        public static bool HidD_GetPreparsedData(SafeFileHandle hidDeviceObject, out IntPtr preparsedData)
            => EntryPoints.HidD_GetPreparsedData(hidDeviceObject, out preparsedData);

        /// <summary>
        /// HIDManager passes the pointer by reference; the DLL takes it by value.
        /// </summary>
        public static bool HidD_FreePreparsedData(ref IntPtr preparsedData) => EntryPoints.HidD_FreePreparsedData(preparsedData);

        public static int HidP_GetCaps(IntPtr preparsedData, out HidPCaps capabilities) => EntryPoints.HidP_GetCaps(preparsedData, out capabilities);

        #endregion

        /// <summary>
        /// The Windows DLLs themselves.
        /// </summary>
        public sealed class Win32 : IHidEntryPoints
        {
            [DllImport("hid.dll", EntryPoint = "HidD_GetHidGuid", SetLastError = true)]
            private static extern void NativeHidD_GetHidGuid(out Guid hidGuid);

            [DllImport("setupapi.dll", EntryPoint = "SetupDiGetClassDevs", CharSet = CharSet.Auto, SetLastError = true)]
            private static extern IntPtr NativeSetupDiGetClassDevs(ref Guid classGuid, string enumerator, IntPtr hwndParent, int flags);

            [DllImport("setupapi.dll", EntryPoint = "SetupDiEnumDeviceInterfaces", SetLastError = true)]
            [return: MarshalAs(UnmanagedType.Bool)]
            private static extern bool NativeSetupDiEnumDeviceInterfaces(IntPtr deviceInfoSet, int deviceInfoData, ref Guid interfaceClassGuid, uint memberIndex, ref DeviceInterfaceData deviceInterfaceData);

            [DllImport("setupapi.dll", EntryPoint = "SetupDiGetDeviceInterfaceDetail", CharSet = CharSet.Auto, SetLastError = true)]
            [return: MarshalAs(UnmanagedType.Bool)]
            private static extern bool NativeSetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref DeviceInterfaceData deviceInterfaceData, IntPtr deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData);

            [DllImport("setupapi.dll", EntryPoint = "SetupDiGetDeviceInterfaceDetail", CharSet = CharSet.Auto, SetLastError = true)]
            [return: MarshalAs(UnmanagedType.Bool)]
            private static extern bool NativeSetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref DeviceInterfaceData deviceInterfaceData, ref DeviceInterfaceDetailData deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData);

            [DllImport("setupapi.dll", EntryPoint = "SetupDiDestroyDeviceInfoList", SetLastError = true)]
            [return: MarshalAs(UnmanagedType.Bool)]
            private static extern bool NativeSetupDiDestroyDeviceInfoList(IntPtr deviceInfoSet);

            [DllImport("kernel32.dll", EntryPoint = "CreateFile", CharSet = CharSet.Auto, SetLastError = true)]
            private static extern SafeFileHandle NativeCreateFile(string fileName, uint desiredAccess, uint shareMode, IntPtr securityAttributes, uint creationDisposition, uint flagsAndAttributes, IntPtr templateFile);

            [DllImport("hid.dll", EntryPoint = "HidD_GetAttributes", SetLastError = true)]
            [return: MarshalAs(UnmanagedType.U1)]
            private static extern bool NativeHidD_GetAttributes(SafeHandle hidDeviceObject, ref HIDD_ATTRIBUTES attributes);

            [DllImport("hid.dll", EntryPoint = "HidD_GetSerialNumberString", CharSet = CharSet.Unicode, SetLastError = true)]
            [return: MarshalAs(UnmanagedType.U1)]
            private static extern bool NativeHidD_GetSerialNumberString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength);

            [DllImport("hid.dll", EntryPoint = "HidD_GetProductString", CharSet = CharSet.Unicode, SetLastError = true)]
            [return: MarshalAs(UnmanagedType.U1)]
            private static extern bool NativeHidD_GetProductString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength);

            [DllImport("hid.dll", EntryPoint = "HidD_GetPreparsedData", SetLastError = true)]
            [return: MarshalAs(UnmanagedType.U1)]
            private static extern bool NativeHidD_GetPreparsedData(SafeFileHandle hidDeviceObject, out IntPtr preparsedData);

            [DllImport("hid.dll", EntryPoint = "HidD_FreePreparsedData", SetLastError = true)]
            [return: MarshalAs(UnmanagedType.U1)]
            private static extern bool NativeHidD_FreePreparsedData(IntPtr preparsedData);

            [DllImport("hid.dll", EntryPoint = "HidP_GetCaps", SetLastError = true)]
            private static extern int NativeHidP_GetCaps(IntPtr preparsedData, out HidPCaps capabilities);

            public void HidD_GetHidGuid(out Guid hidGuid) => NativeHidD_GetHidGuid(out hidGuid);
            public IntPtr SetupDiGetClassDevs(ref Guid classGuid, string enumerator, IntPtr hwndParent, int flags) => NativeSetupDiGetClassDevs(ref classGuid, enumerator, hwndParent, flags);
            public bool SetupDiEnumDeviceInterfaces(IntPtr deviceInfoSet, int deviceInfoData, ref Guid interfaceClassGuid, uint memberIndex, ref DeviceInterfaceData deviceInterfaceData) => NativeSetupDiEnumDeviceInterfaces(deviceInfoSet, deviceInfoData, ref interfaceClassGuid, memberIndex, ref deviceInterfaceData);
            public bool SetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref DeviceInterfaceData deviceInterfaceData, IntPtr deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData) => NativeSetupDiGetDeviceInterfaceDetail(deviceInfoSet, ref deviceInterfaceData, deviceInterfaceDetailData, deviceInterfaceDetailDataSize, ref requiredSize, deviceInfoData);
            public bool SetupDiGetDeviceInterfaceDetail(IntPtr deviceInfoSet, ref DeviceInterfaceData deviceInterfaceData, ref DeviceInterfaceDetailData deviceInterfaceDetailData, uint deviceInterfaceDetailDataSize, ref uint requiredSize, IntPtr deviceInfoData) => NativeSetupDiGetDeviceInterfaceDetail(deviceInfoSet, ref deviceInterfaceData, ref deviceInterfaceDetailData, deviceInterfaceDetailDataSize, ref requiredSize, deviceInfoData);
            public bool SetupDiDestroyDeviceInfoList(IntPtr deviceInfoSet) => NativeSetupDiDestroyDeviceInfoList(deviceInfoSet);
            public SafeFileHandle CreateFile(string fileName, uint desiredAccess, uint shareMode, IntPtr securityAttributes, uint creationDisposition, uint flagsAndAttributes, IntPtr templateFile) => NativeCreateFile(fileName, desiredAccess, shareMode, securityAttributes, creationDisposition, flagsAndAttributes, templateFile);
            public bool HidD_GetAttributes(SafeHandle hidDeviceObject, ref HIDD_ATTRIBUTES attributes) => NativeHidD_GetAttributes(hidDeviceObject, ref attributes);
            public bool HidD_GetSerialNumberString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength) => NativeHidD_GetSerialNumberString(hidDeviceObject, buffer, bufferLength);
            public bool HidD_GetProductString(SafeFileHandle hidDeviceObject, StringBuilder buffer, int bufferLength) => NativeHidD_GetProductString(hidDeviceObject, buffer, bufferLength);
            public bool HidD_GetPreparsedData(SafeFileHandle hidDeviceObject, out IntPtr preparsedData) => NativeHidD_GetPreparsedData(hidDeviceObject, out preparsedData);
            public bool HidD_FreePreparsedData(IntPtr preparsedData) => NativeHidD_FreePreparsedData(preparsedData);
            public int HidP_GetCaps(IntPtr preparsedData, out HidPCaps capabilities) => NativeHidP_GetCaps(preparsedData, out capabilities);
        }
    }
}
