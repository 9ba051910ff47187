/*
 * HidScanner allocates and constructs a native 840-byte sensor in its constructor, keeps the
 * pointer in _sensor, and releases it through Dispose or the finalizer. Most methods pass _sensor
 * to one native function and then call GC.KeepAlive, so the finalizer cannot free the sensor while
 * that call runs. HidCommand overloads pack a 16-bit sub-code and either start a thread and return
 * ECH_WRN_PENDING at once, or forward to a synchronous overload. The second namespace holds
 * module-load exception types and a locked stack of handlers run on domain unload or process exit.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using Com.Torvinix.Hid;

namespace Com.Torvinix {
    public partial class HidScanner : IDisposable {
        /// <summary>
        /// Points at the native sensor built in the constructor; null when allocation failed and
        /// after either release method has run.
        /// </summary>
        unsafe CTorvinixHidSensor* _sensor;

        /// <summary>
        /// Replaced by CaptureSingle only when it receives a non-null callback, so passing null
        /// keeps whichever callback was set before.
        /// </summary>
        private Action<int, byte[], int, int> _capture_callback;
        private Action<byte[], int, int> _preview_callback;
        private Action<byte[], int, int> _auto_on_callback;
        private Action<bool> _finger_on_callback;
        private bool bPreviewEnable;
        private bool bFingerOnEnable;

        public int HidCommand(PacketType pac, Com.Torvinix.Hid.Cmd cmd, int sub_f1, int sub_f2, byte[] cmd_data, byte[] buf_in, out byte[] buf_out, out byte[] echo_data, Action<Com.Torvinix.Hid.Error, byte[]> responder) {
            // sub_f2 becomes the high byte and sub_f1 the low byte: sub_f1 = 7 and sub_f2 = 2 give
            // 0x0207, or 519. Neither is masked, so a sub_f1 above 255 also sets bits in the high
            // byte.
            ushort sub = (ushort)((sub_f2 << 8) | sub_f1);
            // A non-null responder selects the threaded overload, which returns at once; with null
            // the call goes to the overload without a responder, which supplies buf_out and
            // echo_data.
            if (responder != null) {
                return HidCommand(pac, cmd, sub, cmd_data, buf_in, out buf_out, out echo_data, responder);
            }
            else {
                return HidCommand(pac, cmd, sub, cmd_data, buf_in, out buf_out, out echo_data);
            }
        }
        /// <summary>
        /// Same routing as above, but the sub-code is a Sub value cast straight to 16 bits instead
        /// of being built from two bytes.
        /// </summary>
        public int HidCommand(PacketType pac, Com.Torvinix.Hid.Cmd cmd, Com.Torvinix.Hid.Sub sub, byte[] cmd_data, byte[] buf_in, out byte[] buf_out, out byte[] echo_data, Action<Com.Torvinix.Hid.Error, byte[]> responder) {
            if (responder != null) {
                return HidCommand(pac, cmd, (ushort)sub, cmd_data, buf_in, out buf_out, out echo_data, responder);
            }
            else {
                return HidCommand(pac, cmd, (ushort)sub, cmd_data, buf_in, out buf_out, out echo_data);
            }
        }
        /// <summary>
        /// Overloads without a responder; both reduce the sub-code to 16 bits as above and hand the
        /// request to the overload that takes a ushort sub-code and no responder.
        /// </summary>
        public int HidCommand(PacketType pac, Com.Torvinix.Hid.Cmd cmd, int sub_f1, int sub_f2, byte[] cmd_data, byte[] buf_in, out byte[] buf_out, out byte[] echo_data) {
            ushort sub = (ushort)((sub_f2 << 8) | sub_f1);
            return HidCommand(pac, cmd, sub, cmd_data, buf_in, out buf_out, out echo_data);
        }
        public int HidCommand(PacketType pac, Com.Torvinix.Hid.Cmd cmd, Com.Torvinix.Hid.Sub sub, byte[] cmd_data, byte[] buf_in, out byte[] buf_out, out byte[] echo_data) {
            return HidCommand(pac, cmd, (ushort)sub, cmd_data, buf_in, out buf_out, out echo_data);
        }

        /// <summary>
        /// Hands the request to its own thread and returns right away, so a second call made
        /// before that thread runs does not change it.
        /// </summary>
        private int HidCommand(PacketType pac, Com.Torvinix.Hid.Cmd cmd, UInt16 sub, byte[] cmd_data, byte[] buf_in, out byte[] buf_out, out byte[] echo_data, Action<Com.Torvinix.Hid.Error, byte[]> responder) {
            // Out parameters must be assigned before returning; on this path they are always null
            // and no result is returned here.
            buf_out = null;
            echo_data = null;

            // The lambda captures the array references, not copies of their contents, so changes
            // the caller makes to cmd_data or buf_in after this returns may be seen by the thread.
            // It is a foreground thread by default, so a pending command keeps the process alive
            // until it ends.
            Thread th = new System.Threading.Thread(() => HidCommandThread(pac, cmd, sub, cmd_data, buf_in, responder));
            th.Start();

            GC.KeepAlive(this);
            return (int)Com.Torvinix.Hid.Error.ECH_WRN_PENDING;
        }

        public unsafe HidScanner() {
            // The 840 bytes must match the Size of CTorvinixHidSensor. If the allocation returns
            // null, _sensor stays null and the size and type getters return -1.
            CTorvinixHidSensor* sensor = (CTorvinixHidSensor*)vc.cppcli.modopts.NativeMethods.@new(840uL);
            CTorvinixHidSensor* created;
            // handled turns true only once construct returns. If construct throws, the finally
            // block frees the raw 840 bytes with delete, without destructing, and the exception
            // leaves the constructor before _sensor is set.
            bool handled = false;
            try {
                if (sensor != null) {
                    created = vc.cppcli.modopts.NativeMethods.construct(sensor);
                }
                else {
                    created = null;
                }
                handled = true;
            }
            finally {
                if (!handled) {
                    vc.cppcli.modopts.NativeMethods.delete(sensor, 840uL);
                }
            }
            _sensor = created;
            bPreviewEnable = false;
        }

        /// <summary>
        /// Runs only if Dispose() was not called, since Dispose() suppresses finalization; it takes
        /// the disposing = false branch.
        /// </summary>
        ~HidScanner() {
            Dispose(false);
        }

        /// <summary>
        /// Destructs, then frees, the native sensor and clears the pointer, so a second call finds
        /// null and does nothing; ReleaseOnDispose below does the same steps.
        /// </summary>
        private unsafe void ReleaseOnFinalize() {
            CTorvinixHidSensor* sensor = _sensor;
            if (sensor != null) {
                vc.cppcli.modopts.NativeMethods.destruct(sensor);
                vc.cppcli.modopts.NativeMethods.delete(sensor, 840uL);
            }
            _sensor = null;
        }

        private unsafe void ReleaseOnDispose() {
            CTorvinixHidSensor* sensor = _sensor;
            if (sensor != null) {
                vc.cppcli.modopts.NativeMethods.destruct(sensor);
                vc.cppcli.modopts.NativeMethods.delete(sensor, 840uL);
            }
            _sensor = null;
        }
        /// <summary>
        /// Adds the USB and wireless counts, such as 2 + 1 = 3; it does not touch _sensor, so it
        /// works even when no sensor was allocated.
        /// </summary>
        public unsafe int GetDeviceCount() {
            int usbHIDDeviceCount = vc.cppcli.modopts.NativeMethods.HidScanner_GetUSBHIDDeviceCount();
            usbHIDDeviceCount += vc.cppcli.modopts.NativeMethods.HidScanner_GetWirelessHIDDeviceCount();
            GC.KeepAlive(this);
            return usbHIDDeviceCount;
        }
        /// <summary>
        /// Returns -1 when there is no native sensor, otherwise the native width.
        /// </summary>
        public unsafe int GetWidth() {
            CTorvinixHidSensor* sensor = _sensor;
            if (sensor != null) {
                int width = vc.cppcli.modopts.NativeMethods.HidSensor_GetWidth(sensor);
                // KeepAlive after the native call stops this instance from being finalized, and
                // the sensor freed, while native code still uses the pointer read from _sensor.
                GC.KeepAlive(this);
                return width;
            }
            GC.KeepAlive(this);
            return -1;
        }
        public unsafe int GetHeight() {
            CTorvinixHidSensor* sensor = _sensor;
            if (sensor != null) {
                int height = vc.cppcli.modopts.NativeMethods.HidSensor_GetHeight(sensor);
                GC.KeepAlive(this);
                return height;
            }
            GC.KeepAlive(this);
            return -1;
        }
        public unsafe int GetDeviceType() {
            CTorvinixHidSensor* sensor = _sensor;
            if (sensor != null) {
                int deviceType = vc.cppcli.modopts.NativeMethods.HidSensor_GetDeviceType(sensor);
                GC.KeepAlive(this);
                return deviceType;
            }
            GC.KeepAlive(this);
            return -1;
        }

        // capture
        public int CaptureSingle(Action<int, byte[], int, int> callback) {
            // A null callback leaves the one stored by an earlier call in place rather than
            // clearing it.
            if (callback != null) {
                _capture_callback = callback;
            }

            // Returns ECH_WRN_PENDING (111) before the capture runs. The capture result arrives
            // later through the callback, on the worker thread.
            System.Threading.Thread th = new System.Threading.Thread(captureSingleThread);
            // Each call starts its own thread; nothing here waits for an earlier capture thread to
            // finish.
            th.Start();

            GC.KeepAlive(this);
            return (int)Com.Torvinix.Hid.Error.ECH_WRN_PENDING;
        }

        /// <summary>
        /// Clears the preview and finger-on flags first, so they are already false when the native
        /// stop call is made, then returns the native result code.
        /// </summary>
        public unsafe int StopCapture() {
            if (this.bPreviewEnable) {
                this.bPreviewEnable = false;
            }
            if (this.bFingerOnEnable) {
                this.bFingerOnEnable = false;
            }

            int value = vc.cppcli.modopts.NativeMethods.HidSensor_StopCapture(_sensor);
            GC.KeepAlive(this);
            return value;
        }
        /// <summary>
        /// msec is cast to 16 bits, so in an unchecked context values above 65535 wrap: 70000
        /// becomes 4464.
        /// </summary>
        public unsafe int SetCaptureTimeout(int msec) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetCaptureTimeout(_sensor, (ushort)msec);
            GC.KeepAlive(this);
            return value;
        }
        /// <summary>
        /// The level is cast to a byte, so only its low 8 bits reach the device: 300 becomes 44.
        /// The sensitivity, image format, security level and sleep mode setters below cut their
        /// values the same way.
        /// </summary>
        public unsafe int SetLFDLevel(int level) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetLfdLevel(_sensor, (byte)level);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int SetCaptureSensitivity(int level) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetCaptureSensitivity(_sensor, (byte)level);
            GC.KeepAlive(this);
            return value;
        }
        /// <summary>
        /// The flag is sent as the byte 1 for true and 0 for false; SetAutoRotate does the same.
        /// </summary>
        public unsafe int SetExternalTrigger([MarshalAs(UnmanagedType.U1)]bool isOn) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetExternalTrigger(_sensor, isOn ? (byte)1 : (byte)0);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int SetImageFormat(int format) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetImageFormat(_sensor, (byte)format);
            GC.KeepAlive(this);
            return value;
        }
        /// <summary>
        /// Template format here and template size below are cut to 16 bits, so 65537 arrives as 1.
        /// </summary>
        public unsafe int SetTemplateFormat(int format) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetTemplateFormat(_sensor, (ushort)format);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int SetTemplateSize(int size) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetTemplateSize(_sensor, (ushort)size);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int SetSecurityLevel(int level) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetSecurityLevel(_sensor, (byte)level);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int SetAutoRotate([MarshalAs(UnmanagedType.U1)]bool on) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetAutoRotate(_sensor, on ? (byte)1 : (byte)0);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int ResetParameters() {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_ResetParameters(_sensor);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int ExtractFromCapturedImage() {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_ExtractFromCapturedImage(_sensor);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int ExtractFromTransferredImage() {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_ExtractFromTransferImage(_sensor);
            GC.KeepAlive(this);
            return value;
        }
        /// <summary>
        /// Both flags go to the native call as bools, unlike the trigger and rotate setters, which
        /// pass a byte.
        /// </summary>
        public unsafe int ClearBuffer([MarshalAs(UnmanagedType.U1)]bool bImage, [MarshalAs(UnmanagedType.U1)]bool bSent) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_ClearBuffer(_sensor, bImage, bSent);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int ResetDevice() {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_ResetDevice(_sensor);
            GC.KeepAlive(this);
            return value;
        }
        public unsafe int SetSleepMode(int mode) {
            int value = vc.cppcli.modopts.NativeMethods.HidSensor_SetSleepMode(_sensor, (byte)mode);
            GC.KeepAlive(this);
            return value;
        }

        /// <summary>
        /// disposing is true from Dispose() and false from the finalizer; both paths destruct and
        /// free the sensor the same way.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)]bool disposing) {
            if (disposing) {
                ReleaseOnDispose();
            }
            else {
                ReleaseOnFinalize();
            }
        }

        /// <summary>
        /// Releases the sensor, then suppresses finalization so Dispose(false) does not run later;
        /// KeepAlive keeps this reachable until SuppressFinalize has been called.
        /// </summary>
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
            GC.KeepAlive(this);
        }
    }
}

namespace CrtImplementationDetails {
    /// <summary>
    /// Carries the message for a failed module load; the protected constructor rebuilds it from
    /// serialized data.
    /// </summary>
    [Serializable]
    internal class ModuleLoadException : Exception {
        public const string Nested = "A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n";

        protected ModuleLoadException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) {
        }

        public ModuleLoadException(string message, Exception innerException) : base(message, innerException) {
        }

        public ModuleLoadException(string message) : base(message) {
        }
    }

    /// <summary>
    /// Adds a second, nested exception next to the inner one and keeps it across serialization.
    /// </summary>
    [Serializable]
    internal class ModuleLoadExceptionHandlerException : ModuleLoadException {
        private const string formatString = "\n"
                                            + "{0}: {1}\n"
                                            + "--- Start of primary exception ---\n"
                                            + "{2}\n"
                                            + "--- End of primary exception ---\n"
                                            + "\n"
                                            + "--- Start of nested exception ---\n"
                                            + "{3}\n"
                                            + "--- End of nested exception ---\n";

        private Exception nestedException;

        protected ModuleLoadExceptionHandlerException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) {
            // Reads the nested exception under the key "NestedException", the same key
            // GetObjectData writes; changing one key without the other loses the nested exception.
            nestedException = (Exception)info.GetValue("NestedException", typeof(Exception));
        }

        [System.Security.SecurityCritical]
        public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) {
            base.GetObjectData(info, context);
            info.AddValue("NestedException", nestedException, typeof(Exception));
        }

        public ModuleLoadExceptionHandlerException(string message, Exception innerException, Exception nestedException) : base(message, innerException) {
            this.nestedException = nestedException;
        }

        public Exception NestedException {
            get {
                return nestedException;
            }
            set {
                nestedException = value;
            }
        }

        /// <summary>
        /// Slots take the type, message, inner text and nested text; any null part becomes an empty
        /// string and prints as an empty block between its markers.
        /// </summary>
        public override string ToString() {
            string innerToString;
            if (InnerException != null) {
                innerToString = InnerException.ToString();
            }
            else {
                innerToString = String.Empty;
            }

            string nestedToString;
            if (NestedException != null) {
                nestedToString = NestedException.ToString();
            }
            else {
                nestedToString = String.Empty;
            }

            return String.Format(formatString,
                this.GetType(),
                (this.Message != null) ? this.Message : String.Empty,
                (innerToString != null) ? innerToString : String.Empty,
                (nestedToString != null) ? nestedToString : String.Empty);
        }
    }

    /// <summary>
    /// Keeps registered EventHandlers on a stack and runs them on domain unload or process exit.
    /// Stack enumeration is last-in first-out, so handlers run in reverse order of registration.
    /// </summary>
    internal class ModuleUninitializer : System.Collections.Stack {

        private static object locker = new object();
        /// <summary>
        /// Static initializers run in textual order, so locker already exists when this single
        /// instance is created.
        /// </summary>
        internal static ModuleUninitializer _ModuleUninitializer = new ModuleUninitializer();

        [System.Security.SecuritySafeCritical]
        internal void AddHandler(EventHandler handler) {
            bool lockTaken = false;
            try {
                System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
                // Enter sets lockTaken only once the lock is held, so the finally block releases
                // the lock only when it was acquired.
                System.Threading.Monitor.Enter(locker, ref lockTaken);
                System.Runtime.CompilerServices.RuntimeHelpers.PrepareDelegate(handler);
                this.Push(handler);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(locker);
                }
            }
        }

        [System.Security.SecuritySafeCritical]
        private ModuleUninitializer() {
            // The same handler is attached to both events, so it runs once for each of them that
            // is raised.
            EventHandler handler = new EventHandler(SingletonDomainUnload);

            System.AppDomain.CurrentDomain.DomainUnload += handler;
            System.AppDomain.CurrentDomain.ProcessExit += handler;
        }

        [System.Security.SecurityCritical]
        [System.Runtime.ConstrainedExecution.PrePrepareMethod]
        private void SingletonDomainUnload(object source, EventArgs arguments) {
            bool lockTaken = false;
            try {
                System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
                System.Threading.Monitor.Enter(locker, ref lockTaken);
                // Handlers run while the lock is held, so AddHandler on another thread waits until
                // the walk ends.
                foreach (EventHandler handler in this) {
                    handler(source, arguments);
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(locker);
                }
            }
        }
    }
}
