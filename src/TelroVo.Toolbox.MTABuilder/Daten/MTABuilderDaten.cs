/*
 * Plain string records with no logic: KkUmleitung and BkUmleitung pair a source with a target, and
 * InventarBereich and Mandant group identifiers. KkUmleiten fills KkUmleitung from CSV rows.
 */
using System;

namespace TelroVo.Toolbox.MTABuilder.Daten
{
    public class KkUmleitung
    {
        public String KkQuelle { get; set; }
        public String KkZiel { get; set; }
    }
    
    public class BkUmleitung
    {
        public String BkQuelle { get; set; }
        public String BkZiel { get; set; }
    }

    public class InventarBereich
    {
        public String BereichsId { get; set; }
        public String Rechnlegungskennung { get; set; }
        public String Rechnlegungszweck { get; set; }
    }

    public class Mandant
    {
        public String MandNr { get; set; }

        /// <summary>
        /// Fiscal-year bounds are kept as strings, and nothing here parses or checks them.
        /// </summary>
        public string WjVon { get; set; }

        public string WjBis { get; set; }
    }
}
