// Stand-in for the ID-scanner SDK (outside code that can't be had): the members Aurora's
// ThirdParty/CSSN classes call. It is a plain "no scanner attached" device: library starts,
// scans and data reads answer with the SDK's invalid-scanner / failure codes and empty text.
namespace NetScanW
{
    internal static class Codes
    {
        // SLIB_ERR_INVALID_SCANNER in Aurora's CSSN module: failures are below 1.
        internal const int InvalidScanner = -1;
    }

    public class SLibEx
    {
        public int LastErrorStatus { get; private set; } = Codes.InvalidScanner;
        public int IsScannerValid { get { return Codes.InvalidScanner; } }
        public int IsNeedCalibration { get { return 0; } }
        public int ScanHeight { get; set; }
        public int ScanWidth { get; set; }
        public int Resolution { get; set; }

        public int InitLibrary(string license) { return Codes.InvalidScanner; }
        public void CalibrateScanner() { LastErrorStatus = Codes.InvalidScanner; }
        public void Clean() { LastErrorStatus = Codes.InvalidScanner; }
        public int ScanToFile(string fileName) { return Codes.InvalidScanner; }
    }

    public class CImage
    {
        public int InitLibrary(string license) { return Codes.InvalidScanner; }
        // IMG_ERR_FILE_OPEN: nothing was scanned, so there is no image to turn.
        public int RotateImage(string source, int angle, int flags, string destination) { return -100; }
    }

    public class IdData
    {
        public int InitLibrary(string license) { return Codes.InvalidScanner; }
        // ID_ERR_STATE_NOT_RECOGNIZED: no card was read.
        public int AutoDetectStateEx(string fileName, ref int imageRotation) { imageRotation = 0; return -15; }
        // ID_ERR_FACE_IMAGE_NOT_FOUND.
        public int GetFaceImage(string source, string destination, int state) { return -14; }
        public int ProcState(string fileName, int state) { return -15; }
        public void RefreshData() { }

        public string NameFirst { get; } = "";
        public string NameMiddle { get; } = "";
        public string NameLast { get; } = "";
        public string DateOfBirth { get; } = "";
        public string license { get; } = "";
        public string Id { get; } = "";
        public string Eyes { get; } = "";
        public string Hair { get; } = "";
        public string Height { get; } = "";
        public string Weight { get; } = "";
        public string Sex { get; } = "";
        public string Address { get; } = "";
        public string Address2 { get; } = "";
        public string Address3 { get; } = "";
        public string Address4 { get; } = "";
        public string Address5 { get; } = "";
        public string City { get; } = "";
        public string County { get; } = "";
        public string State { get; } = "";
        public string Zip { get; } = "";
    }
}

namespace NetScanWex
{
    public class SLibEx
    {
        public int SetCurrentScannerIndex(int index) { return -1; }
        public void UnInit() { }
    }

    public class IdData
    {
        public int RegionSetDetectionSequence(int r1, int r2, int r3, int r4, int r5, int r6, int r7) { return -1; }
    }
}

namespace NetBizCOM
{
    public class CBiz
    {
        public int InitBizLibrary(string license) { return -1; }
        public int ProcessBizCard(string fileName) { return -1; }
        public int GetBizData(int field, int index, ref string value, string fileName) { value = ""; return -1; }
        public void UnInitBizLibrary() { }
    }
}
