namespace IDepad.Enums
{
    /// <summary>
    /// Enum representing text font options.
    /// </summary>
    public enum TextFont
    {
        /// <summary>
        /// Arial font.
        /// </summary>
        Arial,

        /// <summary>
        /// Courier font.
        /// </summary>
        Courier,

        /// <summary>
        /// Microsoft Sans Serif font.
        /// </summary>
        MicrosoftSansSerif,

        /// <summary>
        /// Tahoma font.
        /// </summary>
        Tahoma,

        /// <summary>
        /// Times New Roman font.
        /// </summary>
        TimesNewRoman,

        /// <summary>
        /// Verdana font.
        /// </summary>
        Verdana
    }
}
