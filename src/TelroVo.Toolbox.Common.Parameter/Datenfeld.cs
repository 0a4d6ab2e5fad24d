/*
 * Plain data holder with settable id, Datei, Feld and Description; no behavior.
 */
namespace TelroVo.Toolbox.Common.Parameter
{
    class Datenfeld
    {
        public int id { get; set; }
        public string Datei { get; set; }
        public string Feld { get; set; }
        public string Description { get; set; }

    }
}
