/*
 * Holds one cost posting row as a flat set of values that are read-only from outside, for the data
 * cube behind IDataItem. Dates and amounts are stored, while the year, month and day figures are
 * computed on each read from the two stored dates, so they always follow those dates. The text
 * fields fall into two groups: those given an initial value start empty, and the rest, such as
 * WjId or OrgId, start null until assigned.
 */
namespace TelroVo.DataCube.ZalvoVo
{
    using System;

    public class Kost2Bewegung : IDataItem
    {
        public string KostenartBezeichnung { get; private set; } = string.Empty;
        /// <summary>
        /// Until assigned this holds 1899-12-30, so PeriodeDatum_Jahr reads 1899 and
        /// PeriodeDatum_Periode reads 12.
        /// </summary>
        public DateTime PeriodeDatum { get; private set; } = (new DateTime(1899, 12, 30));
        public int PeriodeDatum_Jahr { get { return Convert.ToInt32(this.PeriodeDatum.Year); } }
        /// <summary>
        /// The period number is simply the calendar month, so it ranges from 1 to 12.
        /// </summary>
        public int PeriodeDatum_Periode { get { return Convert.ToInt32(this.PeriodeDatum.Month); } }
        /// <summary>
        /// Returns whatever BELEGDATUM holds and has no storage of its own, so the two can never
        /// differ.
        /// </summary>
        public DateTime FkBELEGDATUM { get { return this.BELEGDATUM; } }
        public DateTime BELEGDATUM { get; private set; } = (new DateTime(1899, 12, 30));
        public int BELEGDATUM_Jahr { get { return Convert.ToInt32(this.BELEGDATUM.Year); } }
        public int BELEGDATUM_Monat { get { return Convert.ToInt32(this.BELEGDATUM.Month); } }
        public int BELEGDATUM_Tag { get { return Convert.ToInt32(this.BELEGDATUM.Day); } }
        public string BELEGNR { get; private set; } = string.Empty;
        public string BELEGNR2 { get; private set; } = string.Empty;
        public int Konto { get; private set; }
        public int KontoKlasse { get; private set; }
        public string KontoBezeichnung { get; private set; } = string.Empty;
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        public double Betrag { get; private set; }
        public double BETRAG_Soll { get; private set; }
        public double BETRAG_Haben { get; private set; }
        public double BETRAG_VzTausch { get; private set; }
        public double BETRAG_ABS { get; private set; }
        public string Vorzeichen { get; private set; } = string.Empty;
        /// <summary>
        /// Unlike the initialised strings above, this and the following text fields default to
        /// null.
        /// </summary>
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string KostId { get; private set; }
        public DateTime Exportdatum { get; private set; }
        public int Mandant { get; private set; }
        public int KstNr { get; private set; }
        public string Bezeichnung { get; private set; }
        public string KstNr_Bezeichnung { get; private set; }
        public int Kostenart { get; private set; }
    }
}
