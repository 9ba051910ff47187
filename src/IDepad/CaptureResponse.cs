using IDepad.Enums;
using IDepad.Interfaces;

namespace IDepad
{
    /// <summary>
    /// Represents the response from a signature capture operation.
    /// </summary>
    public class CaptureResponse : ICaptureResponse
    {
        /// <summary>
        /// Gets the image data of the captured signature.
        /// </summary>
        public byte[] DataImage { get; internal set; } = [];

        /// <summary>
        /// Gets the width of the captured signature image in pixels.
        /// </summary>
        public int WidthSign { get; internal set; } = 0;

        /// <summary>
        /// Gets the height of the captured signature image in pixels.
        /// </summary>
        public int HeightSign { get; internal set; } = 0;

        /// <summary>
        /// Gets the quality of the captured signature image.
        /// </summary>
        public int QualitySign { get; internal set; } = 0;

        /// <summary>
        /// Gets the type of image format used for the captured signature.
        /// </summary>
        public TypeImage TypeImage { get; internal set; } = TypeImage.Gif;

        /// <summary>
        /// Gets a value indicating whether the signature image contains transparency.
        /// </summary>
        public bool Transparency { get; internal set; } = false;

        /// <summary>
        /// Disposes the resources used by the CaptureResponse instance.
        /// </summary>
        public void Dispose()
        {
            // The response holds only managed data, so disposing releases nothing; this only
            // follows the standard dispose pattern.
            Dispose(true);
            // SuppressFinalize has no effect on the work done here, because this type declares no
            // finalizer.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the resources used by the CaptureResponse instance.
        /// </summary>
        /// <param name="disposing">Indicates whether the method is called from Dispose or the finalizer.</param>
        protected virtual void Dispose(bool disposing)
        {
        }
    }
}
