/*
 * Exception for certificate errors. It derives directly from Exception, so a catch for
 * CommonException does not receive it.
 */
using System;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos.Excepciones
{
    public class CetificadoDigitalException : Exception
    {
        public CetificadoDigitalException()
        {
        }

        public CetificadoDigitalException(string message)
            : base(message)
        {
        }

        public CetificadoDigitalException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
