/*
 * Turns scanner output into an identity number, either by stripping whitespace from plain text or
 * by matching XML against mapping files. The constructor loads every .xml file in the given
 * directory once, keyed by file name. A load failure is kept and reported only when XML input
 * arrives. For XML input, the scan is parsed and its top-level element names are compared with
 * each format file. The tag names listed as Id under Mapa in Mapeador.xml select which scanned
 * element's text is returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;
namespace Calrilix.ReaderCodeBar.XmlReader
{
    class GestorXml : IReaderFormat
    {
        private string _Path;
        private XmlDocument _Mapeador;
        private Dictionary<string, XmlDocument> _Formats;
        /// <summary>
        /// First exception from loading; files read before it stay in the dictionary.
        /// </summary>
        private Exception _LoadError;

        public GestorXml(string path)
        {
            _Path = path;
            _Formats = new Dictionary<string, XmlDocument>();
            try
            {
                var fileEntries = Directory.GetFiles(_Path, "*.xml");
                foreach (var item in fileEntries)
                {
                    // Key is the file name.
                    var fileName = Path.GetFileName(item);
                    _Formats.Add(fileName, loadXML(item));
                }
            }
            catch (Exception e)
            {
                _LoadError = e;
            }
        }

        private XmlDocument loadXML(string Path)
        {
            XmlDocument document = new XmlDocument();
            document.Load(Path);
            return document;
        }

        /// <summary>
        /// Parses the scan with no resolver, so external references are not fetched. It returns the
        /// key of the first format other than Mapeador.xml whose top-level nodes all have the name
        /// of a top-level scanned node. No match returns an empty string, and any parse or cast
        /// failure returns a fixed message. Document is set even on failure, possibly left empty.
        /// </summary>
        private string getMap(string data, out XmlDocument Document)
        {
            Document = null;
            try
            {
                Document = new XmlDocument();
                Document.XmlResolver = null;
                Document.LoadXml(data);
                var matches = false;
                foreach (var item in _Formats)
                {
                    if (item.Key != "Mapeador.xml")
                    {
                        foreach (object n in Document.ChildNodes)
                        {
                            foreach (object k in item.Value.ChildNodes)
                            {
                                XmlElement scanNode = (XmlElement)n;
                                XmlElement formatNode = (XmlElement)k;
                                if (formatNode.Name == scanNode.Name)
                                {
                                    matches = true;
                                }
                                else
                                {
                                    matches = false;
                                    break;
                                }
                            }
                            if (matches) { return item.Key; }
                        }
                    }
                }

            }
            catch (Exception e)
            {
                return "No se encontro ningun papa que coincida con la los datos de entrada";
            }
            return "";
        }

        #region IReaderFormat Members

        /// <summary>
        /// Any "&lt;" marks XML input, and text before the first one is dropped. The first Mapa, Id
        /// and scanned element found, in that order, wins. Without a Mapeador.xml entry the lookup
        /// throws, and the caller records that as an error. Plain input loses spaces and line
        /// breaks, e.g. "12 34\r\n" becomes "1234".
        /// </summary>
        public string getIdentify(string datarequired)
        {
            if (datarequired.Contains("<"))
            {
                if (_LoadError != null)
                {
                    throw new InvalidOperationException("No se pudieron cargar los formatos de " + _Path + ": " + _LoadError.Message, _LoadError);
                }
                datarequired = datarequired.Substring(datarequired.IndexOf("<"));
                XmlDocument scan = null;
                var values = getMap(datarequired, out scan);
                if (values != null)
                {
                    var maps = _Formats["Mapeador.xml"].GetElementsByTagName("Mapa");
                    foreach (object k in maps)
                    {
                        XmlElement map = (XmlElement)k;
                        var nodeList = map.GetElementsByTagName("Id");
                        foreach (object i in nodeList)
                        {
                            XmlElement idTag = (XmlElement)i;
                            var points = scan.GetElementsByTagName(idTag.InnerText);
                            foreach (object n in points)
                            {
                                XmlElement point = (XmlElement)n;
                                return point.InnerText;
                            }
                        }
                    }
                }
            }
            else
            {
                var identity = datarequired.Replace('\n', ' ').Replace('\r', ' ');
                identity = identity.Replace(" ", "");
                return identity;
            }
            return "";
        }

        #endregion
    }
}
