using System;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    /// <summary>
    /// Carries a technical message plus an optional message meant for the end user.
    /// </summary>
    public class CommonException : Exception
    {
        private string _userMessage;
        /// <summary>
        /// Only the constructors that take userMessage set this, so callers can tell an
        /// intentionally set user message from none.
        /// </summary>
        private bool _applyUserMessage;

        /// <summary>Initializes a new instance of the CommonException class.</summary>
        public CommonException() { }

        /// <summary>Initializes a new instance of the CommonException class with a specified error message.</summary>
        /// <param name="message">The message that describes the error.</param>
        public CommonException(string message) : base(message)
        {

        }

        /// <summary>
        /// Here message is the technical text and userMessage is what should be shown to the user.
        /// </summary>
        public CommonException(string message, string userMessage) : base(message)
        {
            _userMessage = userMessage;
            _applyUserMessage = true;
        }

        /// <summary>Initializes a new instance of the CommonException class with a specified error message and an inner exception.</summary>
        /// <param name="message">The message that describes the error.</param>
        /// <param name="inner">The exception that is the cause of the current exception. If the innerException parameter is a null reference (Nothing in Visual Basic), then the current exception is raised in a catch block that handles the inner exception.</param>
        public CommonException(string message, Exception inner) : base(message, inner)
        {

        }

        public CommonException(string message, string userMessage, Exception inner) : base(message, inner)
        {
            _userMessage = userMessage;
            _applyUserMessage = true;
        }

        public bool ApplyUserMessage
        {
            get { return _applyUserMessage; }
        }

        /// <summary>
        /// Null unless one of the userMessage constructors was used.
        /// </summary>
        public string UserMessage
        {
            get { return _userMessage; }
        }
    }
}
