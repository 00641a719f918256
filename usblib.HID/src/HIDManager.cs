/*
 * Finds the HID devices that are present on Windows and opens one of them for reading and writing.
 * Listing walks the SetupAPI device-interface set for the HID class and opens each interface path
 * read-only. It then reads the attributes, applies an optional vendor and product filter, reads
 * the serial number, product name and report capabilities, and packs these values into info sets.
 * A caller passes one set's device path to the connect call, which returns a FileStream over a
 * read/write handle. A device that fails a step while being listed is skipped and is not reported
 * as an error. Handshake codes for exchanges with a device are also declared here.
 */
using Microsoft.Win32.SafeHandles;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

// Reference:
// https://learn.microsoft.com/ja-jp/windows-hardware/drivers/hid/hidclass-hardware-ids-for-top-level-collections

namespace usblib.HID
{
    //**************************************************
    // UWP HID対応：ハンドシェイク
    //**************************************************

    /// <summary>
    /// ハンドシェイクコード列挙型
    /// </summary>
    public enum eHandShake : int
    {
        STX = 0,
        /// <summary>
        /// ENQ, ACK and NAK take the values of the ASCII control characters with the same names.
        /// </summary>
        ENQ = 0x05, //送信依頼
        ACK = 0x06, //受信完了
        NAK = 0x15, //受信エラー
        BUSY = 0x11, //受信待ち
    }


    //**************************************************
    // HIDマネージャー
    //**************************************************
    public class HIDManager
    {
        /// <summary>
        /// 情報セットリスト取得メソッド
        /// </summary>
        /// <param name="filterVendorID">ベンダーID</param>
        /// <param name="filterProductID">プロダクトID</param>
        public static List<HIDInfoSet>? GetInfoSets(int filterVendorID = 0, int filterProductID = 0)
        {
            // The list is created before any native call, so an exception in the outer block still
            // returns a list. It holds whatever devices were added before the failure.
            List<HIDInfoSet>? results = null;

            try
            {
                results = new List<HIDInfoSet>();

                // Get HID GUID
                Guid hidClassGuid;

                // The HID interface class GUID selects the device set and also filters the
                // interfaces enumerated from it below.
                NativeMethods.HidD_GetHidGuid(out hidClassGuid);

                // Get devices information set
                IntPtr hInfoSet;

                // The Present flag limits the set to devices attached now. The DeviceInterface
                // flag makes it a set of interfaces, which the enumeration and path lookup below
                // require.
                hInfoSet = NativeMethods.SetupDiGetClassDevs(
                    ref hidClassGuid,
                    null,
                    IntPtr.Zero,
                    ((int)(NativeMethods.eDevice.DigcfPresent | NativeMethods.eDevice.DigcfDeviceInterface)));

                // If the set cannot be created, the outer handler catches the exception and an
                // empty list is returned.
                if (NativeMethods.InvalidHandleValue == hInfoSet)
                {
                    throw new Win32Exception();
                }

                NativeMethods.DeviceInterfaceData deviceInterface = new NativeMethods.DeviceInterfaceData();
                // The structure's size must be filled in before enumeration or the native call
                // rejects it. The same instance is reused for every index.
                deviceInterface.Size = Marshal.SizeOf<NativeMethods.DeviceInterfaceData>(deviceInterface);
                int memberIndex = 0;

                // The loop ends when this call returns false, normally once the index passes the
                // last interface.
                while (NativeMethods.SetupDiEnumDeviceInterfaces(hInfoSet, 0, ref hidClassGuid, (uint)memberIndex, ref deviceInterface))
                {
                    // The index is advanced before any work on the device. Because of this, the
                    // continue below and a caught exception both move on to the next interface
                    // instead of retrying the same one.
                    memberIndex++;

                    // An exception for one device, such as a failed attribute or product-name
                    // read, drops only that device, and the loop carries on.
                    try
                    {
                        // Get device path
                        string devicePath = GetDevicePath(hInfoSet, ref deviceInterface);

                        SafeFileHandle readHandle = OpenRead(devicePath);

                        // A device whose read handle could not be opened is left out of the list.
                        if (false == readHandle.IsInvalid) //アクセスできること
                        {
                            NativeMethods.HIDD_ATTRIBUTES attributes = default;
                            GetAttr(readHandle, out attributes);

                            // A filter value of zero matches any device. For example, vendor 0
                            // with product 0x1234 keeps every device with product 0x1234 from any
                            // vendor. Vendor 0x0ABC with product 0 keeps all devices of that
                            // vendor.
                            if ((filterVendorID != 0 && filterVendorID != attributes.VendorID)
                                || (filterProductID != 0 && filterProductID != attributes.ProductID))
                            {
                                continue;
                            }

                            // Get serial number
                            string serialNumber = GetSerialNumber(readHandle);

                            // Get product name
                            string productString = GetName(readHandle);


                            #region GetCapS
                            // If the capabilities cannot be read, both report lengths come back as
                            // zero and the device is still listed.
                            NativeMethods.HidPCaps hidCaps = GetHidCaps(readHandle);

                            #endregion

                            results.Add(new HIDInfoSet(
                                    devicePath,
                                    attributes.VendorID,
                                    attributes.ProductID,
                                    attributes.VersionNumber,
                                    serialNumber,
                                    productString,
                                    hidCaps.InputReportByteLength,
                                    hidCaps.OutputReportByteLength));
                        }
                        else //アクセスできない
                        {
                            if (readHandle.IsClosed == false)
                            {
                                readHandle.Close();
                            }
                        }
                    }
                    catch
                    {

                    }
                }

                // The device information set is released once enumeration ends. If this call
                // fails, the outer handler catches the exception and the devices already collected
                // are still returned.
                if (NativeMethods.SetupDiDestroyDeviceInfoList(hInfoSet) == false)
                {
                    throw new Win32Exception();
                }
            }
            catch
            {

            }

            return results;
        }

        /// <summary>
        /// HIDデバイス接続メソッド
        /// </summary>
        /// <param name="devicePath">デバイスパス</param>
        /// <param name="bufferSize">ファイルストリーム取得時のバッファサイズ</param>
        /// <param name="isAsync">非同期通信フラグ</param>
        public static FileStream? Connect(string devicePath, int bufferSize = 256, bool isAsync = true)
        {
            SafeFileHandle? readWriteHandle = null;
            FileStream? stream = null;


            // Read/Writeアクセスでデバイスに接続する。
            try
            {
                // Read and write sharing lets the device be opened while other handles to it stay
                // open. The overlapped flag is set only when asynchronous use is requested.
                readWriteHandle = NativeMethods.CreateFile(devicePath,
                    (uint)(NativeMethods.eFileAccess.GENERIC_READ | NativeMethods.eFileAccess.GENERIC_WRITE),
                    (uint)(NativeMethods.eFileShare.FILE_SHARE_READ | NativeMethods.eFileShare.FILE_SHARE_WRITE),
                    IntPtr.Zero,
                    (uint)NativeMethods.eCreationDisposition.OPEN_EXISTING,
                    (uint)(isAsync ? NativeMethods.eFileFlag.FILE_FLAG_OVERLAPPED : 0),
                    IntPtr.Zero);

                // The same isAsync value goes to the FileStream, so the stream's I/O mode matches
                // how the handle was opened. The caller owns the returned stream, and disposing it
                // closes the handle.
                return new FileStream(readWriteHandle, FileAccess.ReadWrite, bufferSize, isAsync);
            }
            catch (Exception ex)
            {
                if (stream != null)
                {
                    stream.Close();
                }

                // On failure, such as the FileStream constructor rejecting an invalid handle, the
                // handle is closed before the exception is passed on to the caller.
                if (readWriteHandle != null)
                {
                    if (readWriteHandle.IsClosed == false)
                    {
                        readWriteHandle.Close();
                    }
                }

                throw ex;
            }

        }



        #region 内部専用メソッド

        /// <summary>
        /// HID読み取り用ファイルオープンメソッド
        /// </summary>
        /// <param name="devicePath">デバイスパス</param>
        private static SafeFileHandle OpenRead(string devicePath)
        {
            // Query only access to HID device
            return NativeMethods.CreateFile(devicePath,
                (uint)(NativeMethods.eFileAccess.GENERIC_READ),
                (uint)(NativeMethods.eFileShare.FILE_SHARE_READ | NativeMethods.eFileShare.FILE_SHARE_WRITE),
                IntPtr.Zero,
                (uint)NativeMethods.eCreationDisposition.OPEN_EXISTING,
                ((uint)NativeMethods.eFileFlag.FILE_FLAG_OVERLAPPED),
                IntPtr.Zero);
        }


        /// <summary>
        /// 属性取得メソッド
        /// </summary>
        /// <param name="handle">ファイルハンドル</param>
        /// <param name="attributes">アトリビュート構造体</param>

        private static void GetAttr(SafeHandle handle, out NativeMethods.HIDD_ATTRIBUTES attributes)
        {
            attributes = new NativeMethods.HIDD_ATTRIBUTES();
            // HidD_GetAttributes requires the Size field to hold the structure's byte size before
            // the call.
            attributes.Size = Marshal.SizeOf<NativeMethods.HIDD_ATTRIBUTES>(attributes);
            if (false == NativeMethods.HidD_GetAttributes(handle, ref attributes)) //データ取得失敗
            {
                // The listing loop catches this exception for each device, so a device whose
                // attributes cannot be read is not listed.
                throw new Win32Exception();
            }

            return;
        }

        /// <summary>
        /// プロダクト名取得メソッド
        /// </summary>
        /// <param name="handle">ファイルハンドル</param>
        /// <returns>プロダクト名</returns>
        private static string GetName(SafeFileHandle handle)
        {
            // The product string is read into a builder of 128 characters, and the builder's
            // capacity is passed as the buffer length.
            StringBuilder builderPS = new StringBuilder(128);
            if (false == NativeMethods.HidD_GetProductString(handle, builderPS, builderPS.Capacity))
            {
                // A failure here throws, which removes the device from the listing; a failed
                // serial-number read does not.
                throw new Win32Exception();
            }

            return builderPS.ToString();
        }

        /// <summary>
        /// シリアルナンバー取得メソッド
        /// </summary>
        /// <param name="handle">ファイルハンドル</param>
        /// <returns>シリアルナンバー</returns>
        private static string GetSerialNumber(SafeFileHandle handle)
        {
            StringBuilder builderSN = new StringBuilder(128);
            if (false == NativeMethods.HidD_GetSerialNumberString(handle, builderSN, builderSN.Capacity))
            {
                // A failure yields an empty string instead of an exception, so the device is still
                // listed.
                return string.Empty;
            }

            return builderSN.ToString();
        }

        /// <summary>
        /// HIDケーパビリティ取得メソッド
        /// </summary>
        /// <param name="handle">ファイルハンドル</param>
        /// <returns>ケーパビリティ情報</returns>
        private static NativeMethods.HidPCaps GetHidCaps(SafeFileHandle handle)
        {
            // Zero marks that no preparsed data was obtained, so the finally block frees it only
            // when the native call supplied it.
            IntPtr ptrToPreparsedData = IntPtr.Zero;

            try
            {
                if (NativeMethods.HidD_GetPreparsedData(handle, out ptrToPreparsedData))
                {
                    NativeMethods.HidPCaps hidCaps;

                    // The capabilities are copied out into a struct before the preparsed data is
                    // freed, so the returned value does not depend on that data.
                    if (NativeMethods.HidP_GetCaps(ptrToPreparsedData, out hidCaps) == NativeMethods.HidP.HIDP_STATUS_SUCCESS)
                    {
                        return hidCaps;
                    }
                }

                // If either native call fails, a zeroed structure is returned, which gives report
                // lengths of zero.
                return default;
            }
            catch
            {

            }
            finally
            {
                if (ptrToPreparsedData != IntPtr.Zero)
                {
                    // This runs on every exit path, including the early returns, so preparsed data
                    // obtained in this call is released before the method returns.
                    NativeMethods.HidD_FreePreparsedData(ref ptrToPreparsedData);
                }
            }

            // This line is reached only when the catch block has swallowed an exception.
            return default;
        }


        /// <summary>
        /// デバイスパス取得メソッド
        /// </summary>
        /// <param name="hInfoSet">インターフェイスハンドル</param>
        /// <param name="oInterface">デバイスインターフェイス</param>
        /// <returns>デバイスパス</returns>
        private static string GetDevicePath(IntPtr hInfoSet, ref NativeMethods.DeviceInterfaceData oInterface)
        {
            uint nRequiredSize = 0;
            // The first call passes no buffer and only reports the required size. Its false return
            // is expected and ignored.
            NativeMethods.SetupDiGetDeviceInterfaceDetail(hInfoSet, ref oInterface, IntPtr.Zero, 0, ref nRequiredSize, IntPtr.Zero);
            NativeMethods.DeviceInterfaceDetailData detailData = new NativeMethods.DeviceInterfaceDetailData();
            // Size is the fixed header size the native call expects, not the full buffer length,
            // and it is chosen by the pointer width of the running process.
            detailData.Size = ((Marshal.SizeOf(typeof(IntPtr)) == 8) ? 8 : 5); // value is dependent on platform.
            // The second call fills the structure and passes the size reported by the first call.
            if (false == NativeMethods.SetupDiGetDeviceInterfaceDetail(hInfoSet, ref oInterface, ref detailData, nRequiredSize, ref nRequiredSize, IntPtr.Zero))
            {
                throw new Win32Exception();
            }

            // The returned path is the one that OpenRead and Connect pass to CreateFile.
            return detailData.DevicePath;
        }

        #endregion
    }
}
