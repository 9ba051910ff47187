/*
 * Declares the single operation that turns raw scanner text into an identity string.
 */
namespace Calrilix.ReaderCodeBar.XmlReader
{
    interface IReaderFormat
    {
        string getIdentify(string datarequired);
    }
}
