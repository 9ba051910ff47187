namespace IDepad.Enums
{
    /// <summary>
    /// Enum representing text alignment options.
    /// </summary>
    public enum TextAlignment
    {
        /// <summary>
        /// Text alignment at the top.
        /// </summary>
        Top,

        /// <summary>
        /// Text alignment at the center.
        /// </summary>
        Center
    }
}
