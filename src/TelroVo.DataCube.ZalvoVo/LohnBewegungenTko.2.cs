/*
 * Holds one payroll movement row, a wage-type booking for one person and client, as values behind
 * IDataItem that are read-only from outside. The billing month and the settlement month are stored
 * dates. Their year and month, the billing-month display strings, the combined wage-type label and
 * the DlsId key are all computed on each read, so they always match the stored fields. Cost centre
 * and cost object are unsigned numbers, each paired with its name.
 */
namespace TelroVo.DataCube.ZalvoVo
{
    using System;

    public class LohnBewegungenTko : IDataItem
    {
        public int Mandant { get; private set; }
        public long PersNummer { get; private set; }
        public int PlanLoA { get; private set; }
        public int LohnartenNummer { get; private set; }
        public string LohnartenBezeichnung { get; private set; } = string.Empty;
        /// <summary>
        /// Joins number and name with " - ", so with default values it yields "0 - ".
        /// </summary>
        public string Nr_Bezeichnung { get { return $"{this.LohnartenNummer} - {this.LohnartenBezeichnung}"; } }
        public int Herkunft { get; private set; }
        public string Herkunft_Bezeichnung { get; private set; } = string.Empty;
        public int AbrStatus { get; private set; }
        public string AbrStatus_Bezeichnung { get; private set; } = string.Empty;
        /// <summary>
        /// Until assigned this holds 1899-12-30, so the year and month properties below read 1899
        /// and 12.
        /// </summary>
        public DateTime Abrechnungsmonat { get; private set; } = (new DateTime(1899, 12, 30));
        public int Abrechnungsmonat_Jahr { get { return Convert.ToInt32(Abrechnungsmonat.Year); } }
        public int Abrechnungsmonat_Monat { get { return Convert.ToInt32(Abrechnungsmonat.Month); } }
        /// <summary>
        /// The month comes first and is not zero-padded, so the default date gives "12.1899" and a
        /// March date gives a single digit 3 before the dot.
        /// </summary>
        public string PBI_Abrechnungsmonat_MY { get { return $"{this.Abrechnungsmonat_Monat}.{this.Abrechnungsmonat_Jahr}"; } }
        /// <summary>
        /// Same parts in year-first order: the default date gives "1899.12", and months below 10
        /// stay one digit here too.
        /// </summary>
        public string PBI_Abrechnungsmonat_YM { get { return $"{this.Abrechnungsmonat_Jahr}.{this.Abrechnungsmonat_Monat}"; } }
        public int Version { get; private set; }
        public DateTime Verrechnungsmonat { get; private set; } = (new DateTime(1899, 12, 30));
        public int Verrechnungsmonat_Jahr { get { return Convert.ToInt32(Verrechnungsmonat.Year); } }
        public int Verrechnungsmonat_Monat { get { return Convert.ToInt32(Verrechnungsmonat.Month); } }
        /// <summary>
        /// Stored text, not derived from Verrechnungsmonat, so nothing here keeps it in step with
        /// that date.
        /// </summary>
        public string PBI_Verrechnungsmonat { get; private set; } = string.Empty;
        public int BewDatumTag { get; private set; }
        public double Lohnsatz { get; private set; }
        public double Prozentsatz { get; private set; }
        public double Tage { get; private set; }
        public double StundenEinheit { get; private set; }
        public double Betrag { get; private set; }
        public uint Kostenstelle { get; private set; }
        public string KostenstellenBezeichnung { get; private set; } = string.Empty;
        public uint Kostentraeger { get; private set; }
        public string KostentraegerBezeichnung { get; private set; } = string.Empty;
        public int KontoBuchungsbeleg { get; private set; }
        public int Kostenart { get; private set; }
        public int Kostenart2 { get; private set; }
        public int VerknuepfteLohnart { get; private set; }= 0;
        public int DLS_Lohnartennummer { get; private set; }
        public double DLS_PauschalsteuerPrz { get; private set; }
        public int DLS_Pers_Version { get; private set; }
        public string DLS_Steuerschluessel { get; private set; } = string.Empty;
        public string DLS_Masseinheit { get; private set; } = string.Empty;
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string PersId { get; private set; }
        /// <summary>
        /// Combines PersId and DLS_Pers_Version with an underscore; string interpolation renders a
        /// null PersId as empty text, so the defaults give "_0".
        /// </summary>
        public string DlsId { get { return $"{this.PersId}_{this.DLS_Pers_Version}"; } }
        public string SatzId { get; private set; } = string.Empty;
        public DateTime Exportdatum { get; private set; }
    }
}
