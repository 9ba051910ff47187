/*
 * Declares the contract for building templates, segmenting slaps and loading images, plus the
 * enums that label samples.
 */
using System.Collections.Generic;

namespace Calrilix.Neuro.Funciones
{
    public interface IFuncionesNeuro
    {
        string CreaNTemplate(Dictionary<MuestraBiometrica, byte[]> MuestrasBiometricas, string path = "");
        string SplitFingers(Dictionary<TipoMuestra, byte[]> Dedos
            , out Dictionary<MuestraBiometrica, string> DedosIMg);
        byte[] ObtenerImagen(string path = "");

    }

    /// <summary>
    /// Motor.ObtenerTemplate treats every Dedo_ member as a finger, both Iris_ members as irises
    /// and Rostro as a face. Voice matches no branch, so its sample is skipped.
    /// </summary>
    public enum MuestraBiometrica
    {
        Dedo_UNK, 
        Dedo_IME,
        Dedo_IAN,
        Dedo_ICO,
        Dedo_IIN,
        Dedo_IPU,
        Dedo_DPU,
        Dedo_DIN,
        Dedo_DCO,
        Dedo_DAN,
        Dedo_DME,
        Iris_IrD,
        Iris_IrI,
        Rostro,
        Voice,

    }
    /// <summary>
    /// Segment turns each member into a plain slap position.
    /// </summary>
    public enum TipoMuestra
    {

        Rigth,
        Left,
        Thumbs
    
    }
}
