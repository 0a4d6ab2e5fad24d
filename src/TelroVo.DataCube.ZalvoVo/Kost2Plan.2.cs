/*
 * Holds one cost planning row that pairs actual (Ist) and planned (Plan) amounts for the same
 * period, cost type and cost centre, as values behind IDataItem that are read-only from outside.
 * Each side carries the same set of amount variants and its own sign text, so the two can be
 * compared field by field. Only the period date feeds computed values; every other field is
 * stored.
 */
namespace TelroVo.DataCube.ZalvoVo
{
    using System;

    public class Kost2Plan : IDataItem
    {
        public string KostenartBezeichnung { get; private set; } = string.Empty;
        /// <summary>
        /// Starts at 1899-12-30, which gives year 1899 and period 12 from the two properties below
        /// until a period is set.
        /// </summary>
        public DateTime PeriodeDatum { get; private set; } = (new DateTime(1899, 12, 30));
        public int PeriodeDatum_Jahr { get { return Convert.ToInt32(this.PeriodeDatum.Year); } }
        public int PeriodeDatum_Periode { get { return Convert.ToInt32(this.PeriodeDatum.Month); } }
        public double Betrag_Ist { get; private set; }
        public double BETRAG_Ist_Soll { get; private set; }
        public double BETRAG_Ist_Haben { get; private set; }
        public double BETRAG_Ist_VzTausch { get; private set; }
        public double BETRAG_Ist_ABS { get; private set; }
        public string Vorzeichen_Ist { get; private set; } = string.Empty;
        public double Betrag_Plan { get; private set; }
        public double BETRAG_Plan_Soll { get; private set; }
        public double BETRAG_Plan_Haben { get; private set; }
        public double BETRAG_Plan_VzTausch { get; private set; }
        public double BETRAG_Plan_ABS { get; private set; }
        public string Vorzeichen_Plan { get; private set; } = string.Empty;
        /// <summary>
        /// This and the following text fields have no initial value, so they are null until
        /// assigned, while Vorzeichen_Ist and Vorzeichen_Plan start empty.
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
