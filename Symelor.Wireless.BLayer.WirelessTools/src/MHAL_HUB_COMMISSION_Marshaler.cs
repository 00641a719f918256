/*
 * Marshals a MHAL_HUB_COMMISSION_EX and its trailing payload bytes between managed and native code
 * through ICustomMarshaler. The interop layer gets one shared instance from GetInstance and calls
 * MarshalManagedToNative to get an unmanaged block. It later passes that block to
 * CleanUpNativeData, which frees it. In both directions the payload sits right after a header the
 * size of MHAL_HUB_COMMISSION.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// This class implements ICustomMarshaler, and can marshal a MHAL_HUB_COMMISSION_EX and all 
    /// its trailing data bytes between managed and native code.
    /// </summary>
    public sealed class MHAL_HUB_COMMISSION_Marshaler : ICustomMarshaler
    {
        private static MHAL_HUB_COMMISSION_Marshaler marshaler = null;

        public static ICustomMarshaler GetInstance(string cookie)
        {
            // The instance is created on the first call and reused after that; the cookie argument
            // is ignored.
            if (marshaler == null)
                marshaler = new MHAL_HUB_COMMISSION_Marshaler();
            return marshaler;
        }

        public object MarshalNativeToManaged(IntPtr pNativeData)
        {
            MHAL_HUB_COMMISSION_EX fmt = new MHAL_HUB_COMMISSION_EX();

            if (fmt.Size > 0)
            {
                // Moves the pointer past the MHAL_HUB_COMMISSION header so the copy starts at the
                // payload bytes.
                pNativeData = new IntPtr(pNativeData.ToInt64() + System.Runtime.InteropServices.Marshal.SizeOf(typeof(MHAL_HUB_COMMISSION)) );

                fmt.data = new byte[fmt.Size];
                System.Runtime.InteropServices.Marshal.Copy(pNativeData, fmt.data, 0, fmt.Size);
            }

            return fmt;
        }

        public IntPtr MarshalManagedToNative(Object ManagedObj)
        {
            MHAL_HUB_COMMISSION_EX fmt = null;
            if (ManagedObj is MHAL_HUB_COMMISSION_EX == false)
                throw new ArgumentException("Specified object is not a WAVEFORMATEX object.", "ManagedObj");
            fmt = (MHAL_HUB_COMMISSION_EX)ManagedObj;

            IntPtr mem = System.Runtime.InteropServices.Marshal.AllocHGlobal(GetNativeDataSize(fmt));
            if (mem == IntPtr.Zero)
                throw new Exception("Unable to allocate memory to marshal ADPCMWAVEFORMAT.");
            if (fmt.Size > 0)
            {
                IntPtr data = new IntPtr(mem.ToInt64() + System.Runtime.InteropServices.Marshal.SizeOf(typeof(MHAL_HUB_COMMISSION)));
                // Copies the smaller of Size and data.Length, so with Size 10 and a 4-byte array
                // only 4 bytes are written.
                System.Runtime.InteropServices.Marshal.Copy(fmt.data, 0, data, Math.Min(fmt.Size, fmt.data.Length));
            }


            return mem;
        }

        public void CleanUpManagedData(Object ManagedObj)
        {
        }

        public int GetNativeDataSize(MHAL_HUB_COMMISSION_EX fmt)
        {
            // The block holds the EX struct's size plus Size payload bytes.
            return System.Runtime.InteropServices.Marshal.SizeOf(typeof(MHAL_HUB_COMMISSION_EX)) + fmt.Size;
        }

        public int GetNativeDataSize()
        {
            return System.Runtime.InteropServices.Marshal.SizeOf(typeof(MHAL_HUB_COMMISSION_EX));
        }

        public void CleanUpNativeData(IntPtr pNativeData)
        {
            // Uses FreeHGlobal, so the pointer must come from the AllocHGlobal in
            // MarshalManagedToNative.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pNativeData);
        }

    } // Class
}
