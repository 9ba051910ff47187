/*
 * Wraps one biometric client. It turns sample bytes or image files into a combined template, and
 * it splits slap images into single fingers. ObtenerTemplate gathers all samples into one subject
 * through the Agregar helpers, then runs quality assessment and template creation together.
 * Segment segments each slap, drops the slaps and builds a template from the separated fingers.
 * Both methods return Base64 and throw when a task status is not Ok.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Neurotec.Biometrics.Client;
using Neurotec.Biometrics;
using Neurotec.IO;
using System.IO;
using Neurotec.Collections;
using Neurotec.Images;
using System.Drawing;
using System.Drawing.Imaging;

namespace Calrilix.Neuro.Funciones
{
    class Motor
    {        
        NTemplate _templateSujeto;
        NBiometricClient _biometricCliente;
        /// <summary>
        /// Replaced at the start of each ObtenerTemplate call and left set afterwards. Segment uses
        /// its own local subject instead.
        /// </summary>
        NSubject _sujeto;
        NImage _imagen;
        /// <summary>
        /// ObtenerTemplate renews _finger, _face and _iris for each dictionary entry. The Agregar
        /// helpers then give that same field object an image and return it.
        /// </summary>
        NFinger _finger;
        NFace _face;
        NIris _iris;        
        byte[] Template;
        
        public Motor()
        {
            _biometricCliente = new NBiometricClient();            
            // Initialize is called only after every setting is applied, so the client starts with
            // this cluster and these matching options.
            _biometricCliente.RemoteConnections.AddToCluster("LocalHost", 25452, 24932);            
            // One client, with these cluster and matching settings, serves every call.
            _biometricCliente.MatchingThreshold = 94;
            _biometricCliente.MatchingFirstResultOnly = true;
            _biometricCliente.MatchingMaximalResultCount = 5;
            _biometricCliente.MatchingWithDetails = true;
            _biometricCliente.MaximalThreadCount = 4;
            _biometricCliente.Initialize();
        }

        public string ObtenerTemplate(Dictionary<MuestraBiometrica, byte[]> MuestrasBiometricas, string path="")
        {
            // One subject holds every entry's sample; each entry gets its own finger, face and iris.
            _sujeto = new NSubject();
            foreach (KeyValuePair<MuestraBiometrica , byte[]> item in MuestrasBiometricas)
            {

                // When path is non-empty, the same file is loaded again for every entry. That
                // image replaces the entry's bytes for fingers and faces, while irises always use
                // their bytes.
                NImage imagen1 = null;
                if(path!=""){
                    imagen1 = NImage.FromFile(path);
                }                
                                
                _finger = new NFinger();
                _face = new NFace();
                _iris = new NIris();

                // All eleven Dedo_ members count as fingers, Dedo_UNK included.
                if (item.Key == MuestraBiometrica.Dedo_DAN || item.Key == MuestraBiometrica.Dedo_DCO
                    || item.Key == MuestraBiometrica.Dedo_DIN || item.Key == MuestraBiometrica.Dedo_DME
                    || item.Key== MuestraBiometrica.Dedo_DPU || item.Key == MuestraBiometrica.Dedo_IAN
                    || item.Key == MuestraBiometrica.Dedo_ICO || item.Key == MuestraBiometrica.Dedo_IIN
                    || item.Key== MuestraBiometrica.Dedo_IME || item.Key == MuestraBiometrica.Dedo_IPU
                    || item.Key == MuestraBiometrica.Dedo_UNK)

                {
                    if (imagen1 != null)
                    {
                        // An image taken from the file gets 500 on both resolution axes before it
                        // becomes a finger. A face loaded from the file keeps its own resolution.
                        imagen1.HorzResolution = 500;
                        imagen1.VertResolution = 500;
                        _sujeto.Fingers.Add(AgregarDedo(imagen1));
                    }
                    else{
                        // The bytes are decoded by ExtraerImagenDeByte, which returns null if
                        // decoding throws. That null then becomes the finger's image.
                        _sujeto.Fingers.Add(AgregarDedo(item.Value));
                    }                    
                    
                }
                if (item.Key == MuestraBiometrica.Iris_IrD || item.Key == MuestraBiometrica.Iris_IrI)
                {
                    _sujeto.Irises.Add(AgregarIris(item.Value));                   
                }
                if (item.Key == MuestraBiometrica.Rostro)
                {
                    if (imagen1 != null)
                    {                        
                        _sujeto.Faces.Add(AgregarRostro(imagen1));
                    }
                    else
                    {
                        _sujeto.Faces.Add(AgregarRostro(item.Value));
                    }
                }                
            }
            // These settings stay on the shared client after this call, so later Segment calls
            // also run with them.
            _biometricCliente.FingersDeterminePatternClass = true;
            _biometricCliente.FingersCalculateNfiq = true;
            _biometricCliente.FacesMaximalYaw = 20.0f;
            _biometricCliente.FacesMaximalRoll = 20.0f;
            _biometricCliente.FacesQualityThreshold = 10;
            _biometricCliente.FingersQualityThreshold = 10;

            // One task assesses quality and creates the template for every finger, face and iris
            // in the subject.
            NBiometricTask task = _biometricCliente.CreateTask(NBiometricOperations.AssessQuality | NBiometricOperations.CreateTemplate, _sujeto);
            _biometricCliente.PerformTask(task);

            if (task.Status != NBiometricStatus.Ok) { throw new Exception("Error Extracción: " + task.Status); }
            
            // The subject's template buffer covers all modalities together and is returned
            // Base64-encoded.
            return Convert.ToBase64String(_sujeto.GetTemplateBuffer().ToArray());
        }

        /// <summary>
        /// Loads an image file and returns it as a JPEG thumbnail.
        /// </summary>
        public byte[] ObtenerImagen(string path)
        {
            NImage imagen1 = NImage.FromFile(path);
            Bitmap bmp = imagen1.ToBitmap();
            byte[] bytImg = null;
            using (MemoryStream ms = new MemoryStream())
            {
                // The resize ignores aspect ratio. A 640×480 source is halved evenly, while a
                // 1000×1000 source is squeezed to 320×240.
                bmp = new Bitmap(bmp, new Size(320, 240));
                bmp.Save(ms, ImageFormat.Jpeg);
                bytImg = ms.ToArray();
            }
            
            return bytImg;
        }

        

        /// <summary>
        /// Each Agregar helper that takes bytes stores the decoded image in _imagen and attaches it
        /// to the current entry's field object, which it returns for the subject's collection.
        /// </summary>
        private NFace AgregarRostro(byte[] rostro)
        {
            _imagen = ExtraerImagenDeByte(rostro);          
            _face.Image = _imagen;
            return _face;
        }
        private NFace AgregarRostro(NImage rostro)
        {           
            _face.Image = rostro;
            return _face;
        }
        private NIris AgregarIris(byte[] iris)
        {
            _imagen = ExtraerImagenDeByte(iris);
            _iris.Image = _imagen;
            return _iris;
        }
        private NFinger AgregarDedo(byte[] dedo)
        {            
            _imagen = ExtraerImagenDeByte(dedo);                                                          
            _finger.Image = _imagen;
            return _finger;
        }
        private NFinger AgregarDedo(NImage dedo)
        {
            _finger.Image = dedo;
            return _finger;
        }
        /// <summary>
        /// Any exception during decoding is caught, and the method returns null instead of an
        /// image.
        /// </summary>
        private NImage ExtraerImagenDeByte(byte[] Imagen)
        {
            
            NImage imagenO = null;
            try
            {
                using (NMemoryStream stream = new NMemoryStream(Imagen))
                {
                    // Position is reset so that reading starts at the first byte of the sample.
                    stream.Position = 0;
                    imagenO = NImage.FromStream(stream);
                }
                
            }
            catch (ArgumentException ex)
            {
                string error = "-" + ex.ToString();
            }
            catch (Exception ex)
            {
                string error = "-" + ex.ToString();
            }
        
            return imagenO;
        }

        /// <summary>
        /// Returns the Base64 template of the separated fingers and fills listdedos with one Base64
        /// JPEG per finger, keyed by MuestraBiometrica.
        /// </summary>
        public string Segment(Dictionary<TipoMuestra, byte[]> Dedos, out Dictionary<MuestraBiometrica, string> listdedos)
        {
            Dictionary<MuestraBiometrica, byte[]> DedosHuella = new Dictionary<MuestraBiometrica, byte[]>();           
            listdedos = new Dictionary<MuestraBiometrica, string>();            
             NSubject formSubject = new NSubject();


            // The task runs once per key on a subject that keeps growing. With keys Rigth and
            // Thumbs, the second task works on a subject that still holds the first slap and the
            // results of its segmentation.
            foreach (TipoMuestra item in Dedos.Keys)
            {
                // Decoding goes through System.Drawing, so each value must be an image format that
                // Bitmap can read, or its constructor throws.
                MemoryStream ms = new MemoryStream(Dedos[item]);
                Bitmap bmp = new Bitmap(ms);
                Neurotec.Images.NImage imagen = Neurotec.Images.NImage.FromBitmap(bmp);

                // Slap images get 500 on both resolution axes, whatever resolution the source data
                // carries.
                imagen.HorzResolution = 500;
                imagen.VertResolution = 500;
                
                if (imagen == null) return "";
               
                NFinger fhuella = new NFinger { Image = imagen };                
                formSubject.Fingers.Add(fhuella);
                // The position tells the client which fingers the slap holds: four right, four
                // left, or both thumbs.
                switch (item)
                {
                    case TipoMuestra.Rigth:  fhuella.Position = NFPosition.PlainRightFourFingers; break;                    
                    case TipoMuestra.Left :  fhuella.Position = NFPosition.PlainLeftFourFingers; break;                    
                    case TipoMuestra.Thumbs: fhuella.Position = NFPosition.PlainThumbs; break;
                    default:
                        break;
                }
                _biometricCliente.FingersDeterminePatternClass = true;
                _biometricCliente.FingersCalculateNfiq = true;
                NBiometricTask taskCreateTemplateF = _biometricCliente.CreateTask(NBiometricOperations.Segment | NBiometricOperations.AssessQuality | NBiometricOperations.CreateTemplate, formSubject);

                _biometricCliente.PerformTask(taskCreateTemplateF);
                // Status is checked after each slap, so the first failing slap throws and later
                // keys are never processed.
                NBiometricStatus statusF1 = taskCreateTemplateF.Status;
                if (statusF1 != NBiometricStatus.Ok) { throw new Exception("Error Extracción: " + statusF1); }
            }

            // The slap entries are removed, leaving the fingers segmented from them.
            foreach (NFinger slap in formSubject.Fingers.Where(f => f.Position == NFPosition.PlainRightFourFingers || f.Position == NFPosition.PlainLeftFourFingers || f.Position == NFPosition.PlainThumbs).ToList())
            {
                // The matches were copied with ToList, so removing them does not change the
                // sequence being enumerated.
                formSubject.Fingers.Remove(slap);
            }

            // A second task runs template creation alone on the subject, which now holds only the
            // separated fingers, so the returned template contains no slap records.
            NBiometricTask taskCreateTemplate = _biometricCliente.CreateTask(NBiometricOperations.CreateTemplate, formSubject);
            _biometricCliente.PerformTask(taskCreateTemplate);
            NBiometricStatus statusBD = taskCreateTemplate.Status;
            if (statusBD != NBiometricStatus.Ok) { throw new Exception("Error Extracción: " + statusBD); }

            foreach (NFinger item in formSubject.Fingers)
            {
                // Left positions map to Dedo_I members and right positions to Dedo_D members. Any
                // other position falls back to Dedo_UNK.
                MuestraBiometrica mb = MuestraBiometrica.Dedo_UNK;
                switch (item.Position)
                {
                    case NFPosition.LeftIndexFinger:  mb = MuestraBiometrica.Dedo_IIN; break; 
                    case NFPosition.LeftMiddleFinger:  mb = MuestraBiometrica.Dedo_ICO; break; 
                    case NFPosition.LeftThumb:  mb = MuestraBiometrica.Dedo_IPU; break; 
                    case NFPosition.LeftRingFinger:  mb = MuestraBiometrica.Dedo_IAN; break; 
                    case NFPosition.LeftLittleFinger:  mb = MuestraBiometrica.Dedo_IME; break; 
                    case NFPosition.RightIndexFinger:  mb = MuestraBiometrica.Dedo_DIN; break; 
                    case NFPosition.RightMiddleFinger:  mb = MuestraBiometrica.Dedo_DCO; break;
                    case NFPosition.RightThumb:  mb = MuestraBiometrica.Dedo_DPU; break; 
                    case NFPosition.RightRingFinger:  mb = MuestraBiometrica.Dedo_DAN; break; 
                    case NFPosition.RightLittleFinger:  mb = MuestraBiometrica.Dedo_DME; break; 
                    default:
                        break;
                }
                using (NMemoryStream stream = new NMemoryStream())                    
                {
                    item.Image.Save(stream, NImageFormat.Jpeg);
                    // Add throws on a repeated key. If two fingers map to the same member, for
                    // example two Dedo_UNK, the method raises an ArgumentException and returns no
                    // template.
                    listdedos.Add(mb, Convert.ToBase64String(stream.ToArray()));                   
                }                
            }                 
            return Convert.ToBase64String(formSubject.GetTemplateBuffer().ToArray());
        }

        
    }
}
