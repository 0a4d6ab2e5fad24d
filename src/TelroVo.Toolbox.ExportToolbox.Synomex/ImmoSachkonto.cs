/*
 * Holds one account row for a mandant and portfolio over a von to ende_periode span as a mutable
 * record. It carries string descriptors and flags and thirteen double plan values, with no logic.
 */
namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    public class ImmoSachkonto
    {
        public int mandant { get; set; }
        public string portfolio { get; set; }
        public string von { get; set; }
        public string ende_periode { get; set; }
        /// <summary>
        /// Konto is capitalized here but konto is lowercase in ImmoFinanzdaten; C# names are
        /// case-sensitive, so these are distinct member names.
        /// </summary>
        public string Konto { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string Name1 { get; set; }
        public string Art { get; set; }
        public string SSL_01 { get; set; }
        public string SSL_12{ get; set; }
        public string Kost1Pflicht { get; set; }
        public string Kost2Pflicht { get; set; }
        public string Gesperrt { get; set; }
        public string Hinweis { get; set; }
        public string Ukto { get; set; }
        /// <summary>
        /// Nothing here computes Planzahl_1_12 from Planzahl1 to Planzahl12; it is set
        /// independently.
        /// </summary>
        public double  Planzahl_1_12 { get; set; }
        public double Planzahl1 { get; set; }
        public double Planzahl2 { get; set; }
        public double Planzahl3 { get; set; }
        public double Planzahl4 { get; set; }
        public double Planzahl5 { get; set; }
        public double Planzahl6 { get; set; }
        public double Planzahl7 { get; set; }
        public double Planzahl8 { get; set; }
        public double Planzahl9 { get; set; }
        public double Planzahl10 { get; set; }
        public double Planzahl11 { get; set; }
        public double Planzahl12 { get; set; }
    }
}
