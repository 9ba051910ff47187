/*
 * Requests biometric data (finger images and templates, identity-document fields, signature images
 * and device lists) from an HTTPS service on localhost port 10000 and unpacks its JSON replies.
 * Every method takes the same path: a synchronous WebClient.DownloadString with a fixed query
 * string, JavaScriptSerializer deserialization into an object array, then casts on the dictionary
 * held in its first element. The methods share no state and need no call order, since each creates
 * and disposes its own WebClient. Failures reach the caller as null or, in getDocument, sometimes
 * as an empty Person, and most methods also show a message box.
 */
using Calrilix.FingerReader.Secugen;

using System;
using System.Collections.Generic;
using System.Net;
using System.Web.Script.Serialization;
using System.Windows.Forms;

namespace GuiTest_test
{
    /// <summary>
    /// Stateless wrapper around the local biometric service; DownloadString blocks the calling
    /// thread until the service answers, so a call made on the UI thread freezes the form
    /// meanwhile.
    /// </summary>
    class BiometrizeHandler
    {
        /// <summary>
        /// Returns the base64 finger image from the first entry of ImageFingerbs64. It returns null
        /// when the service reports no success, when the reply has an unexpected shape, or when the
        /// connection fails.
        /// </summary>
        public string getFP()
        {
            try
            {
                using (WebClient wc = new WebClient())
                {
                    string devPorts = "0";
                    // string.Format puts devPorts into the usedev parameter; the rest of the query
                    // string is fixed.
                    string strJSON = wc.DownloadString(string.Format("https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=2&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev={0}&IMAGETYPE=1&RESOLUTION=\"\"&NFINGER=4&EXTRACTTEMPLATE=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&_=1425053146277", devPorts));
                    var _JSSerializer = new JavaScriptSerializer();
                    // This call sits outside the inner try, so if the body is not a JSON array the
                    // serializer's exception is not a WebException and propagates to the caller.
                    object[] _Response = _JSSerializer.Deserialize<object[]>(strJSON);

                    try
                    {
                        // An empty reply array makes this index throw, which the catch below turns
                        // into null.
                        Dictionary<string, object> dictTemplate = (Dictionary<string, object>)_Response[0];
                        // A JSON boolean deserializes to bool, whose ToString gives "True", so
                        // this matches only a real true value; a string such as "true" fails the
                        // test.
                        if (dictTemplate["Result"].ToString() == true.ToString())
                        {
                            Form1 fImage = new Form1(false, false, false, false);
                            // Only the first element of the image array is read; an empty array
                            // throws and yields null.
                            Dictionary<string, object> dictImage = (Dictionary<string, object>)((object[])dictTemplate["ImageFingerbs64"])[0];

                            return (string)dictImage["ImageDedo"];

                        }
                        else
                        {
                            MessageBox.Show("No se encontraron dispositivos biométricos");

                            return null;
                        }
                    }
                    catch (Exception e)
                    {
                        // Missing keys or wrong types end here silently, with no message box,
                        // unlike the connection-failure path.
                        return null;
                    }
                }
            }
            catch (WebException e)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }

        /// <summary>
        /// Captures a finger with template extraction enabled and returns a two-item list: index 0
        /// is the base64 image and index 1 is the FingerTemplate string. Callers must rely on that
        /// order.
        /// </summary>
        public List<String> getTemplate()
        {
            try
            {

                using (WebClient wc = new WebClient())
                {
                    string url = "https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=2&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev=4&IMAGETYPE=1&RESOLUTION=18%22%22&NFINGER=4&EXTRACTTEMPLATE=1&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&TEMPLATELIB=2&_=1425053146277";
                    string strJSON = wc.DownloadString(url);
                    var _JSSerializer = new JavaScriptSerializer();
                    object[] _Response = _JSSerializer.Deserialize<object[]>(strJSON);
                    // Unlike getFP, an empty reply is caught here with a message, before the index
                    // below can throw.
                    if (_Response.Length == 0)
                    {
                        MessageBox.Show("No se pudo obtener el dato, intente otra vez");
                        return null;
                    }
                    Dictionary<string, object> dictTemplate = (Dictionary<string, object>)_Response[0];

                    try
                    {

                        List<string> strings = new List<string>();

                        if (dictTemplate["Result"].ToString() == true.ToString())
                        {
                            Form1 fImage = new Form1(false, false, false, false);
                            Dictionary<string, object> dictImage = (Dictionary<string, object>)((object[])dictTemplate["ImageFingerbs64"])[0];

                            string paramTemplate = (string)dictTemplate["FingerTemplate"];
                            string paramImage = (string)dictImage["ImageDedo"];
                            // Image is added first and template second; swapping these lines would
                            // swap the meaning of indexes 0 and 1 for callers.
                            strings.Add(paramImage);
                            strings.Add(paramTemplate);

                            return strings;

                        }
                        else
                        {
                            MessageBox.Show("No se encontraron dispositivos biométricos");
                            return null;
                        }

                    }
                    catch (Exception e)
                    {
                        return null;
                    }
                }
            }
            catch (WebException e)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }

        /// <summary>
        /// Reads an identity document through the service, with port passed as COMPORT, and maps
        /// its Identity object onto a Person. Failures return an empty Person("") except a
        /// connection failure, which returns null, so callers must handle both.
        /// </summary>
        public Person getDocument(String port)
        {
            try
            {

                using (WebClient wc = new WebClient())
                {

                    String url = @"https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=3&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev=0&IMAGETYPE=1&RESOLUTION=18""""&NFINGER=4&NEURO=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&COMPORT="+port+ @"&Ruta=&JSONFORMAT=1&_=1425053146277";
                    string strJSON = wc.DownloadString(url);
                    var _JSSerializer = new JavaScriptSerializer();
                    object[] _Response = _JSSerializer.Deserialize<object[]>(strJSON);

                    try
                    {
                        Dictionary<string, object> dict = (Dictionary<string, object>)_Response[0];
                        // Only a Result whose text is "False" counts as failure; any other value
                        // falls through to parsing.
                        if (dict["Result"].ToString() == false.ToString())
                        {

                            MessageBox.Show("No se encontraron dispositivos biométricos");
                            return new Person("");

                        }
                        else
                        {

                            Dictionary<string, object> identity = (Dictionary<string, object>)dict["Identity"];
                            Person p = new Person((string)identity["NoIdentity"]);


                            // Example: Names ["ANA","MARIA"] and LastName ["GOMEZ"] give Name1
                            // ANA, Name2 MARIA and LastName1 GOMEZ, while LastName2 is not set by
                            // this method. An empty Names or LastName array throws at index 0 and
                            // yields Person("").
                            object[] names = (object[])identity["Names"];
                            object[] lastNames = (object[])identity["LastName"];
                            p.RH = (string)identity["RH"];
                            p.Birthdate =(string)identity["Birthdate"];
                            p.Gender = (string)identity["Gender"];
                            p.Name1 = (string)names[0];
                            p.LastName1 = (string)lastNames[0];

                            if (names.Length > 1)
                            {
                                p.Name2 = (string)names[1];
                            }
                            if (lastNames.Length > 1)
                            {
                                p.LastName2 = (string)lastNames[1];
                            }
                            return p;
                        }
                    }
                    catch (Exception e)
                    {
                        return new Person("");
                    }
                }
            }
            catch (WebException e)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }

        /// <summary>
        /// Returns the ImageSign string from a signature capture; the query string is fixed.
        /// </summary>
        public string getSignature(int device)
        {
            try
            {
                using (WebClient wc = new WebClient())
                {
                    string strJSON = wc.DownloadString("https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=9&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev=0&IMAGETYPE=1&RESOLUTION=18%22%22&NFINGER=4&NEURO=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&DATATOPRINT=%22bb%22&_=1425053146277");
                    var _JSSerializer = new JavaScriptSerializer();
                    object[] _Response = _JSSerializer.Deserialize<object[]>(strJSON);

                    try
                    {
                        Dictionary<string, object> dictTemplate = (Dictionary<string, object>)_Response[0];
                        if (dictTemplate["Result"].ToString() == false.ToString() || dictTemplate == null)
                        {
                            MessageBox.Show("No se encontraron dispositivos biométricos");
                            return null;
                        }

                        // A missing ImageSign key or a value that is not a string throws and is
                        // caught, returning null.
                        return (string)dictTemplate["ImageSign"];
                    }
                    catch (Exception e)
                    {
                        return null;
                    }
                }
            }
            catch (WebException e)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }

        /// <summary>
        /// Queries the service with Method=4 for the given deviceId and returns the raw ListDev
        /// array. Entries are left as deserialized objects for the caller to cast.
        /// </summary>
        public object[] getDevice(int deviceId)
        {
            try
            {

                using (WebClient wc = new WebClient())
                {
                    // deviceId is concatenated into the Device parameter; the int formats as plain
                    // digits.
                    string url = "https://localhost:10000/?callback=localjsonpCallback&Method=4&Device=" + deviceId + "&TimeOut=30&EyeSubtype=3&Wait=1&wait_with_code=1&usedev=0&IMAGETYPE=1&RESOLUTION=18%22%22&NFINGER=4&NEURO=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&DATATOPRINT=%22bb%22&_=1425053146277"; ;
                    string strJSON = wc.DownloadString(url);
                    var _JSSerializer = new JavaScriptSerializer();
                    object[] _Response = _JSSerializer.Deserialize<object[]>(strJSON);
                    // An empty reply returns null without a message, before indexing.
                    if (_Response.Length==0)
                    {
                        return null;
                    }
                    Dictionary<string, object> dictTemplate = (Dictionary<string, object>)_Response[0];
                    try
                    {
                        // A missing ListDev key or a value that is not an array is caught and
                        // returns null.
                        return (object[])dictTemplate["ListDev"];

                    }
                    catch (Exception e)
                    {
                        return null;
                    }

                }
            }
            catch (WebException e)
            {
                MessageBox.Show("Error de conexión con el servicio biométrico");
                return null;
            }
        }

        /// <summary>
        /// Probes the service with TimeOut=1, far shorter than the 30 used for real captures. It
        /// returns true only when the service answers and the first entry of Errors is exactly the
        /// capture-timeout message text. It never shows a message box.
        /// </summary>
        public bool validateDevice()
        {

            // Here the try sits inside the using, so every exception, including deserialization
            // and cast errors, is caught and turns into false.
            using (WebClient wc = new WebClient())
            {
                try
                {
                    string devPorts = "0";
                    string strJSON = wc.DownloadString(string.Format("https://localhost:10000/?callback=localjsonpCallback&Method=3&Device=2&TimeOut=1&EyeSubtype=3&Wait=1&wait_with_code=1&usedev={0}&IMAGETYPE=1&RESOLUTION=\"\"&NFINGER=4&EXTRACTTEMPLATE=0&IrisTemplate=&FingerTemplate=&DataRequired=1&ImgFingerFormat=1&Ruta=&JSONFORMAT=1&_=1425053146277", devPorts));
                    var _JSSerializer = new JavaScriptSerializer();
                    object[] _Response = _JSSerializer.Deserialize<object[]>(strJSON);

                    Dictionary<string, object> dictTemplate = (Dictionary<string, object>)_Response[0];

                    // A reply with no Errors key, or an empty Errors array, throws here and
                    // returns false, including after a successful capture.
                    object[] z = (object[])dictTemplate["Errors"];
                    string z1 = (string)z[0];

                    // Ordinal comparison against the exact text; any change in the service's
                    // wording or language makes this return false.
                    if (z1 == "Tiempo de espera agotado para capturar la Huella.")
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                    
                }
                catch (WebException e)
                {
                    return false;
                }
                catch (Exception e)
                {
                    return false;
                }
            }
            
        }

    }
}
