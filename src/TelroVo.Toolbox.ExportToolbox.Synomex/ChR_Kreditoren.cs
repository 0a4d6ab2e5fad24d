namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
	/// <summary>
	/// Klasse die die Daten der Kreditoren der ADdison enthaelt
	/// </summary>
	internal class ChR_Kreditoren
	{
    

        /// <summary>
        /// Plain data holder with no logic; every field stays null until a caller sets it, and
        /// MandantNummer defaults to 0.
        /// </summary>
        public long MandantNummer { get; set; }
        public string KONTO { get; set; }
        public string KURZBEZ { get; set; }
        public string BEZEICHNUNG { get; set; }
        public string BEZEICHNUNG2 { get; set; }
        public string BEZEICHNUNG3 { get; set; }
        public string FREIESFELD1 { get; set; }
        public string FREIESFELD2 { get; set; }
        public string FREIESFELD3 { get; set; }
        public string FREIESFELD4 { get; set; }
        public string FREIESFELD5 { get; set; }
    } // Ende class ChR_Kreditoren
}
