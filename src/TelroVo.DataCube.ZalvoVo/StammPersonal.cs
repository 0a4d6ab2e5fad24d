/*
 * Holds one personnel master record as a data item. Every stored value has a private setter, so it
 * can only be assigned from inside the class. Every date is nullable except Exportdatum. For each
 * nullable date, read-only companion properties split it into year and month, and for four of them
 * also day. These are recomputed on every read, so they always match the date. TryParseOaDate
 * turns a raw value into a date by reading it as an OLE Automation serial number and rejecting
 * anything before 1900.
 */
using System;
using System.Linq;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class StammPersonal : IDataItem
    {
        public DateTime? Austritt { get; private set; }
        /// <summary>
        /// Yields null when Austritt is null; the cast runs only after that check. Example:
        /// Austritt 2021-03-15 gives Jahr 2021, Monat 3, Tag 15.
        /// </summary>
        public int? Austritt_Jahr { get { return Austritt == null ? (int?)null : ((DateTime)Austritt).Year; } }
        public int? Austritt_Monat { get { return Austritt == null ? (int?)null : ((DateTime)Austritt).Month; } }
        public int? Austritt_Tag { get { return Austritt == null ? (int?)null : ((DateTime)Austritt).Day; } }

        public DateTime? Eintritt { get; private set; }
        public int? Eintritt_Jahr { get { return Eintritt == null ? (int?)null : ((DateTime)Eintritt).Year; } }
        public int? Eintritt_Monat { get { return Eintritt == null ? (int?)null : ((DateTime)Eintritt).Month; } }
        public int? Eintritt_Tag { get { return Eintritt == null ? (int?)null : ((DateTime)Eintritt).Day; } }

        public DateTime? GebDatum { get; private set; }
        public int? GebDatum_Jahr { get { return GebDatum == null ? (int?)null : ((DateTime)GebDatum).Year; } }
        public int? GebDatum_Monat { get { return GebDatum == null ? (int?)null : ((DateTime)GebDatum).Month; } }
        public int? GebDatum_Tag { get { return GebDatum == null ? (int?)null : ((DateTime)GebDatum).Day; } }

        public int Mandant { get; private set; }

        public long PersNummer { get; private set; }

        public DateTime? AbrMonatFirst { get; private set; }
        /// <summary>
        /// The AbrMonat dates expose only year and month, with no day component, unlike Eintritt or
        /// AbrZeitpunkt.
        /// </summary>
        public int? AbrMonatFirst_Year { get { return AbrMonatFirst == null ? (int?)null : ((DateTime)AbrMonatFirst).Year; } }
        public int? AbrMonatFirst_Month { get { return AbrMonatFirst == null ? (int?)null : ((DateTime)AbrMonatFirst).Month; } }

        public DateTime? AbrMonatLast { get; private set; }
        public int? AbrMonatLast_Year { get { return AbrMonatLast == null ? (int?)null : ((DateTime)AbrMonatLast).Year; } }
        public int? AbrMonatLast_Month { get { return AbrMonatLast == null ? (int?)null : ((DateTime)AbrMonatLast).Month; } }

        public int AbrGruppe { get; private set; }

        public DateTime? AbrMonat { get; private set; }
        public int? AbrMonat_Year { get { return AbrMonat == null ? (int?)null : ((DateTime)AbrMonat).Year; } }
        public int? AbrMonat_Month { get { return AbrMonat == null ? (int?)null : ((DateTime)AbrMonat).Month; } }

        public DateTime? AbrZeitpunkt { get; private set; }
        public int? AbrZeitpunkt_Year { get { return AbrZeitpunkt == null ? (int?)null : ((DateTime)AbrZeitpunkt).Year; } }
        public int? AbrZeitpunkt_Month { get { return AbrZeitpunkt == null ? (int?)null : ((DateTime)AbrZeitpunkt).Month; } }
        /// <summary>
        /// AbrZeitpunkt is the only Abr date that also exposes its day.
        /// </summary>
        public int? AbrZeitpunkt_Day { get { return AbrZeitpunkt == null ? (int?)null : ((DateTime)AbrZeitpunkt).Day; } }

        public int AbschlagZahlung { get; private set; }

        public int AbschlagZuVerr { get; private set; }

        public int Abteilung { get; private set; }

        public double AnzKiFreibetr { get; private set; }

        public int MitarbeiterTyp { get; private set; }

        public int DLS_Pers_Version { get; private set; }

        public long DLS_Pers_Nr { get; private set; }

        public double Lohnsatz1 { get; private set; }

        public double Lohnsatz2 { get; private set; }

        public double Lohnsatz3 { get; private set; }

        public double Lohnsatz4 { get; private set; }

        public double Lohnsatz5 { get; private set; }

        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }

        public string MandantId { get; private set; }

        public string PersId { get; private set; }

        /// <summary>
        /// As the only non-nullable date, Exportdatum reads as DateTime.MinValue until it is
        /// assigned, and it has no component properties.
        /// </summary>
        public DateTime Exportdatum { get; private set; }

        public string Nr_Name { get; private set; }
        /// <summary>
        /// Unlike Mandant or Abteilung, this int is nullable, so an unset value stays distinct from
        /// 0.
        /// </summary>
        public int? PBI_Betriebzugeh { get; private set; }

        // Versucht einen übergebenen Rohwert (z. B. "43831" = Serial-Date)
        // in ein C#-DateTime zu konvertieren. Gibt null zurück, wenn der Wert nicht interpretierbar ist
        // oder vor dem Jahr 1900 liegt.
        private static DateTime? TryParseOaDate(object raw)
        {
            if (raw == null) return null;

            double num;
            // Invariant culture is tried first so "43831.5" parses on any machine. The second call
            // uses the current culture, which catches values written with that culture's decimal
            // separator, such as a comma. NumberStyles.Float does not accept thousands separators,
            // so a comma is left to the second call.
            if (!(double.TryParse(Convert.ToString(raw), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out num)
                || double.TryParse(Convert.ToString(raw), out num)))
            {
                // Text that fails both parses, such as a name, yields null instead of throwing.
                return null;
            }

            try
            {
                // FromOADate counts whole days from 1899-12-30 and reads the fraction as time of
                // day, so 2.5 becomes 1900-01-01 12:00. Serials outside its accepted range throw.
                var dt = DateTime.FromOADate(num);
                // The year test rejects every serial below 2, for example 0 (1899-12-30) or 1.5
                // (1899-12-31 12:00), as well as negative values.
                return dt.Year >= 1900 ? (DateTime?)dt : null;
            }
            catch
            {
                // An out-of-range serial is turned into null here, so callers see the same result
                // as for unparseable text.
                return null;
            }
        }
    }
}
