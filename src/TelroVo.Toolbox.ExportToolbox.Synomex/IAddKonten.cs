/*
 * Declares an internal read-only contract for one record's values: text codes, whole-number
 * fields, dates, a double amount and decimal quantities. Twenty free-text fields and one
 * identifier string are the only members with setters, so code holding the interface can fill or
 * overwrite them after construction. Every other value can only be read through this interface.
 */
using System;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    internal interface IAddKonten
    {
        int ABGESTIMMT { get; }

        int Mandant { get; }

        string KONTO { get; }

        string UktoKONTO { get; }

        int BUCHUNGSKREIS { get; }

        string BUCHUNGSSL { get; }

        /// <summary>
        /// DateTime is a value type, so these date properties can never return null and an
        /// implementation must always supply some date.
        /// </summary>
        DateTime BELEGDATUM { get; }

        string BELEGNR { get; }

        string BUCHSTEUERSL { get; }

        string GEGENKONTO { get; }

        /// <summary>
        /// This is double while KOSTMENGE and TransaktionsBetrag are decimal, and C# needs an
        /// explicit cast to mix them.
        /// </summary>
        double BETRAG { get; }

        string BUCHUNGSTEXT { get; }

        string HERKUNFT { get; }

        string HerkunftText { get; }

        string KOST1 { get; }

        string KOST2 { get; }

        decimal KOSTMENGE { get; }

        string BELEGNR2 { get; }

        string Periode { get; }

        DateTime ErfassungsDatum { get; }

        string ErfasstVon { get; }

        DateTime AenderungsDatum { get; }

        string GeaendertVon { get; }

        string FALLART_13b { get; }

        int BuchungsJahr { get; }

        int BuchungsMonat { get; }

        int JournalSeite { get; }

        DateTime KOSTLEISTUNGSDATUM { get; }

        string WAEHRUNGSID { get; }

        string WaehrungKuerzel { get; }

        /// <summary>
        /// This is a string rather than a number, so any arithmetic with it needs parsing first.
        /// </summary>
        string WKURS { get; }

        decimal TransaktionsBetrag { get; }

        string VORANMELDUNGSZEITRAUM { get; }

        DateTime LEISTUNGSDATUM { get; }

        string BELEGLINK { get; }

        /// <summary>
        /// Unlike the properties above, the twenty free fields are writable through the interface.
        /// </summary>
        string BU_FREIESFELD1 { get; set; }

        string BU_FREIESFELD2 { get; set; }

        string BU_FREIESFELD3 { get; set; }

        string BU_FREIESFELD4 { get; set; }

        string BU_FREIESFELD5 { get; set; }

        string BU_FREIESFELD6 { get; set; }

        string BU_FREIESFELD7 { get; set; }

        string BU_FREIESFELD8 { get; set; }

        string BU_FREIESFELD9 { get; set; }

        string BU_FREIESFELD10 { get; set; }

        string BU_FREIESFELD11 { get; set; }

        string BU_FREIESFELD12 { get; set; }

        string BU_FREIESFELD13 { get; set; }

        string BU_FREIESFELD14 { get; set; }

        string BU_FREIESFELD15 { get; set; }

        string BU_FREIESFELD16 { get; set; }

        string BU_FREIESFELD17 { get; set; }

        string BU_FREIESFELD18 { get; set; }

        string BU_FREIESFELD19 { get; set; }

        string BU_FREIESFELD20 { get; set; }

        string m_BuchungsId { get; set; }
    }
}
