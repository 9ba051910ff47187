using System;
using Com.Torvinix.Hid;

namespace Com.Torvinix {
    public partial class HidScanner {
        /// <summary>
        /// Runs the command of a HidCommand call with a responder and hands its result and output
        /// to that responder.
        /// </summary>
        private void HidCommandThread(PacketType pac, Com.Torvinix.Hid.Cmd cmd, UInt16 sub, byte[] cmd_data, byte[] buf_in, Action<Com.Torvinix.Hid.Error, byte[]> responder) {
            byte[] buf_out;
            byte[] echo_data;
            int result = HidCommand(pac, cmd, sub, cmd_data, buf_in, out buf_out, out echo_data);
            if (responder != null) {
                responder((Com.Torvinix.Hid.Error)result, buf_out);
            }
        }

        /// <summary>
        /// Captures one image and hands the result, the image and its size to the capture callback.
        /// </summary>
        private unsafe void captureSingleThread() {
            byte[] image;
            int width;
            int height;
            int result = vc.cppcli.modopts.NativeMethods.HidSensor_CaptureSingle(_sensor, out image, out width, out height);
            GC.KeepAlive(this);
            Action<int, byte[], int, int> callback = _capture_callback;
            if (callback != null) {
                callback(result, image, width, height);
            }
        }

        /// <summary>
        /// Sends one packet to the sensor and waits for its answer: the result, the data it gives
        /// back and the echo of the packet.
        /// </summary>
        private unsafe int HidCommand(PacketType pac, Com.Torvinix.Hid.Cmd cmd, UInt16 sub, byte[] cmd_data, byte[] buf_in, out byte[] buf_out, out byte[] echo_data) {
            int result = vc.cppcli.modopts.NativeMethods.HidSensor_HidCommand(_sensor, pac, cmd, sub, cmd_data, buf_in, out buf_out, out echo_data);
            GC.KeepAlive(this);
            return result;
        }
    }
}
