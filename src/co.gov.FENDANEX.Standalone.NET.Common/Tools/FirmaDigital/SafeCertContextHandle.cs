/*
 * Wraps a native certificate context so the runtime frees it with CertFreeCertificateContext once,
 * on dispose or finalization. Values of zero or -1 are treated as invalid and skipped.
 */
using Microsoft.Win32.SafeHandles;
using static co.gov.FENDANEX.Standalone.NET.Common.Utilities.FirmaDigital.Win32;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    /// <summary>
    /// Represents a wrapper class for a certificate context handle
    /// </summary>
    internal class SafeCertContextHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        private SafeCertContextHandle() : base(true) { }

        public SafeCertContextHandle(IntPtr handle) : base(true)
        {
            SetHandle(handle);
        }

        /// <summary>
        /// Null pointer
        /// </summary>
        public static SafeCertContextHandle Null
        {
            get
            {
                return new SafeCertContextHandle(IntPtr.Zero);
            }
        }

        protected override bool ReleaseHandle()
        {
            CertFreeCertificateContext(handle);
            return true;
        }
    }
}
