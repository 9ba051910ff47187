using IDepad.Enums;
using IDepad.Interfaces;

namespace IDepad
{
    /// <summary>
    /// Represents an exception related to device operations in the IDepad library.
    /// </summary>
    public class DeviceException : Exception, IException
    {
        /// <summary>
        /// Gets the error code associated with the exception.
        /// </summary>
        public ErrorCode ErrorCode { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="DeviceException"/> class with the specified error code.
        /// </summary>
        /// <param name="errorCode">The error code associated with the exception.</param>
        public DeviceException(ErrorCode errorCode) : base(errorCode.GetDescription())
        {
            // Because the message comes from the code's Description, the message and ErrorCode
            // always match.
            ErrorCode = errorCode;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DeviceException"/> class with the specified error code and inner exception.
        /// </summary>
        /// <param name="errorCode">The error code associated with the exception.</param>
        /// <param name="innerException">The inner exception.</param>
        public DeviceException(ErrorCode errorCode, Exception innerException) : base(errorCode.GetDescription(), innerException)
        {
            ErrorCode = errorCode;
        }

        /// <summary>
        /// Returns a string representation of the exception, including the error code.
        /// </summary>
        /// <returns>A string representation of the exception.</returns>
        public override string ToString()
        {
            // The numeric code is placed first, so logs show values such as -20001 even where the
            // message text is generic.
            return $"ErrorCode: {(int)ErrorCode}, {base.ToString()}";
        }
    }
}
