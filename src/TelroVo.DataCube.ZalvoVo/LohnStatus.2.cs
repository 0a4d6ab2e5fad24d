/*
 * Holds one status row per client number and settlement month, with one string property per step
 * or payment form. Year and month are read from AbrMonat on each call. No string here has a
 * default, so any step that is not assigned reads as null, which is different from an empty
 * string.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    //ODA-Quellname: "LohnStatus"
    public class LohnStatus : IDataItem
    {
        /// <summary>
        /// Int client number. MandantId below is a separate string and is not derived from it.
        /// </summary>
        public int Mandant { get; private set; }
        /// <summary>
        /// Defaults to 1899-12-30, giving year 1899 and month 12 through the two derived properties
        /// until a real month is assigned.
        /// </summary>
        public DateTime AbrMonat { get; private set; } = new DateTime(1899, 12, 30);
        public int AbrMonat_Year { get => Convert.ToInt32(AbrMonat.Year); }
        public int AbrMonat_Month { get => Convert.ToInt32(AbrMonat.Month); }
        /// <summary>
        /// Each status is kept as free text rather than as a bool or enum, so no set of allowed
        /// values is enforced here.
        /// </summary>
        public string Aktion_Undefiniert { get; private set; }
        public string Manuell { get; private set; }
        public string Abrechnung { get; private set; }
        public string ELO2 { get; private set; }
        public string LStAnmeldung { get; private set; }
        public string LStBescheinigung { get; private set; }
        public string Beitragsmeldung { get; private set; }
        public string BeitragsmeldungBNZ { get; private set; }
        public string BeitragsmeldungBNV { get; private set; }
        public string DEUEVMeldung { get; private set; }
        public string AAGAntrag { get; private set; }
        public string ZahlstellenMeldung { get; private set; }
        public string ZVKMeldung { get; private set; }
        public string ZVKMeldungMaler { get; private set; }
        public string Buchungsbeleg { get; private set; }
        public string Verdiensterhebung { get; private set; }
        public string Zahlung_AN { get; private set; }
        public string Zahlung_Finanzamt { get; private set; }
        public string Zahlung_Krankenkasse { get; private set; }
        public string Zahlung_ZVK { get; private set; }
        /// <summary>
        /// The StateZahlForm properties follow the same pattern as the statuses above: plain
        /// strings, null until assigned.
        /// </summary>
        public string StateZahlFormGehalt { get; private set; }
        public string StateZahlFormVWL { get; private set; }
        public string StateZahlFormDauerauftrag { get; private set; }
        public string StateZahlFormPfaendung { get; private set; }
        public string StateZahlFormAbschlag { get; private set; }
        public string StateZahlFormKKBeitrag { get; private set; }
        public string StateZahlFormZVKULAK { get; private set; }
        public string StateZahlFormZVKOFD { get; private set; }
        public string StateZahlFormZVKAllg { get; private set; }
        public string StateZahlFormGruppenunfallFirma { get; private set; }
        public string StateZahlFormFALohnsteuer { get; private set; }
        public string StateZahlFormWertguthaben { get; private set; }
        public string StateZahlFormAuslSV { get; private set; }
        public string MeldungGeruestbau { get; private set; }
        public string UploadPZ { get; private set; }
        public string MeldungBAUDD { get; private set; }
        public string Lohnnachweis { get; private set; }

        /// <summary>
        /// OrgId, OrgIdName and MandantId have no initializer and stay null until assigned.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        /// <summary>
        /// No initializer, so it reads as DateTime.MinValue until assigned.
        /// </summary>
        public DateTime Exportdatum { get; private set; }
    }
}
