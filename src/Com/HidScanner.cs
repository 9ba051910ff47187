/*
 * Reserves two opaque blocks of 344 and 840 bytes for native objects.
 */
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 344)]
internal struct CTorvinixHidControl {
}

[StructLayout(LayoutKind.Sequential, Size = 840)]
internal struct CTorvinixHidSensor {
}
