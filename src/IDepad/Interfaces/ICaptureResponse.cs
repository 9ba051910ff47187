using IDepad.Enums;

namespace IDepad.Interfaces
{
    /// <summary>
    /// Interface representing the response from a signature capture operation.
    /// </summary>
    public interface ICaptureResponse : IDisposable
    {
        /// <summary>
        /// Gets the image data of the captured signature.
        /// </summary>
        byte[] DataImage { get; }

        /// <summary>
        /// Gets the width of the captured signature image in pixels.
        /// </summary>
        int WidthSign { get; }

        /// <summary>
        /// Gets the height of the captured signature image in pixels.
        /// </summary>
        int HeightSign { get; }

        /// <summary>
        /// Gets the quality of the captured signature image.
        /// </summary>
        int QualitySign { get; }

        /// <summary>
        /// Gets a value indicating whether the signature image contains transparency.
        /// </summary>
        bool Transparency { get; }

        /// <summary>
        /// Gets the type of image format used for the captured signature.
        /// </summary>
        TypeImage TypeImage { get; }
    }
}
