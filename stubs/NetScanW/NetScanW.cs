// Stand-in for the NetScanW and NetScanWex document scanner SDK. The SDK checks the licence key it
// is given; no key for it can be had, so every key is refused (LICENSE_INVALID), and the unlicensed
// library then reports no valid scanner, no scanner type, no paper and a failed scan, as the SDK
// does before a licensed initialisation.
namespace NetScanW
{
    internal static class Licence
    {
        public const int Invalid = -21;
        public const short ScannerNotFound = -4;
    }

    public class SLibEx
    {
        public int InitLibrary(string license) { return Licence.Invalid; }
        public short IsScannerValid { get { return 0; } }
        public short LastErrorStatus { get; private set; } = Licence.ScannerNotFound;
        public short ScannerType { get { return 0; } }
        public int PressedButton { get { return 0; } }
        public int PaperInTray { get { return 0; } set { } }
        public short Resolution { get; set; }
        public short ScannerColorScheme { get; set; }
        public int ScanHeight { get; set; }
        public int ScanWidth { get; set; }

        public int ScanToFileEx(string fileName)
        {
            LastErrorStatus = Licence.ScannerNotFound;
            return LastErrorStatus;
        }

        public int ResetIntImage() { return 1; }
        public int StopScan() { return 1; }
        public int Clean() { return 1; }
    }

    public class IdData { public int InitLibrary(string license) { return Licence.Invalid; } }
    public class COcr { public int InitLibrary(string license) { return Licence.Invalid; } }

    public class CBarCode
    {
        public int InitLibrary(string license) { return Licence.Invalid; }
        public int StopScan() { return 1; }
    }

    public class CPassport { public int Init(string license) { return Licence.Invalid; } }
    public class CImage { }
    public class MagLib { }
}

namespace NetScanWex
{
    public class CBarCode { }
    public class CImage { }
    public class CPassport { }
    public class IdData { }
    public class MagLib { }
    public class SLibEx { }
}
