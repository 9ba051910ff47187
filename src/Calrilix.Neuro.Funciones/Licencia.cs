/*
 * Requests the SDK component licences and caches the outcome as a status string that both methods
 * return. Once a success has been recorded, later calls return it without contacting the licence
 * service again.
 */
using System;
using Neurotec.Licensing;

namespace Calrilix.Neuro.Funciones
{
    public static class Licencia
    {
        static string _status;

        public static string getLicense()
        {
            // Only the exact success text skips the requests, so a null status on the first call,
            // or an earlier failure message, makes every component be requested again.
            if (_status != "Licencia obtenida correctamente")
            {
                string componets = "Biometrics.Standards.Faces,Biometrics.FaceExtraction,Biometrics.FaceMatching,Biometrics.FaceMatchingFast,Biometrics.FingerExtraction,Biometrics.FingerSegmentation,Biometrics.FaceSegmentation,Biometrics.FingerMatching,Images.WSQ,Biometrics.IrisExtraction,Biometrics.IrisMatching,Biometrics.FingerQualityAssessmentBase";

                try
                {
                    // Components are requested one at a time from the local licence service, in
                    // list order.
                    foreach (var item in componets.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        bool partialActivatedLicense = NLicense.ObtainComponents("/local", "5000", item);
                    }

                    _status = "Licencia obtenida correctamente";
                }
                catch (Exception ex)
                {
                    // A failure message starts with a hyphen followed by the exception text. The
                    // first component that throws ends the loop, so later components in the list
                    // are not requested.
                    _status = "-Problema al obtener la licencia " + ex.Message.ToString();
                }
            }
            return _status;
        }

        /// <returns>returna el estado de la licencia</returns>
        public static string releaseLicese() {
            
            return _status;
        }
    }
}
