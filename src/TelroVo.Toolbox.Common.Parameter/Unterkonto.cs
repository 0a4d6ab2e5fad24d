/*
 * Holds one set of account values as properties and fills them from loosely typed arguments
 * through two methods, both of which return null.
 */
using System;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class Unterkonto
    {
        public string KONTO { get; set; }
        public string UKTO_KONTONR { get; set; }
        public string UKTO_KONTOBEZEICHNUNG { get; set; }
        public string SATZARTUKTO { get; set; }
        public long MANDANT { get; set; }
        public string BUCHUNGSDATUMTAG { get; set; }

        /// <summary>
        /// Sets the record type to "UK"; Convert.ToInt64 throws on non-numeric text,
        /// Convert.ToString turns null into an empty string, and the name must not be null.
        /// </summary>
        public object UnterkontoSachkontoErmitteln(object MandantNeu, object wjBeginn, object UnterkontoNummer, string UnterkontoBezeichnung, object Hauptkonto)
        {
            SATZARTUKTO = "UK";
            MANDANT = Convert.ToInt64(MandantNeu);
            BUCHUNGSDATUMTAG = Convert.ToString(wjBeginn);
            KONTO =  Convert.ToString(Hauptkonto);
            UKTO_KONTONR = Convert.ToString(UnterkontoNummer);
            UKTO_KONTOBEZEICHNUNG = UnterkontoBezeichnung.Replace("\"", "");

            return null;
        }

        /// <summary>
        /// Only KONTO and UKTO_KONTONR change; the other values stay as set before.
        /// </summary>
        public object UnterkontoBuchungErmitteln(object Hauptkonto, object UnterkontoNummer)
        {
            KONTO = Convert.ToString(Hauptkonto);
            UKTO_KONTONR = Convert.ToString(UnterkontoNummer);

            return null;
        }
    }
}
