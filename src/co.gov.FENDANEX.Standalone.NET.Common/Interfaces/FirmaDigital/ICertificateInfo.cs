/*
 * Static contract for creating an X509Store and listing its certificates. Callers reach both
 * through a constrained type parameter.
 */
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.FirmaDigital
{
    public interface ICertificateInfo
    {
        static abstract List<X509Certificate2> GetCertificatesList(X509Store store);

        static abstract X509Store CreateX509Store();
    }
}
