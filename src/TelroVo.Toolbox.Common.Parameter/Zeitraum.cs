/*
 * Plain data holder with settable id and Datei, Anfang, Ende strings; nothing validates them.
 */
namespace TelroVo.Toolbox.Common.Parameter
{
    class Zeitraum
    {
        public int id { get; set; }

        public string Datei { get; set; }
        public string Anfang { get; set; }
        public string Ende { get; set; }
    }
}
