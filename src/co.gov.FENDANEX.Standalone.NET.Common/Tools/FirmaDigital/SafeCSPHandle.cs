/*
 * Wraps a native CSP context handle so the runtime calls CryptReleaseContext on it once, on
 * dispose or finalization. Zero and -1 count as invalid and are never released.
 */
using Microsoft.Win32.SafeHandles;
using static co.gov.FENDANEX.Standalone.NET.Common.Utilities.FirmaDigital.Win32;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    /// <summary>
    /// Represents a wrapper class for a CSP handle
    /// </summary>
    internal class SafeCSPHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        /// <summary>
        /// Parameterless constructor used by the interop marshaler to fill in a handle returned by
        /// a native call.
        /// </summary>
        private SafeCSPHandle() : base(true) { }

        public SafeCSPHandle(IntPtr handle) : base(true)
        {
            SetHandle(handle);
        }

        /// <summary>
        /// Null pointer
        /// </summary>
        public static SafeCSPHandle Null
        {
            get
            {
                return new SafeCSPHandle(IntPtr.Zero);
            }
        }

        protected override bool ReleaseHandle()
        {
            CryptReleaseContext(handle, 0);
            return true;
        }
    }

}
