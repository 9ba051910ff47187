/*
 * Reads an identity from a barcode scanner on a serial port and turns it into a Person.
 * Getidentity resets the shared state, opens the port and blocks on a ManualResetEvent. Each
 * DataReceived chunk is appended to a buffer and restarts a one-second quiet timer; when that
 * timer fires, the buffer is parsed and the event is set. A second timer ends the wait with an
 * error if no data arrives within the timeout, and abort releases the wait at once. The caller
 * gets the parsed Person, or null, and the collected messages.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Timers;
using Calrilix.ReaderCodeBar.XmlReader;
using System.Text.RegularExpressions;

namespace Calrilix.ReaderCodeBar
{
    public class CodeBar : IDisposable
    {
        /// <summary>
        /// Quiet-period timer: every received chunk restarts it, so it elapses only after the
        /// scanner has been silent for a second.
        /// </summary>
        private System.Timers.Timer timer1 = new System.Timers.Timer();
        private System.Timers.Timer timerOut = new System.Timers.Timer();
        private string DataRead = "";
       
        private SerialPort serialPort1;
        /// <summary>
        /// Signalled by parsing, by the timeout or by abort to release the thread blocked in
        /// Getidentity; a new one is made on each reset.
        /// </summary>
        private System.Threading.ManualResetEvent rst;
        /// <summary>
        /// Wait limit in milliseconds; ten seconds unless the timeout property sets it.
        /// </summary>
        private int _timeout = 10000;
        private StringBuilder sb;
        private Person _Person;
        private IReaderFormat reader;
        private string indata = "";
        /// <summary>
        /// Messages gathered during one read and copied into the caller's list when the wait ends.
        /// </summary>
        private List<string> Errors;

        public void text(string txtz)
        {
            sb.Append(txtz);
        }

        /// <summary>
        /// Takes seconds and stores milliseconds, e.g. 15 becomes 15000; it also updates the
        /// running timer, and reset applies it again on the next read.
        /// </summary>
        public int timeout { set { _timeout = value * 1000; timerOut.Interval=(value*1000); } }

        private bool disposed = false;

        /// <summary>
        /// Only configures the port and wires the handlers; the port is not opened here. reset
        /// starts the timeout countdown, so it is stopped again right after.
        /// </summary>
        public CodeBar(string COMname, string path)
        {
            reader = new GestorXml(path);
            timer1 = new Timer();
            timerOut = new Timer();
            serialPort1 = new SerialPort();
            serialPort1.DataReceived += new SerialDataReceivedEventHandler(serialPort1_DataReceived);
            serialPort1.PortName = COMname;
            serialPort1.BaudRate = 9600;
            serialPort1.DataBits = 8;
            timer1.Elapsed += new ElapsedEventHandler(timer1_Elapsed);
            timerOut.Elapsed += new ElapsedEventHandler(timerOut_Elapsed);
            reset();
            timerOut.Stop();
        }

        /// <summary>
        /// Prepares one read: clears the result and buffer, swaps in an unsignalled event, leaves
        /// the quiet timer stopped at one second and restarts the timeout countdown from zero.
        /// </summary>
        private void reset()
        {
            _Person = null;
            sb = new StringBuilder();
            if (rst != null)
            {
                rst.Close();
            }
            rst = new System.Threading.ManualResetEvent(false);
            timer1.Interval = 1000.0;
            timer1.Enabled = true;
            timer1.Stop();
            timerOut.Interval = _timeout;
            timerOut.Enabled = true;
            timerOut.Stop();
            timerOut.Start();
            Errors = new List<string>();
        }

        /// <summary>
        /// Probes the port: an open port counts as present; otherwise it is opened and closed at
        /// once, and any exception means false.
        /// </summary>
        public bool getdev()
        {
            if (serialPort1.IsOpen)
            {
                return true;
            }
            else
            {
                try
                {
                    serialPort1.Open();
                    serialPort1.Close();
                    return true;
                }
                catch (Exception e) { return false; }
            }
        }

        /// <summary>
        /// Fires when no data arrived within the timeout; clears the result and releases the waiter
        /// with an error.
        /// </summary>
        private void timerOut_Elapsed(object sender, ElapsedEventArgs e)
        {
            _Person = null;
            Errors.Add("Tiempo Expirado");
            rst.Set();
            timerOut.Stop();
        }


        /// <summary>
        /// Blocks until a scan is parsed, the timeout fires or abort is called. An already open
        /// port is closed first, so each read starts on a freshly opened port. If opening throws,
        /// the wait is skipped and a message naming the port is added; parsing and timeout errors
        /// follow it in Exceptions.
        /// </summary>
        public Person Getidentity(out List<string> Exceptions)
        {
            reset();
            serialPort1.Encoding = Encoding.Default;
            Exceptions = new List<string>();
            try
            {
                rst.Reset();
                if (serialPort1.IsOpen)
                {
                    serialPort1.Close();
                }
                if (!serialPort1.IsOpen)
                {
                    serialPort1.Open();
                }
                rst.WaitOne();
            }
            catch (Exception e)
            {
                Exceptions.Add("No se pudo Encotrar el lector de codigo de barras conectado " + serialPort1.PortName);
            }
            Exceptions.AddRange(Errors);
            return _Person;
        }

        /// <summary>
        /// Runs once the scanner has been quiet for a second, so the whole buffered scan is parsed
        /// in one go.
        /// </summary>
        private void timer1_Elapsed(object sender, ElapsedEventArgs e)
        {
            timer1.Stop();
            processidentity(sb.ToString());
        }

        /// <summary>
        /// Empty data leaves the result null, as reset set it, and only releases the waiter. Data
        /// is read as a fixed-width card record when it has a token with two digits followed by two
        /// letters and a token starting with 0 and a letter F to M; anything else goes to the
        /// format reader.
        /// </summary>
        private void processidentity(string data)
        {
            if (data != string.Empty)
            {
                DataRead = string.Empty;
                var array = data.Split(' ');
                var arrayResult = array.Where(fi => fi != "").ToList<string>();
                var cardPattern = "[0-9][0-9][a-zA-Z][a-zA-Z]";
                var numberToken = "";


                var indexIni = -1;
                var indexFin = -1;
                // The card pattern is not anchored, so it matches anywhere inside a token;
                // FindIndex keeps the first matching token.
                indexIni = arrayResult.FindIndex(fi => new Regex(cardPattern).IsMatch(fi));
                indexFin = arrayResult.FindIndex(fi => new Regex("^0[F-M]").IsMatch(fi));
                if (indexIni > -1 && indexFin > -1)
                {
                    //Es un formato carnet
                    numberToken = arrayResult[indexIni];
                    //extraigo la cedula
                    var letter = new Regex("^[a-zA-Z]+$");
                    List<char> numberChars = numberToken.ToCharArray().ToList();
                    // The characters before the first letter of the token form the candidate
                    // number, e.g. token "001234567890AB" gives "001234567890".
                    var firstLetter = numberChars.FindIndex(fi => letter.IsMatch(fi.ToString()));
                    var idNumber = numberToken.Substring(0, firstLetter);
                    long value = 0;
                    var values = string.Empty;
                    // Only the last ten characters are kept, e.g. "001234567890" becomes
                    // "1234567890". The record is then cut from the first occurrence of that
                    // number to the end of the last occurrence of the end token. A shorter number
                    // leaves values empty and leads to the error branch.
                    if (idNumber.Length >= 10)
                    {
                        idNumber = idNumber.Substring(idNumber.Length - 10);
                        values = data.Substring(data.IndexOf(idNumber));
                        var end = values.LastIndexOf(arrayResult[indexFin]) + arrayResult[indexFin].Length;
                        values = end <= values.Length ? values.Substring(0, end) : string.Empty;
                    }

                    // Fields sit at fixed offsets from the start of the number: two 23-character
                    // surnames at 10 and 33, two 23-character names at 56 and 79, gender at 103,
                    // birth date at 104 and blood type at 118, so 120 characters are required.
                    // Parsing to long drops leading zeros from the stored number.
                    if (values.Length >= 120 && long.TryParse(idNumber, out value))
                    {
                        _Person = new Person(value.ToString());
                        //todo los apellidos y nombres 
                        _Person.LastName.Add(values.Substring(10, 23).Replace(" ", ""));
                        _Person.LastName.Add(values.Substring(33, 23).Replace(" ", ""));

                        _Person.Names.Add(values.Substring(56, 23).Replace(" ", ""));
                        _Person.Names.Add(values.Substring(79, 23).Replace(" ", ""));

                        _Person.Gender = values.Substring(103, 1);
                        var cumple = values.Substring(104, 8);
                        // The eight-character birth date gets dashes, e.g. "19900315" becomes
                        // "1990-03-15".
                        cumple = cumple.Substring(0, 4) + "-" + cumple.Substring(4, 2) + "-" + cumple.Substring(6);
                        _Person.Birthdate = cumple;
                        _Person.RH = values.Substring(118, 2);
                    }
                    else
                    {
                        _Person = null;
                        Errors.Add("Formato de carnet no valido");
                    }
                }
                else
                {
                    // Data without the card pattern is passed to the mapping files; an empty
                    // result still yields a Person, and formats that could not be loaded give an
                    // error.
                    try
                    {
                        _Person = new Person(reader.getIdentify(data));
                    }
                    catch (Exception e)
                    {
                        _Person = null;
                        Errors.Add(e.Message);
                    }
                }

            }
            // Set after every branch, including empty data, so Getidentity returns as soon as
            // parsing finishes.
            rst.Set();
        }

        /// <summary>
        /// Raised for each incoming chunk. Both timers stop so that a scan spread over several
        /// chunks is gathered before parsing, and the quiet timer restarts after each chunk. NUL
        /// characters become spaces, so they split tokens in the card parsing.
        /// </summary>
        private void serialPort1_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            timer1.Stop();
            timerOut.Stop();
            SerialPort sp = (SerialPort)sender;
            indata = sp.ReadExisting().Replace("\0", " ");
            text(indata);
            timer1.Start();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases a blocked Getidentity early; the result is whatever has been parsed so far,
        /// normally null.
        /// </summary>
        public void abort()
        {
            rst.Set();
        }

        /// <summary>
        /// Managed members are released only when called from Dispose, and repeated calls do
        /// nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            if (disposing)
            {
                serialPort1.Dispose();
                timer1.Dispose();
                timerOut.Dispose();
                rst.Close();
            }
            disposed = true;
        }

        ~CodeBar()
        {
            Dispose(false);
        }
    }
}
