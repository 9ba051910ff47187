/*
 * Talks to a local HTTPS service on port 10000 that drives capture hardware. Each public method
 * sends one synchronous GET with a mostly fixed query string, parses the body as a JSON array and
 * reads named fields from its first object. That yields a fingerprint image (with or without its
 * template), a Person filled from identity fields, a signature image, a device list or a yes/no
 * reader probe. No fields are shared and each call opens and disposes its own WebClient, so the
 * methods have no required call order. A WebException from the request is always caught; failures
 * reach the caller as null or an empty Person, often after a MessageBox.
 */
using AForge.Video.DirectShow;
using Microsoft.Win32;
using Calrilix.FaceReader;
using Calrilix.FingerReader;
using Calrilix.Hardware;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Windows.Forms;

namespace BiometrizeUI
{
    class BiometrizeHandler
    {
        /// <summary>
        /// Returns the base64 text under ImageDedo in the first entry of ImageFingerbs64, or null.
        /// Null comes with a "no devices" message when Result is not "True" or the reply has no
        /// first object, with a connection message on WebException, and silently when the finger
        /// entry is missing or malformed.
        /// </summary>
        public string getFP()
        {
            try
            {
                using (WebClient service = new WebClient())
                {
                    // usedev is filled in through string.Format as {0}; every other query value is
                    // literal text.
                    string paramDevice = "0";

                        var jsonData = service.DownloadString(
                            string.Format(
                                "https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=2&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev={0}&IMAGETYPE=1&RESOLUTION=\"\"&NFINGER=4&EXTRACTTEMPLATE=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&_=1425053146277", paramDevice));

                        // Convierte el json en un objeto manejable por c#
                        System.Web.Script.Serialization.JavaScriptSerializer oSerializer =
                        new System.Web.Script.Serialization.JavaScriptSerializer();
                        // The body must deserialize as a JSON array; a body that does not throws
                        // an exception that is not a WebException, and nothing in this method
                        // catches it.
                        object[] sResponse = oSerializer.Deserialize<object[]>(jsonData);

                        // Contiene la respuesta del ws
                        Dictionary<string, object> responseUSB = new Dictionary<string, object>();

                        // agrega el array al diccionario para manejar la respuesta y obtener la huella
                        try
                        {
                            // Throws when the array is empty or its first item is not a JSON
                            // object; the handler only warns, so the empty dictionary then fails
                            // on the Result lookup below and the method returns null.
                            responseUSB = (Dictionary<string, object>)sResponse[0];
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show("No se encontraron dispositivos biométricos");
                        }

                        try
                        { 
                        // Result is compared as text: a JSON true becomes a bool whose ToString()
                        // is "True", and a string "True" matches too, but "true" does not.
                        if (responseUSB["Result"].ToString() == "True")
                        {
                            Form1 message = new Form1(false, false, false, false);

                            // Copies ImageFingerbs64 into an ArrayList, whichever collection type
                            // the serializer produced, and casts its first item to a dictionary;
                            // an empty array throws into the catch below and returns null without
                            // a message.
                            Dictionary<string, object> objet = (Dictionary<string, object>)(new System.Collections.ArrayList((System.Collections.ICollection)responseUSB["ImageFingerbs64"]).ToArray())[0];
                            return (string)objet["ImageDedo"];
                        }
                        else
                        {
                            MessageBox.Show("No se encontraron dispositivos biométricos");
                            return null;
                        }
                    }
                    catch (Exception)
                    {
                        return null;
                    }
                }
            }
            catch (WebException ex)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }

        /// <summary>
        ///  Captura una huella
        ///  Traer tambien el template
        /// </summary>
        public List<string> getTemplate()
        {
            try
            {
                using (WebClient service = new WebClient())
                {
                    // Same request shape as getFP but with EXTRACTTEMPLATE=1, a different usedev
                    // and a TEMPLATELIB value, all fixed in the string.
                    var url = "https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=2&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev=4&IMAGETYPE=1&RESOLUTION=18%22%22&NFINGER=4&EXTRACTTEMPLATE=1&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&TEMPLATELIB=2&_=1425053146277";
                    
                        var jsonData = service.DownloadString(
                            url);

                        // Convierte el json en un objeto manejable por c#
                        System.Web.Script.Serialization.JavaScriptSerializer oSerializer =
                        new System.Web.Script.Serialization.JavaScriptSerializer();
                        object[] sResponse = oSerializer.Deserialize<object[]>(jsonData);
                        // An empty array is caught here with a retry prompt, so sResponse[0] below
                        // is only read when at least one item exists.
                        if(sResponse.Length == 0)
                        {
                            MessageBox.Show("No se pudo obtener el dato, intente otra vez");
                            return null;
                        }
                        // Contiene la respuesta del ws
                        Dictionary<string, object> response = new Dictionary<string, object>();

                        // agrega el array al diccionario para manejar la respuesta y obtener la huella
                        try
                        {
                            response = (Dictionary<string, object>)sResponse[0];
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show("No se encontraron dispositivos biométricos");
                        }

                        try
                        { 
                            List<string> fp_list = new List<string>();

                        // A reply without a Result key throws KeyNotFoundException, which the
                        // catch turns into a silent null.
                        if (response["Result"].ToString() == "True")
                        {
                            Form1 message = new Form1(false, false, false, false);

                            Dictionary<string, object> objet = (Dictionary<string, object>)(new System.Collections.ArrayList((System.Collections.ICollection)response["ImageFingerbs64"]).ToArray())[0];
                            // FingerTemplate is read from the top-level response, not from the
                            // finger entry. On success the list is always [image, template], so
                            // callers take index 0 for the image and index 1 for the template.
                            string fpTemplate = (string)response["FingerTemplate"];
                            string finger_img = (string)(objet["ImageDedo"]);
                            fp_list.Add(finger_img);
                            fp_list.Add(fpTemplate);

                            return fp_list;
                        }
                        else
                        {
                            MessageBox.Show("No se encontraron dispositivos biométricos");
                            return null;
                        }
                    }
                    catch (Exception)
                    {
                        return null;
                    }

                }
            }
            catch (WebException ex)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }

        /// <summary>
        /// Returns a filled Person on success. A Person built from an empty string comes back for a
        /// missing reader, a timeout, any other service error or any unexpected fault. Null comes
        /// back only when the request itself fails with a WebException.
        /// </summary>
        public Person getDocument(string port)
        {
            try
            {
                using (WebClient service = new WebClient())
                {
                    // port is concatenated into COMPORT without URL encoding, so it must already
                    // be valid as a query value.
                    var url = "https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=3&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev=0&IMAGETYPE=1&RESOLUTION=18\"\"&NFINGER=4&NEURO=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&COMPORT=" + port + "&Ruta=&JSONFORMAT=1&_=1425053146277";

                    var jsonData = service.DownloadString(
                    url);

                    // Convierte el json en un objeto manejable por c#
                    System.Web.Script.Serialization.JavaScriptSerializer oSerializer =
                    new System.Web.Script.Serialization.JavaScriptSerializer();
                    object[] sResponse = oSerializer.Deserialize<object[]>(jsonData);

                    // Contiene la respuesta del ws
                    Dictionary<string, object> response = new Dictionary<string, object>();

                    // agrega el array al diccionario para manejar la respuesta y obtener la huella
                    try
                    {
                        response = (Dictionary<string, object>)sResponse[0];
                        // Any Result text other than "False" takes the success path; a missing
                        // Result key throws into the catch below.
                        if (response["Result"].ToString() != "False")
                        {
                            Dictionary<string, object> data = (Dictionary<string, object>)(response["Identity"]);
                            // The identity number goes to the Person constructor; the remaining
                            // fields are assigned afterwards, and a missing key throws into the
                            // catch.
                            Person p = new Person((string)data["NoIdentity"]);
                            object[] names = (new System.Collections.ArrayList((System.Collections.ICollection)data["Names"]).ToArray());
                            object[] lastname = (new System.Collections.ArrayList((System.Collections.ICollection)data["LastName"]).ToArray());
                            p.RH = (string)data["RH"];
                            p.Birthdate = (string)data["Birthdate"];
                            p.Gender = (string)data["Gender"];
                            // Names and LastName must each hold at least one item, since index 0
                            // is read unguarded. A second item fills Name2 or LastName2, and
                            // further items are ignored. Example: Names ["ANA","MARIA"] gives
                            // Name1 "ANA" and Name2 "MARIA".
                            p.Name1 = (string)names[0];
                            p.LastName1 = (string)lastname[0];
                            if (names.Length > 1)
                            {
                                p.Name2 = (string)names[1];
                            }
                            if (lastname.Length > 1)
                            {
                                p.LastName2 = (string)lastname[1];
                            }

                            return p;
                        }
                        else
                        {
                            // Only the first Errors entry is inspected. Both checks are substring
                            // matches on the service's Spanish text, so the reader-missing phrase
                            // must match the service's wording character for character.
                            object[] errors = new System.Collections.ArrayList((System.Collections.ICollection)response["Errors"]).ToArray();
                            string message = errors[0].ToString();
                            if (message.Contains("No se pudo Encotrar el lector de codigo de barras"))
                            {
                                System.Windows.Forms.MessageBox.Show("No se encontraron dispositivos biométricos");
                                return new Person("");
                            }
                            else
                            {
                                if (message.Contains("Tiempo"))
                                {
                                    System.Windows.Forms.MessageBox.Show("Tiempo de espera agotado");
                                    return new Person("");
                                }
                                else
                                {
                                    return new Person("");
                                }
                            }
                        }   
                    }
                    catch (Exception ex)
                    {
                        // Reached when reading the success fields threw. It rereads the same first
                        // item and its Errors. If that also throws, for example on an empty array
                        // or an absent Errors key, the exception leaves this catch and the outer
                        // catch(Exception) shows a generic message and returns an empty Person.
                        response = (Dictionary<string, object>)sResponse[0];
                        object[] errors = new System.Collections.ArrayList((System.Collections.ICollection)response["Errors"]).ToArray();
                        string message = errors[0].ToString();
                        if (message.Contains("No se pudo Encotrar el lector de codigo de barras"))
                        {
                            System.Windows.Forms.MessageBox.Show("No se encontraron dispositivos biométricos");
                            return new Person("");
                        }
                        else
                        {
                            if (message.Contains("Tiempo"))
                            {
                                System.Windows.Forms.MessageBox.Show("Tiempo de espera agotado");
                                return new Person("");
                            }
                            else
                            {
                                return new Person("");
                            }
                        }
                    }
                }
            }
            catch (WebException ex)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
            catch (Exception ex)
            {
                // Also catches deserialization failures and exceptions thrown from inside the
                // inner catch block, so no non-WebException escapes this method.
                MessageBox.Show("Error en el proceso");
                return new Person("");
            }
        }

        /// <summary>
        /// Returns the ImageSign string when Result is anything but "False"; a "False" result warns
        /// and returns null.
        /// </summary>
        public string getSignature(int device)
        {
            try
            {
                using (WebClient service = new WebClient())
                {
                    var url = "https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=9&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev=0&IMAGETYPE=1&RESOLUTION=18%22%22&NFINGER=4&NEURO=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&DATATOPRINT=%22bb%22&_=1425053146277";

                    var jsonData = service.DownloadString(
                    url);

                    // Convierte el json en un objeto manejable por c#
                    System.Web.Script.Serialization.JavaScriptSerializer oSerializer =
                    new System.Web.Script.Serialization.JavaScriptSerializer();
                    // As in getFP, a body that does not deserialize as an array throws out of this
                    // method, because the outer handler only catches WebException.
                    object[] sResponse = oSerializer.Deserialize<object[]>(jsonData);

                    // Contiene la respuesta del ws
                    try
                    {
                        // An empty array, a non-object first item or a missing key throws here,
                        // and the catch below returns null without a message.
                        Dictionary<string, object> response = (Dictionary<string, object>)sResponse[0];
                        if (response["Result"].ToString() != "False")
                        {
                            if (response != null)
                            {
                                return (string)(response["ImageSign"]);
                            }
                        }
                        MessageBox.Show("No se encontraron dispositivos biométricos");
                        return null;
                    }
                    catch (Exception ex)
                    {
                        return null;
                    }
                }
            }
            catch (WebException ex)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }
        /// <summary>
        /// Sends Method=4 with deviceId placed in Device and returns the ListDev entries as an
        /// object array. A JSON object entry comes back from the serializer as a
        /// Dictionary&lt;string, object&gt;.
        /// </summary>
        public object[] getDevice(int deviceId)
        {
            try
            {
                using (WebClient service = new WebClient())
                {
                    var url = "https://localhost:10000/?callback=localjsonpCallback&Method=4&Device=" + deviceId + "&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev=0&IMAGETYPE=1&RESOLUTION=18%22%22&NFINGER=4&NEURO=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&DATATOPRINT=%22bb%22&_=1425053146277";

                    var jsonData = service.DownloadString(
                    url);

                    // Convierte el json en un objeto manejable por c#
                    System.Web.Script.Serialization.JavaScriptSerializer oSerializer =
                    new System.Web.Script.Serialization.JavaScriptSerializer();
                    object[] sResponse = oSerializer.Deserialize<object[]>(jsonData);
                    // An empty reply returns null. The cast of the first item sits outside the
                    // inner try, so a first item that is not an object throws InvalidCastException
                    // out of this method.
                    if (sResponse.Length != 0)
                    {
                        // Contiene la respuesta del ws
                        Dictionary<string, object> response = (Dictionary<string, object>)sResponse[0];
                        try
                        {
                            // A missing ListDev key throws KeyNotFoundException and a null value
                            // makes the ArrayList copy throw; both are caught and give null.
                            return new System.Collections.ArrayList((System.Collections.ICollection)response["ListDev"]).ToArray();
                        }
                        catch (Exception ex)
                        {
                            return null;
                        }
                    }
                    else
                    {
                        return null;
                    }
                }
            }
            catch (WebException ex)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }
        /// <summary>
        /// Never shows a message. Returns true only when the service's first error is exactly the
        /// fingerprint timeout text below. It returns false in every other case, including a
        /// successful capture, any other error, an empty Errors list and any exception.
        /// </summary>
        public Boolean validateDevice()
        {
            using (WebClient service = new WebClient())
            {
                try
                {
                    string paramDevice = "0";
                    // Same capture request as getFP, except TimeOut=1 where getFP sends 30.
                    var jsonData = service.DownloadString(
                                string.Format(
                                    "https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=2&TimeOut=1&EyeSubtype=3&Wait=1&wait_with_code=1&usedev={0}&IMAGETYPE=1&RESOLUTION=\"\"&NFINGER=4&EXTRACTTEMPLATE=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&_=1425053146277", paramDevice));

                    // Convierte el json en un objeto manejable por c#
                    System.Web.Script.Serialization.JavaScriptSerializer oSerializer =
                    new System.Web.Script.Serialization.JavaScriptSerializer();
                    object[] sResponse = oSerializer.Deserialize<object[]>(jsonData);

                    // Contiene la respuesta del ws
                    Dictionary<string, object> response = (Dictionary<string, object>)sResponse[0];
                    object[] errors = new System.Collections.ArrayList((System.Collections.ICollection)response["Errors"]).ToArray();
                    // Uses a cast rather than ToString(), so a first error that is not a string
                    // throws InvalidCastException and the method returns false.
                    var message = (string)errors[0];
                    // Exact, case-sensitive comparison including the final period; a timeout
                    // message worded even slightly differently returns false.
                    if (message == "Tiempo de espera agotado para capturar la Huella.")
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                catch (System.Net.WebException ex)
                {
                    return false;
                }
                catch (System.Exception ex)
                {
                    return false;
                }
            }
        }
    }
}
