/*
 * Runs the BiometrizeUI capture form modally, copies what it captured into this object, and
 * returns a bracket-delimited record as a read-only SecureString. Enrolar reads capture flags from
 * its input and opens the form with them. It then hashes each captured value with SHA-1 and packs
 * person data, finger indexes, reader serial and those hashes into twenty fields.
 * Autenticar_Ciudadano opens the form with fixed flags and packs seven fields. Both append a SHA-1
 * of the whole record as a last field.
 */
using BiometrizeUI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using System.Text;
using System.Security.Cryptography;
using System.Runtime.InteropServices;

namespace CaltaRen
{
    /// <summary>
    /// Each Enrolar or Autenticar_Ciudadano call overwrites the fields it reads from the form, and
    /// fields it does not touch keep values from an earlier call.
    /// </summary>
    public class SolicitantesTramites
    {

        private string _BC2D;

        private string _FIRMA;

        private string _FOTO;

        private string _Huella1;

        private string _Huella2;

        private string _Template;


        public string BC2D
        {
            get
            {
                return this._BC2D;
            }
            set
            {
                this._BC2D = value;
            }
        }



        public string FIRMA
        {
            get
            {
                return this._FIRMA;
            }
            set
            {
                this._FIRMA = value;
            }
        }



        public string FOTO
        {
            get
            {
                return this._FOTO;
            }
            set
            {
                this._FOTO = value;
            }
        }



        public string Huella1
        {
            get
            {
                return this._Huella1;
            }
            set
            {
                this._Huella1 = value;
            }
        }



        public string Huella2
        {
            get
            {
                return this._Huella2;
            }
            set
            {
                this._Huella2 = value;
            }
        }

        private Person Person { get; set; }

        private string FingerReaderSerial { get; set; }
        private int FingerIndex1 { get; set; }
        private int FingerIndex2 { get; set; }

        private string RUNT { get; set; }
        public string Template
        {
            get
            {
                return this._Template;
            }
            set
            {
                this._Template = value;
            }
        }

        public SolicitantesTramites()
        {
            // A blank Person lets Enrolar still format its record when the form returns no person.
            Person = new Person("") { Birthdate = "", Gender = "", LastName1 = "", LastName2 = "", Name1 = "", Name2 = "", RH = "" };
        }
        /// <summary>
        /// Enrola un ciudadano en la demo
        /// </summary>
        public SecureString Enrolar(SecureString INPUT)
        {
            // The input is decoded, stripped of brackets and braces and read one character per
            // flag, so "<1010>" gives 1,0,1,0 and thus true,false,true,false; any nonzero value
            // becomes true.
            string Entrada = ConvertToUnsecureString(INPUT);
            List<int> Variables = stringProcessor(Entrada);
            List<bool> ListaVariables = new List<bool>();
            foreach (int variable in Variables)
            {
                ListaVariables.Add(Convert.ToBoolean(variable));
            }

            // At least four flags are needed, or indexing the list throws; flags past the fourth
            // are ignored.
            BiometrizeUI.Form1 enrol = new BiometrizeUI.Form1(ListaVariables[0], ListaVariables[1], ListaVariables[2], ListaVariables[3]);

            // Application.Run blocks until the form closes, so every read below sees the form's
            // final values.
            Application.Run(enrol);

            Huella1 = (enrol.FingerPrint1 == null ? "" : enrol.FingerPrint1);
            Huella2 = (enrol.FingerPrint2 == null ? "" : enrol.FingerPrint2);
            Template = (enrol.Template == null ? "" : enrol.Template);
            FOTO = (enrol.Photo == null ? "" : enrol.Photo);
            FIRMA = (enrol.Sign == null ? "" : enrol.Sign);
            BC2D = (enrol.BC2D == null ? "" : enrol.BC2D);
            FingerReaderSerial = (enrol.Serial == null ? "" : enrol.Serial);
            FingerIndex1 = enrol.IndexFinger1;
            FingerIndex2 = enrol.IndexFinger2;
            RUNT = enrol.Runt;

            // Hashes use the values with null replaced by empty, so a missing capture still yields
            // the SHA-1 of an empty string.
            byte[] hash_Huella1 = GetHash(Huella1);
            byte[] hash_Huella2 = GetHash(Huella2);
            byte[] hash_template = GetHash(Template);
            byte[] hash_FOTO = GetHash(FOTO);
            byte[] hash_FIRMA = GetHash(FIRMA);
            byte[] hash_BC2D = GetHash(BC2D);
            // FIRMA and FOTO are set back to the form's raw values here, so after this call they
            // can be null even though their hashes came from empty strings.
            FIRMA = enrol.Sign;
            FOTO = enrol.Photo;
            string Mensaje = enrol.Response.ToString();
            // Without a person from the form, the constructor's blank Person, or one kept from an
            // earlier call, supplies the personal fields.
            if (enrol.Person != null)
                Person = enrol.Person;

            string fechaActual = DateTime.Now.ToString("yyyy-MM-dd h:mm tt");


            // Each 20-byte digest becomes 20 characters through ASCII decoding, where bytes above
            // 127 turn into '?'.
            string HASH = String.Format("<{0}><{1}><{2}><{3}><{4}><{5}><{6}><{7}><{8}><{9}><{10}><{11}><{12}><{13}><{14}><{15}><{16}><{17}><{18}><{19}>"
            , Mensaje
            , Person.Identification
            , Person.Name1
            , Person.Name2
            , Person.LastName1
            , Person.LastName2
            , Person.Birthdate
            , Person.Gender
            , Person.RH
            , FingerIndex1
            , FingerIndex2
            , fechaActual
            , FingerReaderSerial
            , Encoding.ASCII.GetString(hash_Huella1)
            , Encoding.ASCII.GetString(hash_Huella2)
            , Encoding.ASCII.GetString(hash_template)
            , Encoding.ASCII.GetString(hash_FOTO)
            , Encoding.ASCII.GetString(hash_FIRMA)
            , Encoding.ASCII.GetString(hash_BC2D)
            , RUNT
            );
            // The checksum is the SHA-1 of the record's UTF-8 bytes, so recomputing it over
            // everything before the last field reproduces it.
            byte[] hashEncrypt = GetHash(HASH);
            HASH += String.Format("<{0}>", Encoding.ASCII.GetString(hashEncrypt));
            return GetSecureString(HASH);

        }

        /// <summary>
        ///Valida a un ciudadano que existe en la Demo
        /// </summary>
        public SecureString Autenticar_Ciudadano()
        {

            // Authentication opens the form with only the first flag set.
            BiometrizeUI.Form1 auth = new BiometrizeUI.Form1(true, false, false, false);
            Application.Run(auth);
            Template = (auth.Template == null ? "" : auth.Template);
            FingerIndex1 = auth.IndexFinger1;
            FingerIndex2 = auth.IndexFinger2;
            RUNT = auth.Runt;
            FingerReaderSerial = (auth.Serial == null ? "" : auth.Serial);
            byte[] hash_template = GetHash(Template);
            byte[] hash_RUNT = GetHash(RUNT);
            string Mensaje = auth.Response.ToString();
            
            // The hour here has two digits, while Enrolar writes it without a leading zero; tt
            // adds the current culture's AM/PM designator.
            string fechaActual = DateTime.Now.ToString("yyyy-MM-dd hh:mm tt");

            // Only the template and RUNT are hashed here; the seven fields plus the checksum make
            // eight.
            string HASH = String.Format("<{0}>"//Mensaje
            + "<{1}>" // FingerIndex1
            + "<{2}>" // FingerIndex2
            + "<{3}>" // Fecha Actual
            + "<{4}>" // FingerPrintReaderSerial
            + "<{5}>" // Template
            + "<{6}>"// RUNT
            , Mensaje
            , FingerIndex1
            , FingerIndex2
            , fechaActual
            , FingerReaderSerial
            , Encoding.ASCII.GetString(hash_template)
            , Encoding.ASCII.GetString(hash_RUNT)
            ); //cadena de caracteres a encriptar
            byte[] hashEncrypt = GetHash(HASH);
            HASH += String.Format("<{0}>", Encoding.ASCII.GetString(hashEncrypt));
            return GetSecureString(HASH);

        }

        public bool ValidarDispositivo() {
            // The form is created but never run; only its validateDevice result is returned.
            Form1 BiometrizeDevice = new Form1(true,false,false,false);
            return BiometrizeDevice.validateDevice();
        }


        private string ConvertToUnsecureString(SecureString securePassword)
        {
            if (securePassword == null)
                throw new ArgumentNullException("securePassword");

            // The text is copied to an unmanaged Unicode buffer and read into a managed string,
            // and the finally block zeroes and frees that buffer even if reading throws.
            IntPtr unmanagedString = IntPtr.Zero;
            try
            {
                unmanagedString = Marshal.SecureStringToGlobalAllocUnicode(securePassword);
                return Marshal.PtrToStringUni(unmanagedString);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString);
            }
        }

        /// <summary>
        /// char.GetNumericValue returns -1 for a non-numeric character, so such a character still
        /// adds a flag, which Enrolar turns into true.
        /// </summary>
        private List<int> stringProcessor(string input)
        {
            input = input.Replace("<", "");
            input = input.Replace("{", "");
            input = input.Replace("}", "");
            input = input.Replace(">", "");
            // One flag a character: a leading 0 is a flag of its own.
            return input.Select(c => (int)char.GetNumericValue(c)).ToList();
        }

        private SecureString GetSecureString(string unsecure)
        {
            // Characters are appended one at a time and the string is made read-only, so the
            // caller cannot change the returned record.
            SecureString secure = new SecureString();
            foreach (var c in unsecure)
                secure.AppendChar(c);
            secure.MakeReadOnly();
            return secure;
        }


        private byte[] GetHash(string input)
        {
            // The result is the 20-byte SHA-1 digest of the UTF-8 bytes, and the provider is
            // disposed after this single hash.
            byte[] stringbytes = Encoding.UTF8.GetBytes(input);
            byte[] hashedBytes;
            using (HashAlgorithm hash = new System.Security.Cryptography.SHA1CryptoServiceProvider())
                hashedBytes = hash.ComputeHash(stringbytes);
            return hashedBytes;
        }







    }
}
