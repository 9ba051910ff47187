using System.Collections.Generic;

namespace Calrilix.Neuro.Funciones
{
    /// <summary>
    /// Facade over Motor; every public call goes through the single Motor created here.
    /// </summary>
    public class FuncionesNeuro:IFuncionesNeuro
    {
        private Motor motor;
        public FuncionesNeuro()
        {
            // The licence is requested before Motor is built, since the client needs the
            // components activated.
            Licencia.getLicense();
            motor = new Motor();
        }

        public string CreaNTemplate(Dictionary<MuestraBiometrica, byte[]> MuestrasBiometricas, string path=""){            
            string Template = motor.ObtenerTemplate(MuestrasBiometricas,path);
            return Template;            
        }

        public string  SplitFingers(Dictionary<TipoMuestra, byte[]> Dedos
            , out Dictionary<MuestraBiometrica, string> DedosIMg)
        {
            DedosIMg = new Dictionary<MuestraBiometrica, string>();
            string template = string.Empty;
            template =  motor.Segment(Dedos, out DedosIMg);
            return template;
        }
        public byte[] ObetnerImagen(string path = "")
        {
            return motor.Obetenerimagen(path);
        }
    }
}
