/*
 * Wraps a native cryptographic message handle so the runtime closes it with CryptMsgClose once, on
 * dispose or finalization, skipping zero and -1 as invalid.
 */
using Microsoft.Win32.SafeHandles;
using static co.gov.FENDANEX.Standalone.NET.Common.Utilities.FirmaDigital.Win32;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    /// <summary>
    /// Represents a wrapper class for a message handle
    /// </summary>
    internal class SafeMsgHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        /// <summary>
        /// Parameterless constructor used by the interop marshaler when a native call returns this
        /// type.
        /// </summary>
        private SafeMsgHandle() : base(true) { }

        public SafeMsgHandle(IntPtr handle) : base(true)
        {
            SetHandle(handle);
        }

        /// <summary>
        /// Null pointer
        /// </summary>
        public static SafeMsgHandle Null
        {
            get
            {
                return new SafeMsgHandle(IntPtr.Zero);
            }
        }

        protected override bool ReleaseHandle()
        {
            CryptMsgClose(handle);
            return true;
        }
    }
}
