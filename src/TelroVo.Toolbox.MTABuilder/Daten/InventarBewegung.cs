/*
 * Holds one record of 47 text values as public string properties with getters and setters, with no
 * logic, parsing or validation of its own. The slots are numbered by position. Unnamed slots are
 * called FeldNN after their position, and named slots such as WGID, STWERT or ERLOES take the
 * place of the FeldNN they stand in for. No property has an initializer, so every value is null
 * until something assigns it.
 */
using System.Windows.Forms;

namespace TelroVo.Toolbox.MTABuilder.Daten
{
    public class InventarBewegung
    {
        public string Feld01 { get; set; }
        /// <summary>
        /// This is position 2 of the sequence. Named properties keep their slot's number
        /// implicitly, so the declaration list still counts straight from 1 to 47.
        /// </summary>
        public string WGID { get; set; }
        public string Feld03 { get; set; }
        public string BEWEGDATUM { get; set; }
        public string BEWEGARTNR { get; set; }
        public string BEWEGARTTEXT { get; set; }
        public string Feld07 { get; set; }
        public string Feld08 { get; set; }
        public string STWERT { get; set; }
        public string AHKBETRAG { get; set; }
        public string Feld11 { get; set; }
        public string NAFA { get; set; }
        public string Feld13 { get; set; }
        public string Feld14 { get; set; }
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
        public string FOERDERERST { get; set; }
        public string Feld27 { get; set; }
        public string Feld28 { get; set; }
        public string Feld29 { get; set; }
        public string ERLOES { get; set; }
        public string Feld31 { get; set; }
        public string Feld32 { get; set; }
        public string Feld33 { get; set; }
        public string Feld34 { get; set; }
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
        public string Feld45 { get; set; }
        public string Feld46 { get; set; }
        /// <summary>
        /// This is the last of the 47 slots, and adding another slot means continuing the numbering
        /// at 48.
        /// </summary>
        public string Feld47 { get; set; }
    }
}
