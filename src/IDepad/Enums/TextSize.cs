namespace IDepad.Enums
{
    /// <summary>
    /// Enum representing text size options.
    /// </summary>
    public enum TextSize
    {
        /// <summary>
        /// Small text size.
        /// </summary>
        Small,

        /// <summary>
        /// Medium text size.
        /// </summary>
        Medium,

        /// <summary>
        /// Large text size.
        /// </summary>
        Large
    }
}
