/*
 * Plain record of per-client conversion settings: old and new client numbers, a name and year, old
 * and new Skr values with their account lengths, a redirect path and a provider name. It holds no
 * logic.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public class ArchivDVD
    {
        public long Berater { get; set; }
        public long Mandant_Nr_Alt { get; set; }
        public long Mandant_Nr_Neu { get; set; }
        public string Name1 { get; set; }
        public string Jahr { get; set; }
        public int Skr_Alt { get; set; }
        public int Laenge_Sachkonten_Alt { get; set; }
        public int Laenge_Personenkonten_Alt { get; set; }
        public int Skr_Neu_Basis { get; set; }
        public string Skr_Neu_Addison { get; set; }
        public int Laenge_Sachkonten_Neu { get; set; }
        public int Laenge_Personenkonten_Neu { get; set; }
        public string Path_Umleitung { get; set; }
        public string Provider { get; set; }
        /// <summary>
        /// Konvertieren defaults to true for every new instance unless a caller clears it.
        /// </summary>
        public bool Konvertieren { get; set; } = true;
    }
}
