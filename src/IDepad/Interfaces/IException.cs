namespace IDepad.Interfaces
{
    /// <summary>
    /// Interface representing an exception related to device operations in the IDepad library.
    /// </summary>
    public interface IException
    {
        /// <summary>
        /// Gets the error code associated with the exception.
        /// </summary>
        Enums.ErrorCode ErrorCode { get; }
    }
}
