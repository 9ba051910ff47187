using System.ComponentModel;

namespace IDepad.Enums
{
    /// <summary>
    /// Enum representing various error codes that can occur within the device operations.
    /// </summary>
    public enum ErrorCode
    {
        /// <summary>
        /// Error code indicating that no device is connected.
        /// </summary>
        [Description("The device is not connected.")]
        DeviceNotConnected = -20001,

        /// <summary>
        /// Error code indicating that the capture operation was canceled.
        /// </summary>
        [Description("The capture operation was canceled.")]
        CaptureCanceled = -20002,

        /// <summary>
        /// Error code indicating that the device is not initialized.
        /// </summary>
        [Description("The device is not initialized.")]
        DeviceNotInitialized = -20003,

        /// <summary>
        /// Error code indicating that the device is not supported.
        /// </summary>
        [Description("The device is not supported.")]
        DeviceNotSupported = -20004,

        /// <summary>
        /// Error code indicating that the QualitySign value is invalid.
        /// </summary>
        [Description("The QualitySign value must be between 0 and 100.")]
        InvalidQualitySign = -20005,

        /// <summary>
        /// Error code indicating that the retry limit was exceeded.
        /// </summary>
        [Description("Retry limit exceeded when attempting to initialize the device.")]
        RetryLimitExceeded = -20006,
    }

    /// <summary>
    /// Provides extension methods for <see cref="ErrorCode"/>.
    /// </summary>
    public static class ErrorCodeExtensions
    {
        /// <summary>
        /// Gets the description associated with the specified error code.
        /// </summary>
        /// <param name="errorCode">The error code.</param>
        /// <returns>The description of the error code.</returns>
        public static string GetDescription(this ErrorCode errorCode)
        {
            // GetField returns null for a value that has no named member, such as a cast integer,
            // so the code falls back to ToString, which returns the number as text.
            var field = errorCode.GetType().GetField(errorCode.ToString());
            if (field != null)
            {
                // Only the first Description attribute is used, and inherit is false because enum
                // fields have no base members.
                var attributes = (DescriptionAttribute[])field.GetCustomAttributes(typeof(DescriptionAttribute), false);
                if (attributes.Length > 0)
                {
                    return attributes[0].Description;
                }
            }
            // A member with no Description returns its name, so adding a code without the
            // attribute still gives a readable message.
            return errorCode.ToString();
        }
    }
}
