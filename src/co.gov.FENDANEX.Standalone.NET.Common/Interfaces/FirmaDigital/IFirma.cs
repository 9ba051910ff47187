/*
 * Declares one static method that takes certificates and a string and returns bytes. It is reached
 * through a type parameter constrained to IFirma.
 */
using System.Collections.ObjectModel;
using System.Security.Cryptography.X509Certificates;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.FirmaDigital
{
    public interface IFirma
    {
        static abstract byte[] FirmaDigital(Collection<X509Certificate2> netCertificates, string ParaFirma);
    }
}
