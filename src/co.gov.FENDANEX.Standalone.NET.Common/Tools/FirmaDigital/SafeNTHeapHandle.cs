/*
 * Owns a block of unmanaged memory and frees it with Marshal.FreeHGlobal once, on dispose or
 * finalization, skipping zero and -1.
 */
using Microsoft.Win32.SafeHandles;
using System.Runtime.InteropServices;
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    /// <summary>
    /// Represents a wrapper class for an NT heap handle
    /// </summary>
    internal class SafeNTHeapHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        private SafeNTHeapHandle() : base(true) { }

        public SafeNTHeapHandle(IntPtr handle) : base(true)
        {
            SetHandle(handle);
        }

        /// <summary>
        /// Null pointer
        /// </summary>
        public static SafeNTHeapHandle Null
        {
            get
            {
                return new SafeNTHeapHandle(IntPtr.Zero);
            }
        }

        /// <summary>
        /// FreeHGlobal only accepts memory from Marshal.AllocHGlobal, so wrapped pointers must come
        /// from there.
        /// </summary>
        protected override bool ReleaseHandle()
        {
            Marshal.FreeHGlobal(handle);
            return true;
        }
    }
}
