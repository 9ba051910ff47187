/*
 * Exposes the biometric engine through IFuncionesNeuro. Construction requests the licence and then
 * builds a single Motor. Each method passes its arguments straight to that Motor, so every call
 * shares one biometric client.
 */
using System.Collections.Generic;

namespace Calrilix.Neuro.Funciones
{
    public class FuncionesNeuro:IFuncionesNeuro
    {
        private Motor motor;
        public FuncionesNeuro()
        {
            Licencia.getLicense();
            motor = new Motor();
        }

        public string CreaNTemplate(Dictionary<MuestraBiometrica, byte[]> MuestrasBiometricas, string path=""){            
            return motor.ObtenerTemplate(MuestrasBiometricas,path);
        }

        /// <summary>
        /// DedosIMg is created and filled inside Motor.Segment, one Base64 JPEG per separated
        /// finger.
        /// </summary>
        public string  SplitFingers(Dictionary<TipoMuestra, byte[]> Dedos
            , out Dictionary<MuestraBiometrica, string> DedosIMg)
        {
            return motor.Segment(Dedos, out DedosIMg);
        }
        public byte[] ObtenerImagen(string path = "")
        {
            return motor.ObtenerImagen(path);
        }
    }
}
