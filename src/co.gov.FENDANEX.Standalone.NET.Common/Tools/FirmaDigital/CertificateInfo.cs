/*
 * Lists the certificates of an X509 certificate store. CreateX509Store returns a store built with
 * the default constructor, which is the current user's personal store. GetCertificatesList opens
 * that store read-only, copies its certificates into a new list and then closes it.
 */
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.FirmaDigital;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    public class CertificateInfo : ICertificateInfo
    {
        public static List<X509Certificate2> GetCertificatesList(X509Store store)
        {
            var certificates = new List<X509Certificate2>();

            // A null store returns null instead of an empty list, so callers must check for null
            // before using the result.
            if (store is null)
            {
                return null;
            }

            store.Open(OpenFlags.ReadOnly);

            certificates.AddRange(store.Certificates.Cast<X509Certificate2>().ToList());

            store.Close();

            return certificates;
        }

        public static X509Store CreateX509Store()
        {
            return new X509Store();
        }
    }
}
