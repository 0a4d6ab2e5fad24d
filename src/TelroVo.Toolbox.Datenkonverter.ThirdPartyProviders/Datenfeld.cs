/*
 * Internal pair of a field name string and its description text.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    class Datenfeld
    {
        public string Feld { get; set; }
        public string Description { get; set; }
    }
}
