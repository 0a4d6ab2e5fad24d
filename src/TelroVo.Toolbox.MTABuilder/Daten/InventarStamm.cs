/*
 * Holds one record of 83 string values as public auto-properties with getters and setters, with no
 * methods, parsing or checks. Each property sits at a numbered position. Unnamed slots are FeldNN,
 * and named slots such as WGID, INVENTARNR, KONTONR or the paired WJBEG and WJEND values replace
 * the FeldNN of their position. No property is initialized, so every value is null until assigned,
 * and every value stays as the text it was given.
 */
using System.Windows.Forms;

namespace TelroVo.Toolbox.MTABuilder.Daten
{
    public class InventarStamm
    {
        public string Feld01 { get; set; }
        /// <summary>
        /// WGID is at position 2 here, as it is in InventarBewegung. INVENTARNR and KONTONR are at
        /// positions 32 and 34, but in InventarEntwicklung they sit at positions 3 and 2, so equal
        /// names do not mean equal positions across these classes.
        /// </summary>
        public string WGID { get; set; }
        public string Feld03 { get; set; }
        public string AFAARTTEXT { get; set; }
        public string Feld05 { get; set; }
        public string Feld06 { get; set; }
        public string Feld07 { get; set; }
        public string AFABEGINN { get; set; }
        public string Feld09 { get; set; }
        public string AFAPROZ { get; set; }
        public string Feld11 { get; set; }
        /// <summary>
        /// AHKBETRAGWJBEG and AHKBETRAGWJEND occupy consecutive positions 12 and 13. In the same
        /// way, NAFAVJ and NAFAWJEND sit at 45 and 46, and STWERTWJBEG and STWERTWJEND at 58 and
        /// 59.
        /// </summary>
        public string AHKBETRAGWJBEG { get; set; }
        public string AHKBETRAGWJEND { get; set; }
        public string AHKDATUM { get; set; }
        public string Feld15 { get; set; }
        public string Feld16 { get; set; }
        public string Feld17 { get; set; }
        public string Feld18 { get; set; }
        public string Feld19 { get; set; }
        public string Feld20 { get; set; }
        public string Feld21 { get; set; }
        public string Feld22 { get; set; }
        public string Feld23 { get; set; }
        public string Feld24 { get; set; }
        public string Feld25 { get; set; }
        public string Feld26 { get; set; }
        public string Feld27 { get; set; }
        public string GESND { get; set; }
        public string Feld29 { get; set; }
        public string Feld30 { get; set; }
        public string INVENTARBEZ { get; set; }
        public string INVENTARNR { get; set; }
        public string Feld33 { get; set; }
        public string KONTONR { get; set; }
        public string Feld35 { get; set; }
        public string Feld36 { get; set; }
        public string Feld37 { get; set; }
        public string Feld38 { get; set; }
        public string Feld39 { get; set; }
        public string Feld40 { get; set; }
        public string Feld41 { get; set; }
        public string Feld42 { get; set; }
        public string Feld43 { get; set; }
        public string Feld44 { get; set; }
        public string NAFAVJ { get; set; }
        public string NAFAWJEND { get; set; }
        /// <summary>
        /// RESTBEGZEIT at position 47 is followed by unnamed slots 48 and 49 before SAFAARTTEXT at
        /// position 50.
        /// </summary>
        public string RESTBEGZEIT { get; set; }
        public string Feld48 { get; set; }
        public string Feld49 { get; set; }
        public string SAFAARTTEXT { get; set; }
        public string Feld51 { get; set; }
        public string SAFAAUFGEVJ { get; set; }
        public string Feld53 { get; set; }
        public string Feld54 { get; set; }
        public string Feld55 { get; set; }
        public string Feld56 { get; set; }
        public string Feld57 { get; set; }
        public string STWERTWJBEG { get; set; }
        public string STWERTWJEND { get; set; }
        public string Feld60 { get; set; }
        public string Feld61 { get; set; }
        public string Feld62 { get; set; }
        public string Feld63 { get; set; }
        public string Feld64 { get; set; }
        public string Feld65 { get; set; }
        public string Feld66 { get; set; }
        public string Feld67 { get; set; }
        public string Feld68 { get; set; }
        public string Feld69 { get; set; }
        public string Feld70 { get; set; }
        public string Feld71 { get; set; }
        public string Feld72 { get; set; }
        public string Feld73 { get; set; }
        public string Feld74 { get; set; }
        public string Feld75 { get; set; }
        public string Feld76 { get; set; }
        public string Feld77 { get; set; }
        public string Feld78 { get; set; }
        public string Feld79 { get; set; }
        public string Feld80 { get; set; }
        public string Feld81 { get; set; }
        public string Feld82 { get; set; }
        /// <summary>
        /// Position 83 is the last slot. This makes it the widest of the three record classes,
        /// which hold 47, 47 and 83 properties.
        /// </summary>
        public string Feld83 { get; set; }
    }
}
