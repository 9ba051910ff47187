using System;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos.Excepciones
{
    /// <summary>
    /// Excepción para manejar errores tecnicos de los biometricos.
    /// </summary>
    public class ActiveFendanexException : CommonException
    {
        public ActiveFendanexException()
        {
        }

        // Constructor que acepta un mensaje de error.
        public ActiveFendanexException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Keeps a technical message apart from a message meant for the user.
        /// </summary>
        public ActiveFendanexException(string message, string userMessage)
            : base(message, userMessage)
        {
        }

        // Constructor que acepta un mensaje de error y una excepción interna.
        public ActiveFendanexException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Used by Proveedor with the Spanish text, the inner message and the original exception.
        /// </summary>
        public ActiveFendanexException(string message, string userMessage, Exception inner)
            : base(message, userMessage, inner)
        {
        }
    }
}
