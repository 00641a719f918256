/*
 * Holds the identifying values and report sizes of one HID device as they were read while listing
 * devices, and exposes them as read-only properties. Only the internal constructor sets the
 * values, so code outside the assembly gets these objects from the manager's listing call and
 * cannot create or change them.
 */
namespace usblib.HID
{
    //**************************************************
    // デバイス情報セット
    //**************************************************

    /// <summary>
    /// HID情報セットクラス
    /// </summary>
    public class HIDInfoSet
    {
        /// <summary>デバイスパス</summary>
        public string DevicePath{get; private set;}
        /// <summary>ベンダーID</summary>
        public ushort VenderID{get; private set;}
        /// <summary>プロダクトID</summary>
        public ushort ProductID{get; private set;}
        /// <summary>バージョン番号</summary>
        public ushort VersionNumber{get; private set;}
        /// <summary>シリアルナンバー</summary>
        public string SerialNumber{get; private set;}
        /// <summary>プロダクト名</summary>
        public string ProductString{get; private set;}
        /// <summary>入力レポートバイト長</summary>
        public ushort InputReportByteLength { get; private set; }
        /// <summary>出力レポートバイト長</summary>
        public ushort OutputReportByteLength { get; private set; }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        private HIDInfoSet(){}

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="devicePath">デバイスパス</param>
        /// <param name="vid">ベンダーID</param>
        /// <param name="pid">プロダクトID</param>
        /// <param name="versionNumber">バージョン番号</param>
        /// <param name="serialNumber">シリアルナンバー</param>
        /// <param name="productString">プロダクト名</param>
        /// <param name="inputReportByteLength">入力レポートバイト長</param>
        /// <param name="outputReportByteLength">出力レポートバイト長</param>
        internal HIDInfoSet(
            string devicePath, 
            ushort vid, 
            ushort pid, 
            ushort versionNumber, 
            string serialNumber, 
            string productString, 
            ushort inputReportByteLength, 
            ushort outputReportByteLength)
        {
            // The path is the one used to open the device during listing, and it can be passed to
            // the connect call to open the same device for reading and writing.
            DevicePath = devicePath;
            VenderID = vid;
            ProductID = pid;
            VersionNumber = versionNumber;
            // When the manager's listing call builds the set, the serial number is an empty string
            // if the device did not return one. The product name is never empty for that reason,
            // because a device whose name cannot be read is dropped from the list.
            SerialNumber = serialNumber;
            ProductString = productString;
            // Both report lengths are zero when the device capabilities could not be read, so a
            // zero here does not mean the device has no reports.
            InputReportByteLength = inputReportByteLength;
            OutputReportByteLength = outputReportByteLength;
        }
    }
}
