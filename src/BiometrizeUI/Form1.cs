/*
 * Windows Forms dialog that collects identity and biometric data and exposes it through public
 * properties for the caller: fingerprint templates from a scanner, a camera photo, a signature
 * image from a sign pad, and person data read through a barcode port. The constructor checks a
 * licence file against a hash of the hardware description, fills the device lists, removes the
 * tabs whose capture type the caller turned off, and writes a default settings file if none
 * exists. That file holds three semicolon-terminated lines (camera, sign pad, barcode port);
 * GetConfig and getBarcode read it, and the write methods each replace one line. Finish sets
 * Response to 1 and merges the captured fingerprint templates into Template; Cancel sets Response
 * to 0 and clears the results.
 */
using AForge.Video.DirectShow;
using LicenseGenerator;
using Calrilix.FaceReader;
using Calrilix.FingerReader.Secugen;
using Calrilix.Hardware;
using Calrilix.Signpad;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace BiometrizeUI
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Base64 of the UTF-8 bytes of the person fields joined with no separator; set by the
        /// barcode capture.
        /// </summary>
        public string BC2D { get; set; }
        /// <summary>
        /// Base64 of the signature image bytes returned by the handler; set in getBase64Sign.
        /// </summary>
        public string Sign { get; set; }
        /// <summary>
        /// Base64 of the camera frame encoded as BMP.
        /// </summary>
        public string Photo { get; set; }
        /// <summary>
        /// First entry of the handler's template list: base64 image data that is also shown in the
        /// picture boxes.
        /// </summary>
        public string FingerPrint1 { get; set; }
        /// <summary>
        /// One-based finger position in combo_FingerList, so "Dedo índice derecho" (index 1) gives
        /// 2; reset to 0 by Cancel.
        /// </summary>
        public int IndexFinger1 { get; set; }
        public string FingerPrint2 { get; set; }
        public int IndexFinger2 { get; set; }
        /// <summary>
        /// Base64 of the final template built in btn_finish_Click; an empty string when no finger
        /// was captured.
        /// </summary>
        public string Template { get; set; }
        /// <summary>
        /// 1 after Finish and 0 after Cancel; it keeps the default 0 if the form is closed another
        /// way.
        /// </summary>
        public int Response { get; set; }
        public Person Person { get; set; }
        public string Runt { get; set; }
        /// <summary>
        /// Serial number of the first scanner, with NUL characters removed and surrounding spaces
        /// trimmed.
        /// </summary>
        public string Serial { get; set; }
        /// <summary>
        /// Two slots, the first finger at [0] and the second at [1], each holding the second entry
        /// of the handler's template list; allocated in the constructor and read on Finish.
        /// </summary>
        private string[] arrayTemplate { get; set; }

        /// <summary>
        /// Path of the plain-text settings file, taken from the "config" application setting.
        /// </summary>
        private String configTxt = ConfigurationManager.AppSettings["config"] as String;

        private CalrilixCamCapture camCapture = new CalrilixCamCapture();
        private Calrilix.Signpad.Signpad signPad = new Calrilix.Signpad.Signpad(AppDomain.CurrentDomain.BaseDirectory);
        #region "classAPI"
        private BiometrizeHandler handler = new BiometrizeHandler();
        #endregion

        private delegate void auxiliarcam(object resolution);
        private delegate void auxshowimage(byte[] byteimage);

        /// <summary>
        /// Each flag keeps or removes one tab. InitializeComponent must run first because every
        /// later step uses the controls it creates.
        /// </summary>
        public Form1(bool fingerPrint, bool face, bool sign, bool barcode)
        {
            InitializeComponent();
            Thread.Sleep(1000);
            // Makes relative paths resolve to the executable folder, such as the temporary GIF
            // written in getBase64Sign.
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            String htmlHardware = new HardwareInfo().GetHardware();
            String hash = Generator.GenerateHash(htmlHardware);
            // The licence holds only if hashing the hardware hash, the word "Biometrize" and the
            // serial file text gives exactly the text of the .lic file. A missing serial file or
            // any mismatch ends the process.
            FileInfo f = new FileInfo(@AppDomain.CurrentDomain.BaseDirectory + "\\Biometrize.sn");
            if (f.Exists)
            {
                StreamReader sr = new StreamReader(@AppDomain.CurrentDomain.BaseDirectory + "Biometrize.sn");
                string s = sr.ReadToEnd();
                String licence = Generator.GenerateHash(hash + "Biometrize" + s);
                sr = new StreamReader(@AppDomain.CurrentDomain.BaseDirectory + "Biometrize.lic");
                String htmlLicence = sr.ReadToEnd();
                if (htmlLicence != licence)
                {
                    invalidLicence();
                }
            }
            else
            {
                invalidLicence();
            }
            getDllHash("CaltaRen.dll");
            // Fills the barcode port list and the camera list before any tab is shown.
            getComPorts();
            FillCapture();
            arrayTemplate = new string[2];

            // Tabs are removed by the Name values set in the designer, so renaming a tab page
            // breaks this step.
            if (!fingerPrint)
                tab_Control.TabPages.RemoveByKey("tab_enroll");
            if (!face)
                tab_Control.TabPages.RemoveByKey("tab_facial");
            if (!sign)
                tab_Control.TabPages.RemoveByKey("tab_sign");
            if (!barcode)
                tab_Control.TabPages.RemoveByKey("tab_barCode");

            // The defaults are camera device 0 with resolution 0, sign pad 0, and port COM1. The
            // readers split on ';' and index entries 0 to 2, so the file must keep this three-line
            // layout.
            if (!File.Exists(configTxt))
            {
                using (StreamWriter sw = File.CreateText(configTxt))
                {
                    sw.WriteLine("Camera: 0,0;");
                    sw.WriteLine("SignPad: 0;");
                    sw.WriteLine("Barcode: COM1;");
                }
            }
        }

        /// <summary>
        /// Lists only ports whose name ends in a number. For example, "COM3" and "/dev/ttyS0" give
        /// "3" and "0" and are kept.
        /// </summary>
        private void getComPorts()
        {
            String[] ports = SerialPort.GetPortNames();
            foreach (String port in ports)
            {
                // TrimEnd strips the trailing digits, and Substring takes what it removed: "COM10"
                // trims to "COM" (length 3) and gives "10". A name with no trailing digits gives
                // "", which TryParse rejects.
                String nPuerto = port.Substring(port.TrimEnd("0123456789".ToCharArray()).Length);
                int res = -1;
                if (Int32.TryParse(nPuerto, out res))
                {
                    combo_barCode.Items.Add(port);
                }
            }
        }

        /// <summary>
        /// Shows the form so the message has an owner on screen, then kills the process at once, so
        /// no closing events run.
        /// </summary>
        private void invalidLicence()
        {
            Show();
            System.Windows.Forms.MessageBox.Show("Licencia Invalida");
            System.Diagnostics.Process.GetCurrentProcess().Kill();
        }

        #region "EnrolerLog"

        /// <summary>
        /// Needs a ticked slot checkbox and a selected finger. The handler returns a list where [0]
        /// is base64 image data, which is shown and kept, and [1] is the template kept for merging
        /// on Finish. The checkboxes exclude each other, so only one slot is filled per capture.
        /// </summary>
        private void btn_enroll_Click(object sender, EventArgs e)
        {
            if ((chb_firstFinger.Checked || chb_secondFinger.Checked) && combo_FingerList.SelectedIndex != -1)
            {
                List<String> templates = handler.getTemplate();
                if (templates != null && templates.Count > 0)
                {
                    //Convierte base64 template a byte
                    byte[] bytes = Convert.FromBase64String(templates[0]);

                    //muestra huella en pictureBox 
                    using (var ms = new MemoryStream(bytes))
                    {
                        // A new MemoryStream is made for each picture box, and each image is
                        // created while its stream is open.
                        ptb_FingerPrint.Image = Image.FromStream(ms);
                    }
                    ptb_FingerPrint.SizeMode = PictureBoxSizeMode.StretchImage;

                    //llena 
                    if (chb_firstFinger.Checked)
                    {
                        using (var ms = new MemoryStream(bytes))
                        {
                            ptb_firstFinger.Image = Image.FromStream(ms);
                        }
                        ptb_firstFinger.SizeMode = PictureBoxSizeMode.StretchImage;
                        lbl_firstFinger.Text = combo_FingerList.SelectedItem.ToString();
                        FingerPrint1 = templates[0];
                        IndexFinger1 = combo_FingerList.SelectedIndex + 1;
                        arrayTemplate[0] = templates[1];
                    }
                    else
                    {
                        using (var ms = new MemoryStream(bytes))
                        {
                            ptb_secondFinger.Image = Image.FromStream(ms);
                        }
                        ptb_secondFinger.SizeMode = PictureBoxSizeMode.StretchImage;
                        lbl_secondFinger.Text = combo_FingerList.SelectedItem.ToString();
                        FingerPrint2 = templates[0];
                        IndexFinger2 = combo_FingerList.SelectedIndex + 1;
                        arrayTemplate[1] = templates[1];
                    }

                    // The scanner serial is read again after every successful capture, so Serial
                    // reflects the latest scanner.
                    SecugenReader secuReader = new SecugenReader();
                    Device dev = secuReader.getfirstScaner();
                    String serial = dev.SN;
                    serial = serial.Replace("\0", "");
                    serial = serial.Trim();
                    Serial = serial;
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Seleccione qué dedo va a enrolar.");
            }

        }
        #endregion

        #region "barCodeLog"

        /// <summary>
        /// getBarcode returns the third settings entry with the CRLF removed, e.g. "Barcode: COM1".
        /// Removing the prefix leaves "COM1", which is passed to the handler. If no person comes
        /// back, the fields and properties stay unchanged.
        /// </summary>
        private void btn_CodeBarCapture_Click(object sender, EventArgs e)
        {
            String barcode = getBarcode();
            barcode = barcode.Replace("Barcode: ", "");
            Person person = handler.getDocument(barcode);
            if (person != null)
            {
                txt_Name1.Text = person.Name1;
                txt_Name2.Text = person.Name2;
                txt_LastName1.Text = person.LastName1;
                txt_LastName2.Text = person.LastName2;
                txt_Identification.Text = person.Identification;
                txt_Birthdate.Text = person.Birthdate;
                txt_Gender.Text = person.Gender;
                txt_RH.Text = person.RH;
                this.Person = person;
                // The fields are joined without separators, in the order identification, names,
                // last names, birthdate, gender, RH.
                String info = person.Identification + person.Name1 + person.Name2 + person.LastName1 + person.LastName2 + person.Birthdate + person.Gender + person.RH;
                byte[] plainTextBytes = Encoding.UTF8.GetBytes(info);
                BC2D = Convert.ToBase64String(plainTextBytes);
            }

        }
        #endregion

        #region "faceReaderLog"
        private void btn_takeImage_Click(object sender, EventArgs e)
        {
            // The preview is stopped after the current frame is taken and restarted with window 2,
            // which selects the identify player.
            Bitmap image = videoCamIdentify.GetCurrentVideoFrame();
            videoCamIdentify.Stop();
            MemoryStream ms = new MemoryStream();
            image.Save(ms, ImageFormat.Bmp);
            ptb_IdentifyImage.Image = image;
            ptb_IdentifyImage.SizeMode = PictureBoxSizeMode.StretchImage;
            Byte[] imgBytes = ms.ToArray();
            String img = Convert.ToBase64String(imgBytes);
            StartVideoCapture(2);
            Photo = img;
        }
        #endregion

        #region "Config"
        private void tabControl1_TabIndexChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Runs when a tab is selected. The facial tab restarts the identify preview. The config
        /// tab refreshes the camera and sign pad lists and starts the config preview. The about tab
        /// hides Finish and Cancel. Any other tab stops both previews.
        /// </summary>
        private void tab_enroll_Selected(object sender, TabControlEventArgs e)
        {
            switch (e.TabPage.Name)
            {
                case "tab_facial":
                    showButtons();
                    StartVideoCapture(2);
                    break;
                case "tab_config":
                    showButtons();
                    FillCapture();
                    GetSignPad();
                    StartVideoCapture(5);
                    break;
                case "tab_about":
                    hideButtons();
                    videoCamConf.Stop();
                    videoCamIdentify.Stop();
                    break;
                default:
                    showButtons();
                    videoCamConf.Stop();
                    videoCamIdentify.Stop();
                    break;
            }
        }

        private void hideButtons()
        {
            btn_finish.Hide();
            btn_cancel.Hide();
        }

        private void showButtons()
        {
            btn_finish.Show();
            btn_cancel.Show();
        }

        private void GetFingerPrintReader()
        {
            var devs = handler.getDevice(1);
            combo_barCode.Items.Clear();
            foreach (var dev in devs)
            {
                Dictionary<string, object> d = (Dictionary<string, object>)dev;
                combo_barCode.Items.Add("[" + d["Id"] + "]" + d["Nombre"]);
            }
        }

        /// <summary>
        /// Traced with the default file: GetConfig gives "Camera: 0,0", removing the prefix leaves
        /// " 0,0", and splitting on ',' gives device " 0" and resolution "0". Convert.ToInt16
        /// accepts the leading space. Window 5 selects the config player; any other value selects
        /// the identify player.
        /// </summary>
        private void StartVideoCapture(int window)
        {
            videoCamConf.Stop();
            videoCamIdentify.Stop();
            string[] realConfig = GetConfig();
            realConfig = realConfig[0].Split(';');
            realConfig[0] = realConfig[0].Replace("Camera:", "");
            realConfig = realConfig[0].Split(',');
            int resolution = Convert.ToInt16(realConfig[1]);
            int device = Convert.ToInt16(realConfig[0]);
            startview(resolution, device, window == 5);
        }

        //obtiene configuracion de texto plano
        private String[] GetConfig()
        {
            String text = System.IO.File.ReadAllText(configTxt);
            String[] realConfig = text.Split(';');
            realConfig[1] = realConfig[1].Replace("\r\n", "");
            return realConfig;
        }

        /// <summary>
        /// Each item is shown as "[Id]Name" from the device dictionary, and the placeholder is
        /// added when the handler returns null. Only the item index is saved later.
        /// </summary>
        private void GetSignPad()
        {
            var devs = handler.getDevice(9);
            combo_signPad.Items.Clear();//borra de la lista seleccionable
            if (devs != null)
            {
                foreach (var dev in devs)
                {
                    Dictionary<string, object> d = (Dictionary<string, object>)dev;
                    // llena lista de dispositivos de pad de firma
                    combo_signPad.Items.Add("[" + d["Id"] + "]" + d["Nombre"]);
                }
            }
            else
            {
                combo_signPad.Items.Add("No hay dispositivos");
            }
        }

        /// <summary>
        /// Works like GetConfig but returns entry [2], e.g. "Barcode: COM1" after the CRLF is
        /// removed.
        /// </summary>
        private String getBarcode()
        {
            String text = System.IO.File.ReadAllText(configTxt);
            String[] realConfig = text.Split(';');
            realConfig[2] = realConfig[2].Replace("\r\n", "");
            return realConfig[2];
        }

        //Obtiene lista de camaras en el equipo
        private void FillCapture()
        {
            // The combo indexes are passed back to camCapture as device numbers, so the item order
            // must match the order of GetListVideoCapture.
            List<CaptureReaders> lstCaptureReaders = camCapture.GetListVideoCapture();
            combo_DeviceList.Items.Clear();//borra de la lista seleccionable
            if (camCapture != null)
            {
                foreach (CaptureReaders reader in lstCaptureReaders)
                {
                    // llena lista de dispositivos de Camara
                    combo_DeviceList.Items.Add("[" + reader.Id.ToString() + "]" + reader.Nombre);
                }
            }
            else
            {
                combo_DeviceList.Items.Add("No hay dispositivos");
            }
        }

        //Obtiene resoluciones de la camara seleccionada
        private void combo_DeviceList_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Loads the resolutions of the selected camera and stops the config preview. The
            // resolution selection is cleared, so the user must choose one, and that choice
            // restarts the preview through startview.
            if (combo_DeviceList.SelectedIndex != -1)
            {
                List<resolutions> lstResolutions = camCapture.GetResolutions(combo_DeviceList.SelectedIndex);
                combo_Resolutions.Items.Clear();
                videoCamConf.Stop();
                foreach (resolutions resolution in lstResolutions)
                {
                    //llena la lista de resoluciones posibles
                    combo_Resolutions.Items.Add(resolution.Nombre);
                }
                combo_Resolutions.SelectedIndex = -1;
                combo_Resolutions.Text = "";
            }
        }

        /// <summary>
        /// Both players are stopped first so a device never feeds two players. A dev of -1 means
        /// the camera selected in the combo. ress indexes VideoCapabilities, and config picks which
        /// player gets the source.
        /// </summary>
        private void startview(int ress, int dev = -1, bool config = true)
        {
            videoCamConf.Stop();
            videoCamIdentify.Stop();
            if (dev == -1)
                dev = combo_DeviceList.SelectedIndex;
            VideoCaptureDevice vdc = camCapture.getDev(dev);
            if (vdc != null)
            {
                vdc.VideoResolution = vdc.VideoCapabilities[ress];
            }

            if (config)
            {
                videoCamConf.VideoSource = vdc;
                videoCamConf.Start();
            }
            else
            {
                videoCamIdentify.VideoSource = vdc;
                videoCamIdentify.Start();
            }
        }

        /// <summary>
        /// Called with only the resolution index, so startview uses the device selected in the
        /// combo.
        /// </summary>
        private void combo_Resolutions_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (combo_Resolutions.SelectedIndex != -1)
            {
                startview(combo_Resolutions.SelectedIndex);
            }
        }

        private void btn_SaveConfig_Click(object sender, EventArgs e)
        {
            if (combo_DeviceList.SelectedItem != null && combo_Resolutions.SelectedItem != null)
            {
                string dev = combo_DeviceList.SelectedIndex.ToString();
                string resolution = combo_Resolutions.SelectedIndex.ToString();
                WriteConfig("camera", dev, resolution);
            }
        }

        /// <summary>
        /// Sends each settings key to its line writer; an unknown key writes nothing.
        /// </summary>
        private void WriteConfig(string config, string device = "", string resolution = "", string signPad = "", string barcode = "")
        {
            switch (config)
            {
                case "camera":

                    writeConfigCamera(device, resolution);
                    break;
                case "sign":
                    writeConfigSign(signPad);
                    break;
                case "barcode":
                    saveBarcodeConfig(barcode);
                    break;
                default:
                    break;
            }
        }

        private void writeConfigCamera(string device, string resolution)
        {
            String camera = "Camera: " + device + "," + resolution + ";";
            string[] txtDocument = File.ReadAllLines(configTxt);
            txtDocument[0] = camera;
            File.WriteAllLines(configTxt, txtDocument);
        }

        private void writeConfigSign(string serial)
        {
            String sign = "SignPad: " + serial + ";";
            string[] txtDocument = File.ReadAllLines(configTxt);
            txtDocument[1] = sign;
            File.WriteAllLines(configTxt, txtDocument);
        }

        private void btn_SaveConfigSign_Click(object sender, EventArgs e)
        {
            if (combo_signPad.SelectedItem != null)
            {
                string serial = combo_signPad.SelectedIndex.ToString();
                WriteConfig("sign", "", "", serial);
            }
        }
        #endregion

        /// <summary>
        /// From "SignPad: 2", removing the prefix leaves " 2", which becomes device 2 for the
        /// handler. A null image leaves the picture box and Sign unchanged.
        /// </summary>
        private void btn_captureSign_Click(object sender, EventArgs e)
        {
            String[] data = GetConfig();
            data = data[1].Split(';');
            data[0] = data[0].Replace("SignPad:", "");
            int n = Convert.ToInt16(data[0]);
            String img = handler.getSignature(n);
            if (img != null)
            {
                byte[] bytes = Convert.FromBase64String(img);
                getBase64Sign(img);
                using (var ms = new MemoryStream(bytes))
                {
                    ptb_sign.Image = Image.FromStream(ms);
                }
                ptb_sign.SizeMode = PictureBoxSizeMode.StretchImage;
            }
        }

        /// <summary>
        /// arrayTemplate always has two slots, so this block always runs. Two templates are merged
        /// by the reader, one is used as is, and none gives Template "". The reader is initialised
        /// before merging and released after.
        /// </summary>
        private void btn_finish_Click(object sender, EventArgs e)
        {
            Response = 1;
            if (arrayTemplate.Length != 0)
            {
                byte[] firstFinger = null;
                byte[] secondFinger = null;
                byte[] template = null;

                if (arrayTemplate[0] != null) firstFinger = Convert.FromBase64String(arrayTemplate[0]);
                if (arrayTemplate[1] != null) secondFinger = Convert.FromBase64String(arrayTemplate[1]);

                SecugenReader secuReader = new SecugenReader();
                Device dev = secuReader.getfirstScaner();
                secuReader.init();
                if (firstFinger != null && secondFinger != null)
                    template = secuReader.getTemplatefortwofingers(firstFinger, secondFinger);
                else if (firstFinger != null)
                    template = firstFinger;
                else
                    template = secondFinger;

                String t = "";
                if (template != null)
                    t = Convert.ToBase64String(template);

                Template = t ;

                secuReader.uinit();
            }
            Close();
        }

        /// <summary>
        /// Clears every result that Finish or a capture sets, except Serial and Runt, then closes
        /// the form.
        /// </summary>
        private void btn_cancel_Click(object sender, EventArgs e)
        {
            Response = 0;
            Sign = null;
            BC2D = null;
            Photo = null;
            FingerPrint1 = null;
            IndexFinger1 = 0;
            FingerPrint2 = null;
            IndexFinger2 = 0;
            Template = null;
            Person = null;
            Close();
        }

        /// <summary>
        /// Ticking one slot unticks the other. The handler that fires for the unticked box does
        /// nothing, because that box is no longer checked.
        /// </summary>
        private void chb_firstFinger_CheckedChanged(object sender, EventArgs e)
        {
            if (chb_firstFinger.Checked && chb_secondFinger.Checked)
                chb_secondFinger.Checked = false;
        }

        private void chb_secondFinger_CheckedChanged(object sender, EventArgs e)
        {
            if (chb_secondFinger.Checked && chb_firstFinger.Checked)
                chb_firstFinger.Checked = false;
        }

        /// <summary>
        /// Passes the device check straight to the handler, so the caller can use it before showing
        /// the form.
        /// </summary>
        public bool validateDevice()
        {
            return handler.validateDevice();
        }

        /// <summary>
        /// Writes the decoded image to a temporary GIF in the current directory and deletes it at
        /// the end. Sign gets the base64 of the decoded input bytes.
        /// </summary>
        private void getBase64Sign(String sign)
        {
            byte[] bytes = Convert.FromBase64String(sign);
            MemoryStream ms = new MemoryStream(bytes);
            Image img = Image.FromStream(ms, true);
            img.Save("SignBiometrize.gif", System.Drawing.Imaging.ImageFormat.Gif);
            using (var imgHeight = Image.FromFile("SignBiometrize.gif"))

            using (var stream = new MemoryStream())
            {
                img.Save(stream, img.RawFormat);
                Sign = Convert.ToBase64String(bytes);
            }

            File.Delete("SignBiometrize.gif");
        }

        private void getDllHash(String filename)
        {
            byte[] fileNameBytes = System.Text.Encoding.UTF8.GetBytes(filename);
            Byte[] hashBytes;
            SHA1 shaAlgorithm = new SHA1CryptoServiceProvider();
            hashBytes = shaAlgorithm.ComputeHash(fileNameBytes);
            Runt = System.Text.Encoding.UTF8.GetString(hashBytes);
        }

        private void btn_saveFingerPReader_Click(object sender, EventArgs e)
        {
            if (combo_barCode.SelectedItem != null)
            {
                object itemName = combo_barCode.SelectedItem.ToString();
                var item = combo_barCode.GetItemText(itemName);
                WriteConfig("barcode", "", "", "", item);
            }
        }

        private void saveBarcodeConfig(String bar)
        {
            String barcode = "Barcode: " + bar + ";";
            string[] txtDocument = File.ReadAllLines(configTxt);
            txtDocument[2] = barcode;
            File.WriteAllLines(configTxt, txtDocument);
        }
    }
}
