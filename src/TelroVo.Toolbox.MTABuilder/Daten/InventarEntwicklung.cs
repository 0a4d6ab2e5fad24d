/*
 * Holds one record of 47 string values, each a public auto-property with a getter and setter and
 * no behavior of its own. The slots are numbered by position. Unnamed ones are FeldNN, while
 * KONTONR, INVENTARNR and AFAZUGANG take the places of positions 2, 3 and 20. No property has an
 * initializer, so an unassigned slot reads as null.
 */
using System.Windows.Forms;

namespace TelroVo.Toolbox.MTABuilder.Daten
{
    public class InventarEntwicklung
    {
        public string Feld01 { get; set; }
        /// <summary>
        /// KONTONR and INVENTARNR also appear as properties of InventarStamm under the same names,
        /// but nothing in these classes links the two types.
        /// </summary>
        public string KONTONR { get; set; }
        public string INVENTARNR { get; set; }
        public string Feld04 { get; set; }
        public string Feld05 { get; set; }
        public string Feld06 { get; set; }
        public string Feld07 { get; set; }
        public string Feld08 { get; set; }
        public string Feld09 { get; set; }
        public string Feld10 { get; set; }
        public string Feld11 { get; set; }
        public string Feld12 { get; set; }
        public string Feld13 { get; set; }
        public string Feld14 { get; set; }
        public string Feld15 { get; set; }
        public string Feld16 { get; set; }
        public string Feld17 { get; set; }
        public string Feld18 { get; set; }
        public string Feld19 { get; set; }
        public string AFAZUGANG { get; set; }
        public string Feld21 { get; set; }
        public string Feld22 { get; set; }
        public string Feld23 { get; set; }
        public string Feld24 { get; set; }
        public string Feld25 { get; set; }
        public string Feld26 { get; set; }
        public string Feld27 { get; set; }
        public string Feld28 { get; set; }
        public string Feld29 { get; set; }
        public string Feld30 { get; set; }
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
        /// Position 47 closes the record. The slot count matches InventarBewegung, but the named
        /// positions differ.
        /// </summary>
        public string Feld47 { get; set; }
    }
}
