/*
 * Four string parts with the same names as EstructuraEnrolamiento, but with no flag and no string
 * building.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    public struct EstructuraValidacionDispositivos
    {
        public string biograficos { get; set; }
        public string foto { get; set; }
        public string firma { get; set; }
        public string huellas { get; set; }
    }
}
