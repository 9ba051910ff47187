/*
 * Wraps a native certificate store handle so the runtime closes it with CertCloseStore once, on
 * dispose or finalization. Zero and -1 are invalid and skipped.
 */
using Microsoft.Win32.SafeHandles;
using static co.gov.FENDANEX.Standalone.NET.Common.Utilities.FirmaDigital.Win32;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    /// <summary>
    /// Represents a wrapper class for a store handle
    /// </summary>
    internal class SafeStoreHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        private SafeStoreHandle() : base(true) { }

        public SafeStoreHandle(IntPtr handle) : base(true)
        {
            SetHandle(handle);
        }

        /// <summary>
        /// Null pointer
        /// </summary>
        public static SafeStoreHandle Null
        {
            get
            {
                return new SafeStoreHandle(IntPtr.Zero);
            }
        }

        protected override bool ReleaseHandle()
        {
            CertCloseStore(handle, 1);
            return true;
        }
    }
}
