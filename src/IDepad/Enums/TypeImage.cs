namespace IDepad.Enums
{
    /// <summary>
    /// Enum representing image format options.
    /// </summary>
    public enum TypeImage
    {
        /// <summary>
        /// BMP image format.
        /// </summary>
        Bmp,

        /// <summary>
        /// JPEG image format.
        /// </summary>
        Jpeg,

        /// <summary>
        /// GIF image format.
        /// </summary>
        Gif
    }
}
