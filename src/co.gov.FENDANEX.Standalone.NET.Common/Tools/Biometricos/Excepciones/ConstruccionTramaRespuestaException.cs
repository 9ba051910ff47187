/*
 * Exception for failures while building a response string, with three standard constructors.
 * Unlike ActiveFendanexException, it has no user-message overloads.
 */
using System;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos.Excepciones
{
    public class ConstruccionTramaRespuestaException : Exception
    {
        public ConstruccionTramaRespuestaException()
        {
        }

        public ConstruccionTramaRespuestaException(string message)
            : base(message)
        {
        }

        public ConstruccionTramaRespuestaException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
