/*
 * Holds one row of values as a mutable record with public get/set properties and no logic: string
 * identifiers and text, a double betrag, a double EB, and three parallel runs of fourteen doubles
 * each (Soll01–Soll14, Haben01–Haben14, Bewegung01–Bewegung14). Nothing links or validates the
 * fields, so any consistency between the runs is left to whatever code fills them.
 */
namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    public class ImmoFinanzdaten
    {
        /// <summary>
        /// mandant is the only integer key here; it and portfolio appear with the same names and
        /// types on ImmoMandant and ImmoSachkonto.
        /// </summary>
        public int mandant { get; set; }
        public string portfolio  { get; set; }
        public string ueberbauung  { get; set; }
        public string baukoerper  { get; set; }
        public string projekt  { get; set; }
        public string kontoplan_id { get; set; }
        public string kontogruppe1_id { get; set; }
        public string kontogruppe2_id { get; set; }
        public string konto { get; set; }
        public string timec { get; set; }
        public string variant { get; set; }
        /// <summary>
        /// von and ende_periode are plain strings, so neither their date format nor their order is
        /// checked here.
        /// </summary>
        public string von { get; set; }
        public string ende_periode { get; set; }
        /// <summary>
        /// This is a string, not a bool, so any value, including null, is accepted.
        /// </summary>
        public string eingabe_aggr_disabled { get; set; }
        /// <summary>
        /// Doubles default to 0 when never set, so an unset amount looks the same as a real zero.
        /// </summary>
        public double betrag { get; set; }
        public string overwritec { get; set; }
        public string notiz { get; set; }
        public double EB { get; set; }
        /// <summary>
        /// Each run uses two-digit suffixes 01 to 14 and there is no array, so code that walks the
        /// periods must address each property by name.
        /// </summary>
        public double Soll01 { get; set; }
        public double Soll02 { get; set; }
        public double Soll03 { get; set; }
        public double Soll04 { get; set; }
        public double Soll05 { get; set; }
        public double Soll06 { get; set; }
        public double Soll07 { get; set; }
        public double Soll08 { get; set; }
        public double Soll09 { get; set; }
        public double Soll10 { get; set; }
        public double Soll11 { get; set; }
        public double Soll12 { get; set; }
        public double Soll13 { get; set; }
        public double Soll14 { get; set; }
        public double Haben01 { get; set; }
        public double Haben02 { get; set; }
        public double Haben03 { get; set; }
        public double Haben04 { get; set; }
        public double Haben05 { get; set; }
        public double Haben06 { get; set; }
        public double Haben07 { get; set; }
        public double Haben08 { get; set; }
        public double Haben09 { get; set; }
        public double Haben10 { get; set; }
        public double Haben11 { get; set; }
        public double Haben12 { get; set; }
        public double Haben13 { get; set; }
        public double Haben14 { get; set; }
        public double Bewegung01 { get; set; }
        public double Bewegung02 { get; set; }
        public double Bewegung03 { get; set; }
        public double Bewegung04 { get; set; }
        public double Bewegung05 { get; set; }
        public double Bewegung06 { get; set; }
        public double Bewegung07 { get; set; }
        public double Bewegung08 { get; set; }
        public double Bewegung09 { get; set; }
        public double Bewegung10 { get; set; }
        public double Bewegung11 { get; set; }
        public double Bewegung12 { get; set; }
        public double Bewegung13 { get; set; }
        public double Bewegung14 { get; set; }
    }
}
