/*
 * Internal holder of a file name with start and end strings.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    class Zeitraum
    {
        public string Datei { get; set; }
        public string Anfang { get; set; }
        public string Ende { get; set; }
    }
}
