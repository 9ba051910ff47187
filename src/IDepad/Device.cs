/*
 * Wraps two COM objects from the signature pad libraries. Capture records a signature as an image,
 * and AceptAtdp shows a consent text that the signer accepts or declines. Each operation runs its
 * device work inside Utils.Retry, and every attempt first calls GetInformation to confirm a
 * connected device and set Name. AceptAtdp draws screen 1001 and then blocks on a
 * ManualResetEvent. Pad_OnHandleData stores the answer in a shared field and sets that event.
 * Dispose closes and releases the capture object.
 */
using eSign3;
using EPADINKCTRLLib;
using IDepad.Enums;
using IDepad.Interfaces;
using IDepad.Utils;
using System.Runtime.InteropServices;

namespace IDepad
{
    /// <summary>
    /// Represents a device capable of capturing signatures.
    /// </summary>
    public class Device : IDevice
    {
        /// <summary>
        /// This sentence is appended to every consent text, so its length reduces the room left for
        /// the caller's text.
        /// </summary>
        private const string Attention = "Seleccione \"Aceptar (Accept)\" si está de acuerdo o \"Declinar (Decline)\" si no lo está.";

        private esCaptureClass? esCapture;
        public string Name { get; internal set; } = "";
        public string ReasonForSigning { get; set; } = "";
        public int WidthSign { get; set; } = 0;
        public int HeightSign { get; set; } = 0;
        private int _qualitySign = 0;
        /// <summary>
        /// The setter allows 0 to 100 inclusive. A value such as -1 or 101 throws
        /// InvalidQualitySign and keeps the previous value.
        /// </summary>
        public int QualitySign
        {
            get => _qualitySign;
            set
            {
                if (value < 0 || value > 100)
                {
                    throw new DeviceException(ErrorCode.InvalidQualitySign);
                }
                _qualitySign = value;
            }
        }
        public TextAlignment TextAlignment { get; set; } = TextAlignment.Center;
        public TextFont TextFont { get; set; } = TextFont.TimesNewRoman;
        public TextSize TextSize { get; set; } = TextSize.Medium;
        /// <summary>
        /// Number of seconds AceptAtdp waits for a button before it treats the screen as declined.
        /// </summary>
        public int TimeoutAceptAtdp { get; set; } = 60;
        public bool Transparency { get; set; } = false;
        public TypeImage TypeImage { get; set; } = TypeImage.Gif;
        private PadClass? pad;
        /// <summary>
        /// Starts unsignaled, is reset before each consent screen, and is set by Pad_OnHandleData.
        /// </summary>
        private readonly ManualResetEvent _captureWait = new(false);
        /// <summary>
        /// Written by the event handler and read after the wait; a null value is read as declined.
        /// </summary>
        private bool? _lastCaptureAcceptResponse;

        public Device()
        {
            esCapture = new esCaptureClass();
            pad = new PadClass();
            // Subscribing here lets every button event from the pad reach Pad_OnHandleData.
            pad.OnHandleData += Pad_OnHandleData;
        }

        /// <summary>
        /// Captures a signature from the device.
        /// </summary>
        /// <returns>The captured signature response.</returns>
        /// <exception cref="DeviceException">Thrown when the device encounters an error during signature capture.</exception>
        public ICaptureResponse Capture()
        {
            ButtonPressed signatureWasCaptured = ButtonPressed.ButtonPressedCancel;
            try
            {
                // Makes up to three attempts (the first plus 2 retries), 500 ms apart. If all of
                // them fail, Retry throws RetryLimitExceeded, which the filter below lets through
                // unchanged.
                signatureWasCaptured = Utils.Utils.Retry(() =>
                {
                    GetInformation();
                    esCapture!.SignDlgCaption = ReasonForSigning;
                    esCapture.ClearSign();
                    return esCapture.StartSign(ButtonStyle.ButtonStyleOK | ButtonStyle.ButtonStyleCancel | ButtonStyle.ButtonStyleClear, 1);
                }, 2, 500);
            }
            catch (Exception ex) when (ex is not DeviceException)
            {
                throw new DeviceException(ErrorCode.DeviceNotConnected);
            }

            // Any button other than OK ends in CaptureCanceled, and no image is read.
            if (signatureWasCaptured != ButtonPressed.ButtonPressedOK)
            {
                throw new DeviceException(ErrorCode.CaptureCanceled);
            }

            // The enum is passed as its ordinal (Bmp 0, Jpeg 1, Gif 2) and Transparency as 1 or 0.
            // The returned COM array is copied into a byte array.
            byte[] imageSign = esCapture!
                .GetImageBytes(WidthSign, HeightSign, (int)TypeImage, QualitySign, Convert.ToInt32(Transparency))
                .Cast<byte>()
                .ToArray();

            return new CaptureResponse
            {
                DataImage = imageSign,
                HeightSign = HeightSign,
                WidthSign = WidthSign,
                QualitySign = QualitySign,
                Transparency = Transparency,
                TypeImage = TypeImage
            };
        }

        /// <summary>
        /// Shows a consent text on the pad and waits for the signer to accept or decline it.
        /// </summary>
        /// <param name="text">The text to display for acceptance.</param>
        /// <returns>True if the text is accepted; otherwise, false.</returns>
        /// <exception cref="DeviceException">Thrown when the device encounters an error during text acceptance.</exception>
        public bool AceptAtdp(string text)
        {
            // Caps the whole message at 250 characters: caller text, a separator of up to two
            // characters, then Attention.
            int maxLength = 250 - Attention.Length - 2;
            if (text.Length > maxLength)
            {
                // Trimming after the cut can shorten the text further.
                text = text[..maxLength].Trim();
            }

            // Text that already ends with a period gets only a space, so the period is not
            // doubled.
            if (text.EndsWith('.'))
            {
                text += $" {Attention}";
            }
            else
            {
                text += $". {Attention}";
            }

            bool acceptResponse = false;

            try
            {
                acceptResponse = Utils.Utils.Retry(() =>
                {
                    GetInformation();
                    esCapture!.ClearSign();
                    pad!.OpenConnection();
                    pad.Clear(1, 0);

                    esCapture.SetSignAppearanceOptions(0, 0, 0, 0, 0, 0, 0);
                    pad.Light = State.LightON;
                    pad.FontName = (FontNameS)TextFont;
                    pad.TextAlignment = (_TextAlignment)TextAlignment;
                    // Screen id 1001 must match the id that Pad_OnHandleData checks.
                    pad.CreateScreen(ScreenType.SignatureDisplay, ButtonType.ButtonYesNo, text, (FontSize)TextSize, 1001);

                    // Resetting here keeps an earlier Set from releasing this wait at once.
                    _captureWait.Reset();
                    // On timeout the screen is cleared, the light is turned off, and the result is
                    // false.
                    if (!_captureWait.WaitOne(TimeSpan.FromSeconds(TimeoutAceptAtdp)))
                    {
                        esCapture.ClearSign();
                        pad.Light = State.LightOFF;
                        pad.Clear(1, 0);
                        return false;
                    }

                    esCapture.ClearSign();
                    pad.Light = State.LightOFF;
                    pad.Clear(1, 0);
                    return _lastCaptureAcceptResponse ?? false;
                }, 2, 500);
            }
            catch (DeviceException)
            {
                throw;
            }
            catch
            {
                throw new DeviceException(ErrorCode.DeviceNotConnected);
            }

            return acceptResponse;
        }

        /// <summary>
        /// Disposes the resources used by the Device instance.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the resources used by the Device instance.
        /// </summary>
        /// <param name="disposing">Indicates whether the method is called from Dispose or the finalizer.</param>
        protected virtual void Dispose(bool disposing)
        {
            // Runs only through Dispose(); the finalizer path does nothing.
            if (disposing && esCapture != null)
            {
                try
                {
                    // A failure here is ignored so that the COM release below still runs.
                    esCapture.CloseConnection();
                }
                catch { }
                if (Marshal.IsComObject(esCapture)) Marshal.ReleaseComObject(esCapture);
                // Clearing the field makes later operations throw DeviceNotInitialized and makes a
                // second Dispose a no-op.
                esCapture = null;

                // Forces a collection so the released wrapper is finalized now.
                GC.Collect();
                GC.WaitForPendingFinalizers();
            }
        }

        ~Device() => Dispose(false);

        #region helpers-methods

        private void GetInformation()
        {
            if (esCapture is null)
            {
                throw new DeviceException(ErrorCode.DeviceNotInitialized);
            }

            string[] devices = esCapture.GetDevices().Cast<string>().ToArray();
            string? connectedDevice = esCapture.ConnectedDevice;
            if (connectedDevice is null)
            {
                throw new DeviceException(ErrorCode.DeviceNotConnected);
            }

            // The device entry must start with the connected id, and the remainder becomes Name.
            // For example, id "X1" and entry "X1 Pad" give Name "Pad".
            string? name = devices.FirstOrDefault(device => device.StartsWith(connectedDevice))
                ?? throw new DeviceException(ErrorCode.DeviceNotSupported);

            Name = name[connectedDevice.Length..].Trim();
        }

        private void Pad_OnHandleData(int x, int y, int ScreenID, int eventIdRaw)
        {
            EventId eventId = (EventId)eventIdRaw;
            // Events from any other screen are ignored and leave the wait blocked.
            if (ScreenID == 1001)
            {
                // Ok, Yes and Accept mean acceptance. Every other value, including Prev and
                // unknown ids, means decline.
                _lastCaptureAcceptResponse = eventId switch
                {
                    EventId.Ok or
                    EventId.Yes or
                    EventId.Accept => true,
                    EventId.Cancel or
                    EventId.Clear or
                    EventId.No or
                    EventId.Next or
                    EventId.Decline => false,
                    _ => false
                };
                _captureWait.Set();
            }
        }

        /// <summary>
        /// Performs the same steps as one attempt of Capture, without retry or exception mapping.
        /// </summary>
        private ButtonPressed CapturePrivate()
        {
            GetInformation();
            esCapture!.SignDlgCaption = ReasonForSigning;
            esCapture.ClearSign();
            return esCapture.StartSign(
                ButtonStyle.ButtonStyleOK | ButtonStyle.ButtonStyleCancel | ButtonStyle.ButtonStyleClear, 1);
        }

        #endregion
    }
}
