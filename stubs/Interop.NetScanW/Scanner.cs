// Stand-in for the CSSN card-scanner SDK's COM classes (NetScanW.SLibEx, NetScanW.CImage, NetScanWex.SLibEx): they load, but report that no scanner is attached.
using System.Runtime.InteropServices;

namespace NetScanW
{
    /// <summary>Status codes of the stand-in; as with the SDK, any value below 1 is a failure.</summary>
    public static class ScannerStatus
    {
        public const short Success = 1;
        public const short NoScannerAttached = -1;
    }

    /// <summary>
    /// The scanner library. With no scanner attached, IsScannerValid is 0 and every scanner
    /// operation leaves LastErrorStatus at NoScannerAttached (and returns it).
    /// </summary>
    [ComVisible(true), ProgId("NetScanW.SLibEx")]
    public class SLibEx
    {
        public short Resolution { get; set; } = 300;
        public short ScanWidth { get; set; }
        public short ScanHeight { get; set; }
        public short LastErrorStatus { get; set; }
        public short IsScannerValid => 0;
        public short IsNeedCalibration => 0;

        /// <summary>Starts the library for the attached scanner; with none attached it fails.</summary>
        public int InitLibrary(string license)
        {
            LastErrorStatus = ScannerStatus.NoScannerAttached;
            return LastErrorStatus;
        }

        public void CalibrateScanner() => LastErrorStatus = ScannerStatus.NoScannerAttached;

        public int ScanToFile(string FileName)
        {
            LastErrorStatus = ScannerStatus.NoScannerAttached;
            return LastErrorStatus;
        }

        public void Clean() => LastErrorStatus = ScannerStatus.NoScannerAttached;
    }

    /// <summary>The SDK's image-processing component.</summary>
    [ComVisible(true), ProgId("NetScanW.CImage")]
    public class CImage
    {
    }
}

namespace NetScanWex
{
    /// <summary>The extended scanner library: with no scanner attached there is no index to select.</summary>
    [ComVisible(true), ProgId("NetScanWex.SLibEx")]
    public class SLibEx
    {
        public int UnInit() => NetScanW.ScannerStatus.Success;

        public int SetCurrentScannerIndex(int ScannerIndex) => NetScanW.ScannerStatus.NoScannerAttached;
    }
}
