// Stand-in for the Neurotec core (Neurotec): objects that wrap a native handle, results, modules,
// types and library information, as the Neurotec Tools wrapper (005) uses them with the native
// NBiometricTools stand-in.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Neurotec
{
    public sealed class HNObject : SafeHandle
    {
        public HNObject() : base(IntPtr.Zero, true) { }
        internal HNObject(IntPtr handle, bool ownsHandle) : base(IntPtr.Zero, ownsHandle) { SetHandle(handle); }
        public override bool IsInvalid { get { return handle == IntPtr.Zero; } }
        protected override bool ReleaseHandle() { Marshal.FreeHGlobal(handle); return true; }
    }

    public static class NResult
    {
        public static int Check(int result)
        {
            if (result < 0) throw new ExternalException("Native call failed with error " + result, result);
            return result;
        }
    }

    public class NObject : IDisposable
    {
        public delegate int GetObjectPlain(out IntPtr hValue);
        public delegate NObject FromHandlePlain(HNObject handle);

        private static readonly Dictionary<GetObjectPlain, FromHandlePlain> types = new Dictionary<GetObjectPlain, FromHandlePlain>();
        private HNObject safeHandle;

        protected NObject() { }
        protected NObject(HNObject handle) { safeHandle = handle; }

        public HNObject SafeHandle { get { return safeHandle ?? (safeHandle = CreateHandle()); } }

        protected virtual HNObject CreateHandle() { throw new InvalidOperationException("The object has no native handle."); }

        public static void RegisterType(GetObjectPlain typeOf, FromHandlePlain fromHandle, Type[] additionalTypes)
        {
            lock (types) types[typeOf] = fromHandle;
        }

        public static T GetObject<T>(GetObjectPlain getter, bool ownsHandle) where T : NObject
        {
            NResult.Check(getter(out IntPtr value));
            var handle = new HNObject(value, ownsHandle);
            return (T)Activator.CreateInstance(typeof(T), System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public, null, new object[] { handle }, null);
        }

        public void Dispose() { safeHandle?.Dispose(); }
    }

    public sealed class NModule : NObject
    {
        private NModule(HNObject handle) : base(handle) { }
        public string Name { get { return Marshal.PtrToStringAnsi(SafeHandle.DangerousGetHandle()); } }
    }

    public sealed class NType : NObject
    {
        private NType(HNObject handle) : base(handle) { }
        public string Name { get { return Marshal.PtrToStringAnsi(SafeHandle.DangerousGetHandle()); } }
    }

    public delegate int NLibraryGetInfo(IntPtr pValue);

    public sealed class NLibraryInfo
    {
        private const int TextLength = 128;
        public string Title { get; private set; }
        public string Product { get; private set; }
        public string Company { get; private set; }
        public string Copyright { get; private set; }
        public Version Version { get; private set; }

        // The native side fills four version numbers, then four texts of 128 bytes.
        public static NLibraryInfo Retrieve(NLibraryGetInfo getInfo)
        {
            IntPtr block = Marshal.AllocHGlobal(16 + 4 * TextLength);
            try
            {
                NResult.Check(getInfo(block));
                string Text(int i) => Marshal.PtrToStringAnsi(block + 16 + i * TextLength);
                return new NLibraryInfo
                {
                    Version = new Version(Marshal.ReadInt32(block, 0), Marshal.ReadInt32(block, 4), Marshal.ReadInt32(block, 8), Marshal.ReadInt32(block, 12)),
                    Title = Text(0), Product = Text(1), Company = Text(2), Copyright = Text(3),
                };
            }
            finally { Marshal.FreeHGlobal(block); }
        }

        public override string ToString() { return Title + " " + Version; }
    }
}
