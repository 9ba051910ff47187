using IDepad.Enums;

namespace IDepad.Interfaces
{
    /// <summary>
    /// Interface representing a device capable of capturing signatures and showing consent text for acceptance.
    /// </summary>
    public interface IDevice : IDisposable
    {
        /// <summary>
        /// Gets the name of the connected device.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets or sets the reason for signing, which is displayed to the user during signature capture.
        /// </summary>
        string ReasonForSigning { get; set; }

        /// <summary>
        /// Gets or sets the width of the captured signature in pixels.
        /// </summary>
        int WidthSign { get; set; }

        /// <summary>
        /// Gets or sets the height of the captured signature in pixels.
        /// </summary>
        int HeightSign { get; set; }

        /// <summary>
        /// Gets or sets the quality of the captured signature image.
        /// </summary>
        int QualitySign { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the signature image contains transparency.
        /// </summary>
        bool Transparency { get; set; }

        /// <summary>
        /// Gets or sets the image format in which the signature is captured.
        /// </summary>
        TypeImage TypeImage { get; set; }

        /// <summary>
        /// Gets or sets the alignment of the text displayed during acceptance.
        /// </summary>
        TextAlignment TextAlignment { get; set; }

        /// <summary>
        /// Gets or sets the font used for the text displayed during acceptance.
        /// </summary>
        TextFont TextFont { get; set; }

        /// <summary>
        /// Gets or sets the size of the text displayed during acceptance.
        /// </summary>
        TextSize TextSize { get; set; }

        /// <summary>
        /// Captures a signature from the device.
        /// </summary>
        /// <returns>An instance of <see cref="ICaptureResponse"/> containing the captured signature and related information.</returns>
        ICaptureResponse Capture();

        /// <summary>
        /// Shows the given text on the device and waits for the user to accept or decline it.
        /// </summary>
        /// <param name="text">The text to be accepted.</param>
        /// <returns>True if the text is accepted; otherwise, false.</returns>
        bool AceptAtdp(string text);
    }
}
