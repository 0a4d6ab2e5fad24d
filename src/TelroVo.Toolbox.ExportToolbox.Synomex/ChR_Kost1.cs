namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
	/// <summary>
	/// Klasse die die Daten der Kostenstellen der ADdison enthaelt
	/// </summary>
	internal class ChR_Kost1
	{

        /// <summary>
        /// Plain data holder; the string fields stay null until set, so output writers must
        /// tolerate null.
        /// </summary>
        public long MandantNummer { get; set; }
        public string KostNummer { get; set; }
        public string Bezeichnung { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string Verantwortlich { get; set; }

    } // Ende class ChR_Kost1
}
