using System;

namespace IDepad.Enums
{
    /// <summary>
    /// Enum representing the various event identifiers for user interactions.
    /// </summary>
    internal enum EventId
    {
        /// <summary>
        /// Event identifier for the "Ok" action.
        /// </summary>
        Ok = 1,

        /// <summary>
        /// Event identifier for the "Cancel" action.
        /// </summary>
        Cancel = 2,

        /// <summary>
        /// Event identifier for the "Clear" action.
        /// </summary>
        Clear = 3,

        /// <summary>
        /// Event identifier for the "Yes" action.
        /// </summary>
        Yes = 4,

        /// <summary>
        /// Event identifier for the "No" action.
        /// </summary>
        No = 5,

        /// <summary>
        /// Event identifier for the "Previous" action.
        /// </summary>
        Prev = 6,

        /// <summary>
        /// Event identifier for the "Next" action.
        /// </summary>
        Next = 7,

        /// <summary>
        /// Event identifier for the "Accept" action.
        /// </summary>
        Accept = 8,

        /// <summary>
        /// Event identifier for the "Decline" action.
        /// </summary>
        Decline = 9
    }
}
