/*
 * Declares two opaque internal structs whose marshalled size comes from StructLayout Size, not
 * from their single long field.
 */
namespace torvinix.util {
    using System.Runtime.InteropServices;

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    internal struct RawRecord
    {
        private long storage;
    };

} // namespace torvinix.util

namespace torvinix.types {
    using System.Runtime.InteropServices;

    /// <summary>
    /// Size pads the struct past its 8-byte field, so marshalling reserves 272 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 272)]
    internal struct SupUsbDeviceInfo
    {
        private long storage;
    }
} // namespace torvinix.types
