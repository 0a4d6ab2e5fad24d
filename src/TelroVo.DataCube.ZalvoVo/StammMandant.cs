/*
 * Reads one client's master data from the bookkeeping suite's object model, flattens it into a
 * single StammMandant row and writes that row to the StammMandant SQL table, inserting it when its
 * MandantId key is new and updating it otherwise. GetMandantStammdaten fills a fresh instance
 * field by field, choosing company or private sources by the client's type flags, and hands it to
 * InsertOrUpdateStammMandant, which binds every value through AddNullableValue and then records
 * the affected row count through Sql_Helper. A second path lists a client's fiscal years:
 * WirtschaftsjahreHolen and Get_Wirtschaftsjahre_ClearPerID attach a bookkeeping project, let the
 * private readers replace gallaNex.Liste_Wirtschaftsjahre from the highest index down, and then
 * append text entries for those years to other lists on the shared gallaNex object. All properties
 * have private setters, so values are set only inside this class.
 */
using Addison.Connect.AFibu;
using Addison.Connect.ABasic;
using System;
using System.Collections.Generic;
using TelroVo.DataCube.Parameter;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Each instance is one output row. GetMandantStammdaten creates a new instance for the row it
    /// builds, so the instance the method is called on serves only as an entry point and its own
    /// properties are never filled by that method.
    /// </summary>
    public class StammMandant : IDataItem
    {
        /// <summary>
        /// Client number copied from faktoren.MandantNummer. Together with OrgIdName it forms
        /// MandantId, and it prefixes Nr_Name1 and Nr_KurzBez, so it must be set before those are
        /// built at the end of GetMandantStammdaten.
        /// </summary>
        public int Mandant { get; private set; }
        /// <summary>
        /// Takes the suite's client ID when that is non-empty; otherwise GetMandantStammdaten
        /// builds OrgIdName, an underscore and the client number, e.g. OrgIdName A and client 12
        /// give A_12, which is the same text as MandantId for that row.
        /// </summary>
        public string MandantGuid { get; private set; } = string.Empty;
        /// <summary>
        /// Starts as the suite's main name cut to 250 characters; for company clients and private
        /// clients with a company, a non-empty company name then replaces it. Nr_Name1 and the
        /// KURZBEZ fallback are built from whichever value is left at the end.
        /// </summary>
        public string Name1 { get; private set; }
        public string Name2 { get; private set; }
        /// <summary>
        /// Short name from the suite; when that is empty it takes the final Name1, which may
        /// already be the company name, so Nr_KurzBez carries a name part whenever Name1 has one.
        /// </summary>
        public string KURZBEZ { get; private set; }
        /// <summary>
        /// Address and contact fields from Strasse to Url come from the company record for company
        /// and private-with-company clients, and from the private record for every other type,
        /// including unbekannt. Each value passes through Statics.Truncate with a limit of 250.
        /// </summary>
        public string Strasse { get; private set; }
        public string Plz { get; private set; }
        public string Ort { get; private set; }
        public string Land { get; private set; }
        public string PlzPostfach { get; private set; }
        public string Postfach { get; private set; }
        public string PlzGross { get; private set; }
        public string Tel1Nr { get; private set; }
        public string Tel2Nr { get; private set; }
        public string Fax { get; private set; }
        public string Mobil { get; private set; }
        public string Email { get; private set; }
        public string Url { get; private set; }
        /// <summary>
        /// Business purpose, read only for the two company types. It is cut to 250 characters only
        /// when longer than 254, so a 252-character text is stored whole while a 300-character text
        /// is shortened. Clients without a company part get an empty string.
        /// </summary>
        public string UnternehmensGegenstand { get; private set; }
        /// <summary>
        /// Legal form read with the key Rechtsform through the suite's string indexer, and only for
        /// the two company types; every other client keeps this empty default.
        /// </summary>
        public string Rechtsform { get; private set; } = string.Empty;
        /// <summary>
        /// Tax office number, tax office short name and tax number are filled only for the two
        /// company types; each of the three reads has its own guard and falls back to an empty
        /// string, so one failing read leaves the other two intact.
        /// </summary>
        public string FinanzamtNr { get; private set; } = string.Empty;
        public string FinanzamtName { get; private set; } = string.Empty;
        public string Steuernummer { get; private set; } = string.Empty;
        /// <summary>
        /// Chart of accounts, home currency and taxation mode come from the fiscal year found for
        /// faktoren.JahrVon. They keep these empty defaults when the client is not a company type,
        /// has no bookkeeping project, or the project lookup fails.
        /// </summary>
        public string Kontenrahmen { get; private set; } = string.Empty;
        public string Hauswaehrung { get; private set; } = string.Empty;
        public string Versteuerung { get; private set; } = string.Empty;
        /// <summary>
        /// Yes/no flags held as the German texts Ja and Nein. Within this class only
        /// Has_Finanzbuchhaltung and Has_OnlineId are ever switched to Ja; the other flags keep the
        /// Nein set here.
        /// </summary>
        public string Has_Finanzbuchhaltung { get; private set; } = "Nein";
        public string Has_Anlagenbuchhaltung { get; private set; } = "Nein";
        public string Has_Lohn { get; private set; } = "Nein";
        public string Has_Kanzlei { get; private set; } = "Nein";
        public string Has_Banking { get; private set; } = "Nein";
        public string Has_Import { get; private set; } = "Nein";
        public string Has_Automatik { get; private set; } = "Nein";
        public string Has_SBA { get; private set; } = "Nein";
        public string Has_Rechnungseingangsbuch { get; private set; } = "Nein";
        public string Has_SMART_Connect { get; private set; } = "Nein";
        public string Has_Dauerbuchen { get; private set; } = "Nein";
        public string Has_Zahlungsverkehr { get; private set; } = "Nein";
        public string Has_BuchungsbelegLohn { get; private set; } = "Nein";
        public string Has_Kost1 { get; private set; } = "Nein";
        public string Has_Kost2 { get; private set; } = "Nein";
        /// <summary>
        /// Switched to Ja exactly when the suite returns a non-empty client ID, i.e. when
        /// MandantGuid did not need the organisation-based fallback.
        /// </summary>
        public string Has_OnlineId { get; private set; } = "Nein";
        /// <summary>
        /// Each contact-partner group holds a last name, a first name and a display name. The
        /// display name is Nachname, a comma, a space and Vorname, or Nachname alone when Vorname
        /// is empty; e.g. X and Y give X, Y, while X and an empty first name give X. Only the
        /// display names reach the table.
        /// </summary>
        public string Ap_Haupt_Name { get; private set; } = string.Empty;
        public string Ap_Haupt_Nachname { get; private set; } = string.Empty;
        public string Ap_Haupt_Vorname { get; private set; } = string.Empty;
        public string Ap_Fibu_Name { get; private set; } = string.Empty;
        public string Ap_Fibu_Nachname { get; private set; } = string.Empty;
        public string Ap_Fibu_Vorname { get; private set; } = string.Empty;
        public string Ap_Lohn_Name { get; private set; } = string.Empty;
        public string Ap_Lohn_Nachname { get; private set; } = string.Empty;
        public string Ap_Lohn_Vorname { get; private set; } = string.Empty;
        public string Ap_Bilanz_Name { get; private set; } = string.Empty;
        public string Ap_Bilanz_Nachname { get; private set; } = string.Empty;
        public string Ap_Bilanz_Vorname { get; private set; } = string.Empty;
        public string Ap_SteuernBetrieb_Name { get; private set; } = string.Empty;
        public string Ap_SteuernBetrieb_Nachname { get; private set; } = string.Empty;
        public string Ap_SteuernBetrieb_Vorname { get; private set; } = string.Empty;
        public string Ap_SteuernPrivat_Name { get; private set; } = string.Empty;
        public string Ap_SteuernPrivat_Nachname { get; private set; } = string.Empty;
        public string Ap_SteuernPrivat_Vorname { get; private set; } = string.Empty;
        public string Ap_BeratungSteuern_Name { get; private set; } = string.Empty;
        public string Ap_BeratungSteuern_Nachname { get; private set; } = string.Empty;
        public string Ap_BeratungSteuern_Vorname { get; private set; } = string.Empty;
        public string Ap_BeratungSonstige_Name { get; private set; } = string.Empty;
        public string Ap_BeratungSonstige_Nachname { get; private set; } = string.Empty;
        public string Ap_BeratungSonstige_Vorname { get; private set; } = string.Empty;
        /// <summary>
        /// Industry name and ID read by key through the suite's string indexer. The name is cut to
        /// 250 characters when non-empty, the ID is stored as returned; a failure leaves whatever
        /// was assigned before it and the empty defaults for the rest.
        /// </summary>
        public string Branche { get; private set; } = string.Empty;
        public string BranchenId { get; private set; } = string.Empty;
        /// <summary>
        /// The private-person fields PName1 through PUrl and the birth date are filled only for
        /// private clients and private clients with a company; pure company clients keep these
        /// empty defaults and a null birth date.
        /// </summary>
        public string PName1 { get; private set; } = string.Empty;
        public string PName2 { get; private set; } = string.Empty;
        /// <summary>
        /// Birth date from the private record; values before year 1900 are stored as null, which
        /// makes the derived year, month, day and age values null as well.
        /// </summary>
        public DateTime? PDoB { get; private set; }
        public int? PDoB_Jahr => PDoB?.Year;
        public int? PDoB_Monat => PDoB?.Month;
        public int? PDoB_Tag => PDoB?.Day;
        /// <summary>
        /// Age in whole years on today's date: the difference of the calendar years, reduced by one
        /// while this year's birthday is still ahead.
        /// </summary>
        public int? PDoB_Alter
        {
            get
            {
                // No birth date, or one dropped for being before 1900, yields null, which
                // AddNullableValue writes as a database null.
                if (!PDoB.HasValue)
                    return null;

                DateTime heute = DateTime.Today;
                // Worked case: born on 15 June of year Y, checked on 1 March of year Y+24, the
                // difference is 24; today minus 24 years is 1 March of Y, the birth date lies
                // after that, so the result is 23. From 15 June onward it stays 24.
                int alter = heute.Year - PDoB.Value.Year;

                // Prüfen, ob Geburtstag in diesem Jahr schon war
                if (PDoB.Value.Date > heute.AddYears(-alter)) alter--;

                return alter;
            }
        }
        public string PStrasse { get; private set; } = string.Empty;
        public string PPlz { get; private set; } = string.Empty;
        public string POrt { get; private set; } = string.Empty;
        public string PLand { get; private set; } = string.Empty;
        public string PPlzPostfach { get; private set; } = string.Empty;
        public string PPostfach { get; private set; } = string.Empty;
        public string PPlzGross { get; private set; } = string.Empty;
        public string PTel1Nr { get; private set; } = string.Empty;
        public string PTel2Nr { get; private set; } = string.Empty;
        public string PFax { get; private set; } = string.Empty;
        public string PMobil { get; private set; } = string.Empty;
        public string PEmail { get; private set; } = string.Empty;
        public string PUrl { get; private set; } = string.Empty;
        /// <summary>
        /// Type flags copied from the suite as int values; every test in this class compares them
        /// with 1, so any other value counts as not set.
        /// </summary>
        public int IsPrivat { get; private set; } = 0;
        public int IsFirma { get; private set; } = 0;
        public int IsPrivatMitFirma { get; private set; } = 0;
        /// <summary>
        /// Text form of the client type: Firma, Privat, Privat mit Firma or unbekannt, chosen in
        /// GetMandantStammdaten.
        /// </summary>
        public string TypMandant { get; private set; } = string.Empty;
        /// <summary>
        /// Active state as text: the suite value turned into text becomes Aktiv for 1, Inaktiv for
        /// 0 and Unbekannt for anything else.
        /// </summary>
        public string IsAktiv { get; private set; } = string.Empty;

        /// <summary>
        /// Start of the engagement; like the end date, a value before year 1900 is stored as null,
        /// so the four derived values are null too.
        /// </summary>
        public DateTime? MandatBeginnAm { get; private set; }

        public int? MandatBeginnAm_Jahr => MandatBeginnAm?.Year;
        public int? MandatBeginnAm_Monat => MandatBeginnAm?.Month;
        public int? MandatBeginnAm_Tag => MandatBeginnAm?.Day;
        /// <summary>
        /// Counts calendar years only, not whole years: a start in December of year Y already gives
        /// 1 in January of Y+1. It reads DateTime.Now, while PDoB_Alter uses DateTime.Today and
        /// also checks the day within the year.
        /// </summary>
        public int? MandatBeginnAm_Alter => MandatBeginnAm == null ? null : DateTime.Now.Year - MandatBeginnAm.Value.Year;
        public DateTime? MandatEndetAm { get; private set; }
        public int? MandatEndetAm_Jahr => MandatEndetAm?.Year;
        public int? MandatEndetAm_Monat => MandatEndetAm?.Month;
        public int? MandatEndetAm_Tag => MandatEndetAm?.Day;
        /// <summary>
        /// Same calendar-year count as MandatBeginnAm_Alter; an end date in a later year than the
        /// current one gives a negative number.
        /// </summary>
        public int? MandatEndetAm_Alter => MandatEndetAm == null ? null : DateTime.Now.Year - MandatEndetAm.Value.Year;
        /// <summary>
        /// Set when the instance is constructed, so the row carries the moment GetMandantStammdaten
        /// created it, not the moment of the SQL write.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;
        /// <summary>
        /// Copied from faktoren at the end of GetMandantStammdaten, after all suite data has been
        /// read.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// Row key for the SQL table: OrgIdName, an underscore and the client number. The existence
        /// check searches by it, so repeated runs for the same organisation and client update one
        /// row instead of adding another.
        /// </summary>
        public string MandantId { get; private set; }
        /// <summary>
        /// Client number, a spaced hyphen and the name, e.g. 12 - Name; Nr_KurzBez below does the
        /// same with KURZBEZ.
        /// </summary>
        public string Nr_Name1 { get; private set; }
        public string Nr_KurzBez { get; private set; }
        /// <summary>
        /// Builds the row for the client in faktoren.MandantNummer and writes it straight to the
        /// database through InsertOrUpdateStammMandant. The returned list is the one created at the
        /// start, and the row is not added to it. Any exception not caught by an inner block,
        /// including SQL errors from the write, is logged and the method returns normally, so
        /// callers learn of a failure only through the log.
        /// </summary>
        public List<IDataItem> GetMandantStammdaten(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> returnvalue = new List<IDataItem>();
            try
            {
                // Looks up the client object by number; a null result skips all work, so no row is
                // written and the empty list is returned.
                IAddMandant addMandant = addBOManager[faktoren.MandantNummer];
                if (addMandant != null)
                {
                    var StammZeile = new StammMandant();

                    StammZeile.Mandant = faktoren.MandantNummer;
                    StammZeile.MandantGuid = addMandant.MandantId; // aus Addison.Connet.ABasic.IAddMandant.MandantId property MandantId: Gibt die eindeutige Mandanten-ID_zurück.

                    // An empty ID from the suite gets the organisation-based fallback; since that
                    // text always contains at least the underscore, MandantGuid is non-empty from
                    // here on.
                    if (string.IsNullOrEmpty(StammZeile.MandantGuid))
                    {
                        StammZeile.MandantGuid = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                    }
                    else
                    {
                        StammZeile.Has_OnlineId = "Ja"; // Mandant ist online zugeordnet
                    }

                    // The three name fields are cut to 250 characters first; the type branch below
                    // may then overwrite Name1 and Name2 with company names.
                    StammZeile.Name1 = Statics.Truncate(addMandant.m_Name, 250);
                    StammZeile.Name2 = Statics.Truncate(addMandant.m_Name2, 250);
                    StammZeile.KURZBEZ = Statics.Truncate(addMandant.m_Kurzname, 250);
                    StammZeile.IsFirma = addMandant.IsTypFirma; // Weitere Infos: int IsTypPrivat { get; } Gibt an, ob im Mandanten die Adresse einer Privatperson hinterlegt ist.
                    StammZeile.IsPrivat = addMandant.IsTypPrivat;
                    StammZeile.IsPrivatMitFirma = addMandant.IsTypPrivatFirma;

                    // The order of the tests matters: the company test runs first, so a client
                    // with more than one flag at 1 is treated as Firma. With no flag at 1 the type
                    // is unbekannt and the names stay as read above.
                    if (StammZeile.IsFirma == 1)
                    {
                        StammZeile.TypMandant = "Firma";
                        // Here the company record is read without a guard of its own; if it is
                        // null the exception reaches the outer catch and no row is written for
                        // this client. Empty company names keep the general names read above.
                        if(!string.IsNullOrEmpty(addMandant.m_pFirmenMandant.m_Name1))
                        {
                            StammZeile.Name1 = addMandant.m_pFirmenMandant.m_Name1;
                        }
                        if (!string.IsNullOrEmpty(addMandant.m_pFirmenMandant.m_Name2))
                        {
                            StammZeile.Name2 = addMandant.m_pFirmenMandant.m_Name2;
                        }

                    }
                    else if (StammZeile.IsPrivat == 1)
                    {
                        StammZeile.TypMandant = "Privat";
                    }
                    else if (StammZeile.IsPrivatMitFirma == 1)
                    {
                        StammZeile.TypMandant = "Privat mit Firma";

                        // In this branch each company-name read has its own guard, and a failure
                        // writes the placeholder Leereintrag instead of keeping the general name.
                        try
                        {
                            if (!string.IsNullOrEmpty(addMandant.m_pFirmenMandant.m_Name1))
                            {
                                StammZeile.Name1 = addMandant.m_pFirmenMandant.m_Name1;
                            }
                        }
                        catch (Exception)
                        {
                            StammZeile.Name1 = "Leereintrag";
                        }

                        try
                        {
                            if (!string.IsNullOrEmpty(addMandant.m_pFirmenMandant.m_Name2))
                            {
                                StammZeile.Name2 = addMandant.m_pFirmenMandant.m_Name2;
                            }
                        }
                        catch (Exception)
                        {
                            StammZeile.Name2 = "Leereintrag";
                        }

                    }
                    else
                    {
                        StammZeile.TypMandant = "unbekannt";
                    }

                    // Runs after the type branch, so the fallback picks up a company name that has
                    // replaced Name1.
                    if (string.IsNullOrEmpty(StammZeile.KURZBEZ))
                    {
                        StammZeile.KURZBEZ = StammZeile.Name1;
                    }

                    // The switch compares text, so only a value whose text form is exactly 0 or 1
                    // maps to Inaktiv or Aktiv; every other text becomes Unbekannt.
                    StammZeile.IsAktiv = addMandant.m_IsAktiv.ToString();

                    switch (StammZeile.IsAktiv)
                    {
                        case "0":
                            StammZeile.IsAktiv = "Inaktiv";
                            break;
                        case "1":
                            StammZeile.IsAktiv = "Aktiv";
                            break;
                        default:
                            StammZeile.IsAktiv = "Unbekannt";
                            break;
                    }

                    StammZeile.MandatBeginnAm = addMandant.m_MandatBeginnAm;
                    // Dates before 1900 count as not set: e.g. a value in year 1 becomes null, so
                    // the derived year, month, day and age columns are written as database nulls
                    // rather than as that year.
                    if (StammZeile.MandatBeginnAm == null || StammZeile.MandatBeginnAm.Value.Year < 1900)
                    {
                        StammZeile.MandatBeginnAm = null;
                    }
                    StammZeile.MandatEndetAm = addMandant.m_MandatEndetAm;
                    if (StammZeile.MandatEndetAm == null || StammZeile.MandatEndetAm.Value.Year < 1900)
                    {
                        StammZeile.MandatEndetAm = null;
                    }

                    // Company and private-with-company clients take address, business purpose, tax
                    // office and bookkeeping data from the company side; all other clients take
                    // only the address, from the private record.
                    if (StammZeile.IsFirma == 1 || StammZeile.IsPrivatMitFirma == 1)
                    {
                        try
                        {
                            // Any failure among these reads sends control to the catch below,
                            // which resets every address field and the business purpose to empty,
                            // so a partial company address is not kept.
                            StammZeile.Strasse = Statics.Truncate(addMandant.m_pFirmenMandant.m_Strasse, 250);
                            StammZeile.Plz = Statics.Truncate(addMandant.m_pFirmenMandant.m_PLZ, 250);
                            StammZeile.Ort = Statics.Truncate(addMandant.m_pFirmenMandant.m_Ort, 250);
                            StammZeile.Land = Statics.Truncate(addMandant.m_pFirmenMandant.m_Staat, 250);
                            StammZeile.PlzPostfach = Statics.Truncate(addMandant.m_pFirmenMandant.m_PLZPostfach, 250);
                            StammZeile.Postfach = Statics.Truncate(addMandant.m_pFirmenMandant.m_Postfach, 250);
                            StammZeile.PlzGross = Statics.Truncate(addMandant.m_pFirmenMandant.m_PLZGrossempf, 250);
                            StammZeile.Tel1Nr = Statics.Truncate(addMandant.m_pFirmenMandant.m_Tel1, 250);
                            StammZeile.Tel2Nr = Statics.Truncate(addMandant.m_pFirmenMandant.m_Tel2, 250);
                            StammZeile.Fax = Statics.Truncate(addMandant.m_pFirmenMandant.m_Fax, 250);
                            StammZeile.Mobil = Statics.Truncate(addMandant.m_pFirmenMandant.m_Mobil, 250);
                            StammZeile.Email = Statics.Truncate(addMandant.m_pFirmenMandant.m_Email, 250);
                            StammZeile.Url = Statics.Truncate(addMandant.m_pFirmenMandant.m_URL, 250);
                            // The inner guard means a failing purpose read empties only this
                            // field; the address fields read above are kept.
                            try
                            {
                                StammZeile.UnternehmensGegenstand = addMandant.m_Unternehmensgegenstand;
                                if (!string.IsNullOrEmpty(StammZeile.UnternehmensGegenstand) && StammZeile.UnternehmensGegenstand.Length > 254) StammZeile.UnternehmensGegenstand = Statics.Truncate(StammZeile.UnternehmensGegenstand, 250);
                            }
                            catch (Exception)
                            {
                                StammZeile.UnternehmensGegenstand = string.Empty;
                            }

                        }
                        catch (Exception)
                        {
                            StammZeile.Strasse = string.Empty;
                            StammZeile.Plz = string.Empty;
                            StammZeile.Ort = string.Empty;
                            StammZeile.Land = string.Empty;
                            StammZeile.PlzPostfach = string.Empty;
                            StammZeile.Postfach = string.Empty;
                            StammZeile.PlzGross = string.Empty;
                            StammZeile.Tel1Nr = string.Empty;
                            StammZeile.Tel2Nr = string.Empty;
                            StammZeile.Fax = string.Empty;
                            StammZeile.Mobil = string.Empty;
                            StammZeile.Email = string.Empty;
                            StammZeile.Url = string.Empty;
                            StammZeile.UnternehmensGegenstand = string.Empty;
                        }

                        // Tax office data is read only when the suite returns a tax office object;
                        // otherwise the three fields keep their empty defaults.
                        if (addMandant.m_pFinanzamt != null)
                        {
                            // FinanzamtNr falls back to empty for null and for empty text, the
                            // other two only for null, which leaves the same empty string in every
                            // case.
                            try { StammZeile.FinanzamtNr = !string.IsNullOrEmpty(addMandant.m_pFinanzamt.m_FAnr) ? addMandant.m_pFinanzamt.m_FAnr : string.Empty; }
                            catch (Exception) { StammZeile.FinanzamtNr = string.Empty; }

                            try { StammZeile.FinanzamtName = addMandant.m_pFinanzamt.m_Kurzname != null ? addMandant.m_pFinanzamt.m_Kurzname : string.Empty; }
                            catch (Exception) { StammZeile.FinanzamtName = string.Empty; }

                            try { StammZeile.Steuernummer = addMandant.m_Steuernummer != null ? addMandant.m_Steuernummer : string.Empty; }
                            catch (Exception) { StammZeile.Steuernummer = string.Empty; }
                        }

                        // The client's bookkeeping project is only tested for null here; the data
                        // itself is read through a new project object attached to the same client
                        // number.
                        AddProject addProject = addMandant.GetFibuProject;
                        if (addProject != null)
                        {
                            // These instances are created here. The lookup below replaces each of them with the object
                            // returned by the suite.
                            RwSachkonten rwSachkonten = new RwSachkonten();
                            RwFibuKonto fibuKonto = new RwFibuKonto();
                            RwFibuWJ addFibuWschaftsjahr = new RwFibuWJ();
                            // A failure while attaching or searching is ignored: Kontenrahmen,
                            // Hauswaehrung and Versteuerung keep their empty defaults and
                            // Has_Finanzbuchhaltung stays Nein.
                            try
                            {
                                AddFibuProjectImp fibuProject = new AddFibuProjectImp();
                                // Attaching must come before the fiscal-year search, which picks a
                                // fiscal year by the month and year of faktoren.JahrVon.
                                fibuProject.AttachMandantenNr(faktoren.MandantNummer);
                                addFibuWschaftsjahr = fibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                                rwSachkonten = addFibuWschaftsjahr.m_Sachkonten;
                                fibuKonto = rwSachkonten.GetFirst;

                                try
                                {
                                    StammZeile.Kontenrahmen = addFibuWschaftsjahr.m_Kontenrahmen.ToString();
                                    // Has_Finanzbuchhaltung becomes Ja only when the
                                    // chart-of-accounts text is not empty; a later failure in this
                                    // inner block empties the three fields but leaves the flag as
                                    // already set.
                                    if (!string.IsNullOrEmpty(StammZeile.Kontenrahmen)) StammZeile.Has_Finanzbuchhaltung = "Ja";
                                    // Value 1 becomes "EUR". Any other code is stored as its
                                    // number text.
                                    StammZeile.Hauswaehrung = addFibuWschaftsjahr.m_Hauswaehrung.ToString() == "1" ? "EUR" : addFibuWschaftsjahr.m_Hauswaehrung.ToString();
                                    // 0 maps to Soll oder Frei and 1 to Ist; any other value stays
                                    // as its number text.
                                    StammZeile.Versteuerung = addFibuWschaftsjahr.m_Istversteuerer.ToString();
                                    if (StammZeile.Versteuerung == "0")
                                    {
                                        StammZeile.Versteuerung = "Soll oder Frei";
                                    }
                                    else if (StammZeile.Versteuerung == "1")
                                    {
                                        StammZeile.Versteuerung = "Ist";
                                    }
                                }
                                catch (Exception)
                                {
                                    StammZeile.Kontenrahmen = string.Empty;
                                    StammZeile.Hauswaehrung = string.Empty;
                                    StammZeile.Versteuerung = string.Empty;
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                    else
                    {
                        // These private-record reads have no guard of their own; a null private
                        // record ends the whole method through the outer catch, so no row is
                        // written.
                        StammZeile.Strasse = Statics.Truncate(addMandant.m_pPrivatMandant.m_Strasse, 250);
                        StammZeile.Plz = Statics.Truncate(addMandant.m_pPrivatMandant.m_PLZ, 250);
                        StammZeile.Ort = Statics.Truncate(addMandant.m_pPrivatMandant.m_Ort, 250);
                        StammZeile.Land = Statics.Truncate(addMandant.m_pPrivatMandant.m_Staat, 250);
                        StammZeile.PlzPostfach = Statics.Truncate(addMandant.m_pPrivatMandant.m_PLZPostfach, 250);
                        StammZeile.Postfach = Statics.Truncate(addMandant.m_pPrivatMandant.m_Postfach, 250);
                        StammZeile.PlzGross = Statics.Truncate(addMandant.m_pPrivatMandant.m_PLZGrossempf, 250);
                        StammZeile.Tel1Nr = Statics.Truncate(addMandant.m_pPrivatMandant.m_Tel1, 250);
                        StammZeile.Tel2Nr = Statics.Truncate(addMandant.m_pPrivatMandant.m_Tel2, 250);
                        StammZeile.Fax = Statics.Truncate(addMandant.m_pPrivatMandant.m_Fax, 250);
                        StammZeile.Mobil = Statics.Truncate(addMandant.m_pPrivatMandant.m_Mobil, 250);
                        StammZeile.Email = Statics.Truncate(addMandant.m_pPrivatMandant.m_Email, 250);
                        StammZeile.Url = Statics.Truncate(addMandant.m_pPrivatMandant.m_URL, 250);
                        StammZeile.UnternehmensGegenstand = string.Empty;
                    }

                    // The first six contact groups use null-conditional access, so a missing
                    // fachbereich or partner object passes null to Statics.Truncate instead of
                    // throwing.
                    AddAnsprPartner addAnsprPartner = addMandant?.m_pAnsprPartnerFachbereich?.m_pHauptAnsprechPartner;
                    StammZeile.Ap_Haupt_Nachname = Statics.Truncate(addAnsprPartner?.m_Name, 250);
                    StammZeile.Ap_Haupt_Vorname = Statics.Truncate(addAnsprPartner?.m_Vorname, 250);

                    if (string.IsNullOrEmpty(StammZeile.Ap_Haupt_Vorname))
                    {
                        StammZeile.Ap_Haupt_Name = StammZeile.Ap_Haupt_Nachname;
                    }
                    else
                    {
                        StammZeile.Ap_Haupt_Name = StammZeile.Ap_Haupt_Nachname + ", " + StammZeile.Ap_Haupt_Vorname;
                    }
                    
                    addAnsprPartner = addMandant?.m_pAnsprPartnerFachbereich?.m_pFibuAnsprechPartner;
                    StammZeile.Ap_Fibu_Nachname = Statics.Truncate(addAnsprPartner?.m_Name, 250);
                    StammZeile.Ap_Fibu_Vorname = Statics.Truncate(addAnsprPartner?.m_Vorname, 250);

                    if (string.IsNullOrEmpty(StammZeile.Ap_Fibu_Vorname))
                    {
                        StammZeile.Ap_Fibu_Name = StammZeile.Ap_Fibu_Nachname;
                    }
                    else
                    {
                        StammZeile.Ap_Fibu_Name = StammZeile.Ap_Fibu_Nachname + ", " + StammZeile.Ap_Fibu_Vorname;
                    }

                    addAnsprPartner = addMandant?.m_pAnsprPartnerFachbereich?.m_pLohnAnsprechPartner;
                    StammZeile.Ap_Lohn_Nachname = Statics.Truncate(addAnsprPartner?.m_Name, 250);
                    StammZeile.Ap_Lohn_Vorname = Statics.Truncate(addAnsprPartner?.m_Vorname, 250);

                    if (string.IsNullOrEmpty(StammZeile.Ap_Lohn_Vorname))
                    {
                        StammZeile.Ap_Lohn_Name = StammZeile.Ap_Lohn_Nachname;
                    }
                    else
                    {
                        StammZeile.Ap_Lohn_Name = StammZeile.Ap_Lohn_Nachname + ", " + StammZeile.Ap_Lohn_Vorname;
                    }

                    addAnsprPartner = addMandant?.m_pAnsprPartnerFachbereich?.m_pBilanzAnsprechPartner;
                    StammZeile.Ap_Bilanz_Nachname = Statics.Truncate(addAnsprPartner?.m_Name, 250);
                    StammZeile.Ap_Bilanz_Vorname = Statics.Truncate(addAnsprPartner?.m_Vorname, 250);

                    if (string.IsNullOrEmpty(StammZeile.Ap_Bilanz_Vorname))
                    {
                        StammZeile.Ap_Bilanz_Name = StammZeile.Ap_Bilanz_Nachname;
                    }
                    else
                    {
                        StammZeile.Ap_Bilanz_Name = StammZeile.Ap_Bilanz_Nachname + ", " + StammZeile.Ap_Bilanz_Vorname;
                    }

                    addAnsprPartner = addMandant?.m_pAnsprPartnerFachbereich?.m_pBSTAnsprechPartner;
                    StammZeile.Ap_SteuernBetrieb_Nachname = Statics.Truncate(addAnsprPartner?.m_Name, 250);
                    StammZeile.Ap_SteuernBetrieb_Vorname = Statics.Truncate(addAnsprPartner?.m_Vorname, 250);

                    if (string.IsNullOrEmpty(StammZeile.Ap_SteuernBetrieb_Vorname))
                    {
                        StammZeile.Ap_SteuernBetrieb_Name = StammZeile.Ap_SteuernBetrieb_Nachname;
                    }
                    else
                    {
                        StammZeile.Ap_SteuernBetrieb_Name = StammZeile.Ap_SteuernBetrieb_Nachname + ", " + StammZeile.Ap_SteuernBetrieb_Vorname;
                    }

                    addAnsprPartner = addMandant?.m_pAnsprPartnerFachbereich?.m_pPrivStAnsprechPartner;
                    StammZeile.Ap_SteuernPrivat_Nachname = Statics.Truncate(addAnsprPartner?.m_Name, 250);
                    StammZeile.Ap_SteuernPrivat_Vorname = Statics.Truncate(addAnsprPartner?.m_Vorname, 250);

                    if (string.IsNullOrEmpty(StammZeile.Ap_SteuernPrivat_Vorname))
                    {
                        StammZeile.Ap_SteuernPrivat_Name = StammZeile.Ap_SteuernPrivat_Nachname;
                    }
                    else
                    {
                        StammZeile.Ap_SteuernPrivat_Name = StammZeile.Ap_SteuernPrivat_Nachname + ", " + StammZeile.Ap_SteuernPrivat_Vorname;
                    }

                    // The last two groups read without null-conditional access but inside their
                    // own guard; a missing partner ends that group's block, keeping fields already
                    // set and leaving the rest at their empty defaults.
                    try
                    {
                        StammZeile.Ap_BeratungSteuern_Nachname = Statics.Truncate(addMandant.m_pAnsprPartnerFachbereich.m_pSTBAnsprechPartner.m_Name, 250);
                        StammZeile.Ap_BeratungSteuern_Vorname = Statics.Truncate(addMandant.m_pAnsprPartnerFachbereich.m_pSTBAnsprechPartner.m_Vorname, 250);
                        
                        if (string.IsNullOrEmpty(StammZeile.Ap_BeratungSteuern_Vorname))
                        {
                            StammZeile.Ap_BeratungSteuern_Name = StammZeile.Ap_BeratungSteuern_Nachname;
                        }
                        else
                        {
                            StammZeile.Ap_BeratungSteuern_Name = StammZeile.Ap_BeratungSteuern_Nachname + ", " + StammZeile.Ap_BeratungSteuern_Vorname;
                        }
                    }
                    catch (Exception)
                    {
                    }

                    try
                    {
                        StammZeile.Ap_BeratungSonstige_Nachname = Statics.Truncate(addMandant.m_pAnsprPartnerFachbereich.m_pSonstigeAnsprechPartner.m_Name, 250);
                        StammZeile.Ap_BeratungSonstige_Vorname = Statics.Truncate(addMandant.m_pAnsprPartnerFachbereich.m_pSonstigeAnsprechPartner.m_Vorname, 250);

                        if (string.IsNullOrEmpty(StammZeile.Ap_BeratungSonstige_Vorname))
                        {
                            StammZeile.Ap_BeratungSonstige_Name = StammZeile.Ap_BeratungSonstige_Nachname;
                        }
                        else
                        {
                            StammZeile.Ap_BeratungSonstige_Name = StammZeile.Ap_BeratungSonstige_Nachname + ", " + StammZeile.Ap_BeratungSonstige_Vorname;
                        }
                    }
                    catch (Exception)
                    {
                    }

                    try
                    {
                        // The string indexer reads named fields of the client record, here the
                        // industry name and ID.
                        StammZeile.Branche = addMandant["MandantenDaten.BranchenName"];
                        if (!string.IsNullOrEmpty(StammZeile.Branche)) StammZeile.Branche = Statics.Truncate(StammZeile.Branche, 250);
                        StammZeile.BranchenId = addMandant["MandantenDaten.BranchenId"];
                    }
                    catch (Exception)
                    {
                    }

                    // Rechtsform is read outside any inner guard, so an exception here stops the
                    // row for this client through the outer catch.
                    if (StammZeile.IsFirma == 1 || StammZeile.IsPrivatMitFirma == 1)
                    {
                        StammZeile.Rechtsform = addMandant["Rechtsform"];
                    }

                    if (StammZeile.IsPrivat == 1 || StammZeile.IsPrivatMitFirma == 1)
                    {
                        // Birth date and private address are read for private clients and private
                        // clients with a company; for the latter this adds a second, private
                        // address next to the company address in Strasse through Url.
                        StammZeile.PDoB = addMandant.m_pPrivatMandant.m_Geburtsdatum;
                        if (StammZeile.PDoB == null || StammZeile.PDoB.Value.Year < 1900)
                        {
                            StammZeile.PDoB = null;
                        }

                        // For private-only clients the private record was already read into
                        // Strasse through Url above, so both column groups carry the same private
                        // address.
                        StammZeile.PName1 = Statics.Truncate(addMandant.m_pPrivatMandant.m_Name1, 250);
                        StammZeile.PName2 = Statics.Truncate(addMandant.m_pPrivatMandant.m_Name2, 250);
                        StammZeile.PStrasse = Statics.Truncate(addMandant.m_pPrivatMandant.m_Strasse, 250);
                        StammZeile.PPlz = Statics.Truncate(addMandant.m_pPrivatMandant.m_PLZ, 250);
                        StammZeile.POrt = Statics.Truncate(addMandant.m_pPrivatMandant.m_Ort, 250);
                        StammZeile.PTel1Nr = Statics.Truncate(addMandant.m_pPrivatMandant.m_Tel1, 250);
                        StammZeile.PTel2Nr = Statics.Truncate(addMandant.m_pPrivatMandant.m_Tel2, 250);
                        StammZeile.PLand = Statics.Truncate(addMandant.m_pPrivatMandant.m_Staat, 250);
                        StammZeile.PPlzPostfach = Statics.Truncate(addMandant.m_pPrivatMandant.m_PLZPostfach, 250);
                        StammZeile.PPostfach = Statics.Truncate(addMandant.m_pPrivatMandant.m_Postfach, 250);
                        StammZeile.PPlzGross = Statics.Truncate(addMandant.m_pPrivatMandant.m_PLZGrossempf, 250);
                        StammZeile.PFax = Statics.Truncate(addMandant.m_pPrivatMandant.m_Fax, 250);
                        StammZeile.PUrl = Statics.Truncate(addMandant.m_pPrivatMandant.m_URL, 250);
                        StammZeile.PMobil = Statics.Truncate(addMandant.m_pPrivatMandant.m_Mobil, 250);
                        StammZeile.PEmail = Statics.Truncate(addMandant.m_pPrivatMandant.m_Email, 250);
                        // The business purpose read in the company branch above is kept for
                        // clients with a company part.
                        if (StammZeile.IsFirma != 1 && StammZeile.IsPrivatMitFirma != 1) StammZeile.UnternehmensGegenstand = string.Empty;
                    }

                    // Identity fields are set last because Nr_Name1 and Nr_KurzBez need the final
                    // Name1 and KURZBEZ.
                    StammZeile.OrgId = faktoren.OrgId;
                    StammZeile.OrgIdName = faktoren.OrgIdName;
                    StammZeile.MandantId = faktoren.OrgIdName + "_" + StammZeile.Mandant;
                    StammZeile.Nr_Name1 = $"{StammZeile.Mandant} - {StammZeile.Name1}";
                    StammZeile.Nr_KurzBez = $"{StammZeile.Mandant} - {StammZeile.KURZBEZ}";

                    // The write runs inside the outer try, so SQL exceptions are logged by the
                    // catch below instead of reaching the caller.
                    InsertOrUpdateStammMandant(StammZeile, faktoren);
                }
            }
            catch (Exception e)
            {
                // Logs the exception and returns the list, which is still empty.
                ErrorLogger.Log($"Fehler: ", e);
                return returnvalue;
            }
            return returnvalue;
        }

        /// <summary>
        /// Fills gallaNex.Liste_Wirtschaftsjahre and appends display texts for those years to
        /// Liste_Wirtschaftsjahre_String. The text list is not cleared first, so repeated calls add
        /// to it. Exceptions are logged, and the lists stay as they were at the point of
        /// failure.
        /// </summary>
        public void WirtschaftsjahreHolen(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            int MandantClearID = 0;

            // MandantNummer is converted to int; zero or less counts as no client selected and
            // shows a message box instead of reading anything.
            MandantClearID = Convert.ToInt32(faktoren.MandantNummer);

            if (MandantClearID > 0)
            {
                AddProject addProject;
                // The client lookup runs before the try; a null client fails on the next line,
                // inside the try, and is only logged.
                IAddMandant addMandant = addBOManager[MandantClearID];

                try
                {
                    addProject = addMandant.GetFibuProject;
                    if (addProject != null)
                    {
                        // A new project object is attached to the client number before
                        // Wirtschaftsjahre_auslesen indexes its fiscal years.
                        AddFibuProjectImp fibuProject = new AddFibuProjectImp();
                        fibuProject.AttachMandantenNr(MandantClearID);

                        Wirtschaftsjahre_auslesen(gallaNex, addMandant, fibuProject);

                        if (gallaNex.Liste_Wirtschaftsjahre.Count > 0)
                        {
                            foreach (var VonBisDatum in gallaNex.Liste_Wirtschaftsjahre)
                            {
                                // The text uses ToShortDateString, which follows the current
                                // culture, while the fallback below always builds day-first text
                                // with dots.
                                gallaNex.Liste_Wirtschaftsjahre_String.Add($"{VonBisDatum.m_Beginn.ToShortDateString()} - {VonBisDatum.m_Ende.ToShortDateString()}");
                            }
                        }
                    }
                    else
                    {
                        // Without a bookkeeping project the text list gets the current calendar
                        // year, from the first of January to the 31st of December, and
                        // Liste_Wirtschaftsjahre is left as it was.
                        string Year_von = "01.01." + DateTime.Now.Year.ToString();
                        string Year_bis = "31.12." + DateTime.Now.Year.ToString();
                        gallaNex.Liste_Wirtschaftsjahre_String.Add($"{Year_von} - {Year_bis}");
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.Log($"Fehler: ", ex);
                }
            }
            else
            {
                // A modal dialog that waits for the user; nothing is logged and the lists are not
                // touched.
                MessageBox.Show("Kein Mandant ausgewählt");
            }
        }

        /// <summary>
        /// Works like WirtschaftsjahreHolen but for the client number passed in, and it builds key
        /// texts instead of display texts: OrgIdName, the client number and the year range, e.g.
        /// A_12_begin-end. Entries go to Liste_Jahre_ID and Liste_Jahre_Ausgezifferte, which are
        /// appended to and never cleared here. Without a bookkeeping project nothing is added and
        /// nothing is shown.
        /// </summary>
        public void Get_Wirtschaftsjahre_ClearPerID(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren, int MandantClearID)
        {
            AddProject addProject;
            IAddMandant addMandant;
            AddFibuProjectImp fibuProject;
            // Mandanten-Id
            int intMandantID = MandantClearID;
            // A number of zero or less shows the message box and reads nothing.
            if (intMandantID > 0)
            {

                addMandant = addBOManager[intMandantID];

                try
                {
                    addProject = addMandant.GetFibuProject;
                    if (addProject != null)
                    {
                        fibuProject = new AddFibuProjectImp();

                        fibuProject.AttachMandantenNr(intMandantID);

                        // The reader replaces both year lists on gallaNex, so the loops below see
                        // only this client's years, capped by the counts in faktoren.
                        Wirtschaftsjahre_auslesen_ID(gallaNex, addMandant, fibuProject, faktoren);
                        if (gallaNex.Liste_Wirtschaftsjahre.Count > 0)
                        {
                            foreach (var VonBisDatum in gallaNex.Liste_Wirtschaftsjahre)
                            {
                                gallaNex.Liste_Jahre_ID.Add($"{faktoren.OrgIdName}_{intMandantID.ToString()}_{VonBisDatum.m_Beginn.ToShortDateString()}-{VonBisDatum.m_Ende.ToShortDateString()}");
                            }
                        }
                        // This list stays empty unless Chk_Auto_Ausgez_Debitoren or
                        // Chk_Auto_Ausgez_Kreditoren is true, so no entries are appended then.
                        if (gallaNex.Liste_Wirtschaftsjahre_Ausgezifferte.Count > 0)
                        {
                            foreach (var VonBisDatum in gallaNex.Liste_Wirtschaftsjahre_Ausgezifferte)
                            {
                                gallaNex.Liste_Jahre_Ausgezifferte.Add($"{faktoren.OrgIdName}_{intMandantID.ToString()}_{VonBisDatum.m_Beginn.ToShortDateString()}-{VonBisDatum.m_Ende.ToShortDateString()}");
                            }
                        }
                    }

                }
                catch (Exception ex)
                {
                    ErrorLogger.Log($"Fehler: ", ex);
                }
            }
            else
            {
                MessageBox.Show("Kein Mandant ausgewählt");
            }
        }

        /// <summary>
        /// Collects every fiscal year of the attached project into a new Liste_Wirtschaftsjahre,
        /// from the highest index down. It relies on the indexer returning null past the last year:
        /// with years at indexes 0, 1 and 2, the first loop stops at i = 3, i drops to 2 and the
        /// list becomes 2, 1, 0. With nothing at index 0, i ends at -1 and the list stays empty.
        /// </summary>
        private void Wirtschaftsjahre_auslesen(GallaNex gallaNex, IAddMandant addMandant,
                                               AddFibuProjectImp fibuprojekt)
        {
            RwFibuWJ rwFibuWJ;
            int i = 0;
            rwFibuWJ = fibuprojekt[i];

            gallaNex.Liste_Wirtschaftsjahre = new List<RwFibuWJ>();

            while (rwFibuWJ != null)
            {
                i++;
                rwFibuWJ = fibuprojekt[i];
            }
            i--;
            while (i >= 0)
            {
                rwFibuWJ = fibuprojekt[i];
                gallaNex.Liste_Wirtschaftsjahre.Add(item: rwFibuWJ);
                i--;
            }
        }

        /// <summary>
        /// Same count-then-reverse walk, but both lists are capped by it_Count, which is 0 for the
        /// highest index. Because the test is &lt;=, AnzahlVorjahre = 1 keeps two years: with
        /// indexes 0 to 4 the list gets 4 and 3. The second list uses AnzahlVorjahre_Ausgezifferte
        /// and is filled only when either checkbox flag is true. The loop visits every index even
        /// after both caps are reached.
        /// </summary>
        private void Wirtschaftsjahre_auslesen_ID(GallaNex gallaNex, IAddMandant addMandant, AddFibuProjectImp fibuprojekt, Faktoren faktoren)
        {
            RwFibuWJ rwFibuWJ;
            int i = 0;
            rwFibuWJ = fibuprojekt[i];

            gallaNex.Liste_Wirtschaftsjahre = new List<RwFibuWJ>();
            gallaNex.Liste_Wirtschaftsjahre_Ausgezifferte = new List<RwFibuWJ>();
            while (rwFibuWJ != null)
            {
                i++;
                rwFibuWJ = fibuprojekt[i];
            }
            i--;
            int it_Count = 0;
            while (i >= 0)
            {
                if (it_Count <= faktoren.AnzahlVorjahre)
                {
                    rwFibuWJ = fibuprojekt[i];
                    gallaNex.Liste_Wirtschaftsjahre.Add(item: rwFibuWJ);
                }
                if (faktoren.Chk_Auto_Ausgez_Debitoren == true || faktoren.Chk_Auto_Ausgez_Kreditoren == true)
                {
                    if (it_Count <= faktoren.AnzahlVorjahre_Ausgezifferte)
                    {
                        rwFibuWJ = fibuprojekt[i];
                        gallaNex.Liste_Wirtschaftsjahre_Ausgezifferte.Add(item: rwFibuWJ);
                    }
                }
                it_Count++;
                i--;
            }
        }

        /// <summary>
        /// Writes one row keyed by MandantId: a COUNT query decides between UPDATE and INSERT, both
        /// on the same connection. When the connection helper reports failure nothing is written
        /// and no protocol entry is made. SQL exceptions are not caught here and reach
        /// GetMandantStammdaten.
        /// </summary>
        internal void InsertOrUpdateStammMandant(StammMandant stammMandant, Faktoren faktoren)
        {
            // The four connection settings are held Base64-encoded in faktoren and decoded before
            // Sql_Helper builds the connection from them.
            string Combined_Datasource = Profile.Base64Decode(faktoren.SqlServer);
            string Combined_Instance = Profile.Base64Decode(faktoren.SqlDbo);
            string Combined_UID = Profile.Base64Decode(faktoren.SqlUser);
            string Combined_UPWD = Profile.Base64Decode(faktoren.SqlPassword);

            using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(Combined_Datasource, Combined_Instance, Combined_UID, Combined_UPWD, out bool isSucces))
            {
                if (isSucces != false)
                {
                    // The start time is taken before the existence check, so the protocol entry
                    // spans the check and the write.
                    DateTime startTime = DateTime.Now;
                    long NumberofRowsEffected = 0;
                    // Prüfen, ob Eintrag bereits existiert
                    string checkQuery = "SELECT COUNT(*) FROM StammMandant WHERE MandantId = @MandantId";
                    using (SqlCommand command = new SqlCommand(checkQuery, conn))
                    {
                        // MandantId is bound as a parameter, not spliced into the SQL text.
                        command.Parameters.AddWithValue("@MandantId", stammMandant.MandantId);

                        // Abfrage ausführen
                        bool eintragVorhanden = (int)command.ExecuteScalar() > 0;

                        // Any count above zero leads to the update; with several rows sharing the
                        // key, the UPDATE changes all of them and the affected count reflects
                        // that.
                        if (eintragVorhanden)
                        {
                            // Update durchführen
                            string updateQuery = @"
                                            UPDATE StammMandant SET 
                                                Exportdatum = @Exportdatum,
                                                OrgIdName = @OrgIdName,
                                                OrgId = @OrgId,
                                                MandantGuid = @MandantGuid,
                                                MandantId = @MandantId,
                                                Mandant = @Mandant,
                                                TypMandant = @TypMandant,
                                                IsAktiv = @IsAktiv,
                                                Name1 = @Name1,
                                                Nr_Name1 = @Nr_Name1,
                                                Name2 = @Name2,
                                                KURZBEZ = @KURZBEZ,
                                                Nr_KurzBez = @Nr_KurzBez,
                                                Strasse = @Strasse,
                                                Plz = @Plz,
                                                Ort = @Ort,
                                                Land = @Land,
                                                PlzPostfach = @PlzPostfach,
                                                Postfach = @Postfach,
                                                PlzGross = @PlzGross,
                                                Tel1Nr = @Tel1Nr,
                                                Tel2Nr = @Tel2Nr,
                                                Fax = @Fax,
                                                Mobil = @Mobil,
                                                Email = @Email,
                                                Url = @Url,
                                                UnternehmensGegenstand = @UnternehmensGegenstand,
                                                Rechtsform = @Rechtsform,
                                                BranchenID = @BranchenID,
                                                Branche = @Branche,
                                                FinanzamtNr = @FinanzamtNr,
                                                FinanzamtName = @FinanzamtName,
                                                Steuernummer = @Steuernummer,
                                                Kontenrahmen = @Kontenrahmen,
                                                Hauswaehrung = @Hauswaehrung,
                                                Versteuerung = @Versteuerung,
                                                Has_Finanzbuchhaltung = @Has_Finanzbuchhaltung,
                                                Has_OnlineId = @Has_OnlineId,
                                                Ap_Haupt_Name = @Ap_Haupt_Name,
                                                Ap_Fibu_Name = @Ap_Fibu_Name,
                                                Ap_Lohn_Name = @Ap_Lohn_Name,
                                                Ap_Bilanz_Name = @Ap_Bilanz_Name,
                                                Ap_SteuernBetrieb_Name = @Ap_SteuernBetrieb_Name,
                                                Ap_SteuernPrivat_Name = @Ap_SteuernPrivat_Name,
                                                Ap_BeratungSteuern_Name = @Ap_BeratungSteuern_Name,
                                                Ap_BeratungSonstige_Name = @Ap_BeratungSonstige_Name,
                                                PName1 = @PName1,
                                                PName2 = @PName2,
                                                PDoB = @PDoB,
                                                PDoB_Jahr = @PDoB_Jahr,
                                                PDoB_Monat = @PDoB_Monat,
                                                PDoB_Tag = @PDoB_Tag,
                                                PDoB_Alter = @PDoB_Alter,
                                                PStrasse = @PStrasse,
                                                PPlz = @PPlz,
                                                POrt = @POrt,
                                                PLand = @PLand,
                                                PPlzPostfach = @PPlzPostfach,
                                                PPostfach = @PPostfach,
                                                PPlzGross = @PPlzGross,
                                                PTel1Nr = @PTel1Nr,
                                                PTel2Nr = @PTel2Nr,
                                                PFax = @PFax,
                                                PMobil = @PMobil,
                                                PEmail = @PEmail,
                                                PUrl = @PUrl,
                                                MandatBeginnAm = @MandatBeginnAm,
                                                MandatBeginnAm_Jahr = @MandatBeginnAm_Jahr,
                                                MandatBeginnAm_Monat = @MandatBeginnAm_Monat,
                                                MandatBeginnAm_Tag = @MandatBeginnAm_Tag,
                                                MandatBeginnAm_Alter = @MandatBeginnAm_Alter,
                                                MandatEndetAm = @MandatEndetAm,
                                                MandatEndetAm_Jahr = @MandatEndetAm_Jahr,
                                                MandatEndetAm_Monat = @MandatEndetAm_Monat,
                                                MandatEndetAm_Tag = @MandatEndetAm_Tag,                                               
                                                MandatEndetAm_Alter = @MandatEndetAm_Alter
                                            WHERE MandantId = @MandantId";

                            // The UPDATE sets only the Has_ columns computed here,
                            // Has_Finanzbuchhaltung and Has_OnlineId. The other flags are written
                            // only by the INSERT below, when the row is first created. MandantId
                            // is both set and used in the WHERE
                            // clause, so its value never changes here.
                            using (SqlCommand updateCommand = new SqlCommand(updateQuery, conn))
                            {
                                // Parameter names must match the placeholders in the query;
                                // AddNullableValue turns null values, such as a missing birth
                                // date, into database nulls.
                                AddNullableValue(updateCommand, "@Exportdatum", stammMandant.Exportdatum);
                                AddNullableValue(updateCommand, "@OrgIdName", stammMandant.OrgIdName);
                                AddNullableValue(updateCommand, "@OrgId", stammMandant.OrgId);
                                AddNullableValue(updateCommand, "@MandantGuid", stammMandant.MandantGuid);
                                AddNullableValue(updateCommand, "@MandantId", stammMandant.MandantId);
                                AddNullableValue(updateCommand, "@Mandant", stammMandant.Mandant);
                                AddNullableValue(updateCommand, "@TypMandant", stammMandant.TypMandant);
                                AddNullableValue(updateCommand, "@IsAktiv", stammMandant.IsAktiv);
                                AddNullableValue(updateCommand, "@Name1", stammMandant.Name1);
                                AddNullableValue(updateCommand, "@Nr_Name1", stammMandant.Nr_Name1);
                                AddNullableValue(updateCommand, "@Name2", stammMandant.Name2);
                                AddNullableValue(updateCommand, "@KURZBEZ", stammMandant.KURZBEZ);
                                AddNullableValue(updateCommand, "@Nr_KurzBez", stammMandant.Nr_KurzBez);
                                AddNullableValue(updateCommand, "@Strasse", stammMandant.Strasse);
                                AddNullableValue(updateCommand, "@Plz", stammMandant.Plz);
                                AddNullableValue(updateCommand, "@Ort", stammMandant.Ort);
                                AddNullableValue(updateCommand, "@Land", stammMandant.Land);
                                AddNullableValue(updateCommand, "@PlzPostfach", stammMandant.PlzPostfach);
                                AddNullableValue(updateCommand, "@Postfach", stammMandant.Postfach);
                                AddNullableValue(updateCommand, "@PlzGross", stammMandant.PlzGross);
                                AddNullableValue(updateCommand, "@Tel1Nr", stammMandant.Tel1Nr);
                                AddNullableValue(updateCommand, "@Tel2Nr", stammMandant.Tel2Nr);
                                AddNullableValue(updateCommand, "@Fax", stammMandant.Fax);
                                AddNullableValue(updateCommand, "@Mobil", stammMandant.Mobil);
                                AddNullableValue(updateCommand, "@Email", stammMandant.Email);
                                AddNullableValue(updateCommand, "@Url", stammMandant.Url);
                                AddNullableValue(updateCommand, "@UnternehmensGegenstand", stammMandant.UnternehmensGegenstand);
                                AddNullableValue(updateCommand, "@Rechtsform", stammMandant.Rechtsform);
                                AddNullableValue(updateCommand, "@BranchenID", stammMandant.BranchenId);
                                AddNullableValue(updateCommand, "@Branche", stammMandant.Branche);
                                AddNullableValue(updateCommand, "@FinanzamtNr", stammMandant.FinanzamtNr);
                                AddNullableValue(updateCommand, "@FinanzamtName", stammMandant.FinanzamtName);
                                AddNullableValue(updateCommand, "@Steuernummer", stammMandant.Steuernummer);
                                AddNullableValue(updateCommand, "@Kontenrahmen", stammMandant.Kontenrahmen);
                                AddNullableValue(updateCommand, "@Hauswaehrung", stammMandant.Hauswaehrung);
                                AddNullableValue(updateCommand, "@Versteuerung", stammMandant.Versteuerung);
                                AddNullableValue(updateCommand, "@Has_Finanzbuchhaltung", stammMandant.Has_Finanzbuchhaltung);
                                AddNullableValue(updateCommand, "@Has_OnlineId", stammMandant.Has_OnlineId);
                                AddNullableValue(updateCommand, "@Ap_Haupt_Name", stammMandant.Ap_Haupt_Name);                                
                                AddNullableValue(updateCommand, "@Ap_Fibu_Name", stammMandant.Ap_Fibu_Name);
                                AddNullableValue(updateCommand, "@Ap_Lohn_Name", stammMandant.Ap_Lohn_Name);
                                AddNullableValue(updateCommand, "@Ap_Bilanz_Name", stammMandant.Ap_Bilanz_Name);
                                AddNullableValue(updateCommand, "@Ap_SteuernBetrieb_Name", stammMandant.Ap_SteuernBetrieb_Name);
                                AddNullableValue(updateCommand, "@Ap_SteuernPrivat_Name", stammMandant.Ap_SteuernPrivat_Name);
                                AddNullableValue(updateCommand, "@Ap_BeratungSteuern_Name", stammMandant.Ap_BeratungSteuern_Name);
                                AddNullableValue(updateCommand, "@Ap_BeratungSonstige_Name", stammMandant.Ap_BeratungSonstige_Name);
                                AddNullableValue(updateCommand, "@PName1", stammMandant.PName1);
                                AddNullableValue(updateCommand, "@PName2", stammMandant.PName2);
                                AddNullableValue(updateCommand, "@PDoB", stammMandant.PDoB);
                                AddNullableValue(updateCommand, "@PDoB_Jahr", stammMandant.PDoB_Jahr);
                                AddNullableValue(updateCommand, "@PDoB_Monat", stammMandant.PDoB_Monat);
                                AddNullableValue(updateCommand, "@PDoB_Tag", stammMandant.PDoB_Tag);
                                AddNullableValue(updateCommand, "@PDoB_Alter", stammMandant.PDoB_Alter);
                                AddNullableValue(updateCommand, "@PStrasse", stammMandant.PStrasse);
                                AddNullableValue(updateCommand, "@PPlz", stammMandant.PPlz);
                                AddNullableValue(updateCommand, "@POrt", stammMandant.POrt);
                                AddNullableValue(updateCommand, "@PLand", stammMandant.PLand);
                                AddNullableValue(updateCommand, "@PPlzPostfach", stammMandant.PPlzPostfach);
                                AddNullableValue(updateCommand, "@PPostfach", stammMandant.PPostfach);
                                AddNullableValue(updateCommand, "@PPlzGross", stammMandant.PPlzGross);
                                AddNullableValue(updateCommand, "@PTel1Nr", stammMandant.PTel1Nr);
                                AddNullableValue(updateCommand, "@PTel2Nr", stammMandant.PTel2Nr);
                                AddNullableValue(updateCommand, "@PFax", stammMandant.PFax);
                                AddNullableValue(updateCommand, "@PMobil", stammMandant.PMobil);
                                AddNullableValue(updateCommand, "@PEmail", stammMandant.PEmail);
                                AddNullableValue(updateCommand, "@PUrl", stammMandant.PUrl);
                                AddNullableValue(updateCommand, "@MandatBeginnAm", stammMandant.MandatBeginnAm);
                                AddNullableValue(updateCommand, "@MandatBeginnAm_Jahr", stammMandant.MandatBeginnAm_Jahr);
                                AddNullableValue(updateCommand, "@MandatBeginnAm_Monat", stammMandant.MandatBeginnAm_Monat);
                                AddNullableValue(updateCommand, "@MandatBeginnAm_Tag", stammMandant.MandatBeginnAm_Tag);
                                AddNullableValue(updateCommand, "@MandatBeginnAm_Alter", stammMandant.MandatBeginnAm_Alter);
                                AddNullableValue(updateCommand, "@MandatEndetAm", stammMandant.MandatEndetAm);
                                AddNullableValue(updateCommand, "@MandatEndetAm_Jahr", stammMandant.MandatEndetAm_Jahr);
                                AddNullableValue(updateCommand, "@MandatEndetAm_Monat", stammMandant.MandatEndetAm_Monat);
                                AddNullableValue(updateCommand, "@MandatEndetAm_Tag", stammMandant.MandatEndetAm_Tag);
                                AddNullableValue(updateCommand, "@MandatEndetAm_Alter", stammMandant.MandatEndetAm_Alter);

                                // The affected-row count is kept for the protocol entry written
                                // after both paths.
                                NumberofRowsEffected = updateCommand.ExecuteNonQuery();
                            }
                        }
                        else
                        {
                            // Insert durchführen
                            string insertQuery = @"
                                            INSERT INTO StammMandant (OrgId, OrgIdName, MandantGuid, MandantId, Mandant, Exportdatum, TypMandant, IsAktiv, Name1, Nr_Name1,
                                                    Name2, KURZBEZ, Nr_KurzBez, Strasse, Plz, Ort, Land, PlzPostfach, Postfach, PlzGross, Tel1Nr, Tel2Nr, Fax, Mobil, Email, Url, UnternehmensGegenstand,
                                                    Rechtsform, BranchenId, Branche, FinanzamtNr, FinanzamtName, Steuernummer, Kontenrahmen, Hauswaehrung, Versteuerung, Has_Finanzbuchhaltung,
                                                    Has_Anlagenbuchhaltung, Has_Lohn, Has_Kanzlei, Has_OnlineId, Has_Banking, Has_Import, Has_Automatik, Has_SBA, Has_Rechnungseingangsbuch,
                                                    Has_SMART_Connect, Has_Dauerbuchen, Has_Zahlungsverkehr, Has_BuchungsbelegLohn, Has_Kost1, Has_Kost2, Ap_Haupt_Name, Ap_Fibu_Name, Ap_Lohn_Name, Ap_Bilanz_Name, Ap_SteuernBetrieb_Name,
                                                    Ap_SteuernPrivat_Name, Ap_BeratungSteuern_Name, Ap_BeratungSonstige_Name, PName1, PName2, PDoB, PDoB_Jahr, PDoB_Monat, PDoB_Tag, PDoB_Alter,
                                                    PStrasse, PPlz, POrt, PLand, PPlzPostfach, PPostfach, PPlzGross, PTel1Nr, PTel2Nr, PFax, PMobil, PEmail, PUrl, MandatBeginnAm,
                                                    MandatBeginnAm_Jahr, MandatBeginnAm_Monat, MandatBeginnAm_Tag, MandatBeginnAm_Alter, MandatEndetAm, MandatEndetAm_Jahr, MandatEndetAm_Monat, MandatEndetAm_Tag, MandatEndetAm_Alter)

                                            VALUES (@OrgId, @OrgIdName, @MandantGuid, @MandantId, @Mandant, @Exportdatum, @TypMandant, @IsAktiv, @Name1, @Nr_Name1, 
                                                    @Name2, @KURZBEZ, @Nr_KurzBez, @Strasse, @Plz, @Ort, @Land, @PlzPostfach, @Postfach, @PlzGross, @Tel1Nr, @Tel2Nr, @Fax, @Mobil, @Email, @Url, @UnternehmensGegenstand,
                                                    @Rechtsform, @BranchenId, @Branche, @FinanzamtNr, @FinanzamtName, @Steuernummer, @Kontenrahmen, @Hauswaehrung, @Versteuerung, @Has_Finanzbuchhaltung,
                                                    @Has_Anlagenbuchhaltung, @Has_Lohn, @Has_Kanzlei, @Has_OnlineId, @Has_Banking, @Has_Import, @Has_Automatik, @Has_SBA, @Has_Rechnungseingangsbuch,
                                                    @Has_SMART_Connect, @Has_Dauerbuchen, @Has_Zahlungsverkehr, @Has_BuchungsbelegLohn, @Has_Kost1, @Has_Kost2, @Ap_Haupt_Name, @Ap_Fibu_Name, @Ap_Lohn_Name, @Ap_Bilanz_Name, @Ap_SteuernBetrieb_Name,
                                                    @Ap_SteuernPrivat_Name, @Ap_BeratungSteuern_Name, @Ap_BeratungSonstige_Name, @PName1, @PName2, @PDoB, @PDoB_Jahr, @PDoB_Monat, @PDoB_Tag, @PDoB_Alter,
                                                    @PStrasse, @PPlz, @POrt, @PLand, @PPlzPostfach, @PPostfach, @PPlzGross, @PTel1Nr, @PTel2Nr, @PFax, @PMobil, @PEmail, @PUrl, @MandatBeginnAm,
                                                    @MandatBeginnAm_Jahr, @MandatBeginnAm_Monat, @MandatBeginnAm_Tag, @MandatBeginnAm_Alter, @MandatEndetAm, @MandatEndetAm_Jahr, @MandatEndetAm_Monat, @MandatEndetAm_Tag, @MandatEndetAm_Alter)";

                            // The insert is the only place where all Has_ flags reach the table.
                            using (SqlCommand insertCommand = new SqlCommand(insertQuery, conn))
                            {
                                // Same value binding as the update, plus the fourteen Has_ flags
                                // that the update does not write.
                                AddNullableValue(insertCommand, "@OrgId", stammMandant.OrgId);
                                AddNullableValue(insertCommand, "@OrgIdName", stammMandant.OrgIdName);
                                AddNullableValue(insertCommand, "@MandantGuid", stammMandant.MandantGuid);
                                AddNullableValue(insertCommand, "@MandantId", stammMandant.MandantId);
                                AddNullableValue(insertCommand, "@Mandant", stammMandant.Mandant);
                                AddNullableValue(insertCommand, "@Exportdatum", stammMandant.Exportdatum);
                                AddNullableValue(insertCommand, "@TypMandant", stammMandant.TypMandant);
                                AddNullableValue(insertCommand, "@IsAktiv", stammMandant.IsAktiv);
                                AddNullableValue(insertCommand, "@Name1", stammMandant.Name1);
                                AddNullableValue(insertCommand, "@Nr_Name1", stammMandant.Nr_Name1);
                                AddNullableValue(insertCommand, "@Name2", stammMandant.Name2);
                                AddNullableValue(insertCommand, "@KURZBEZ", stammMandant.KURZBEZ);
                                AddNullableValue(insertCommand, "@Nr_KurzBez", stammMandant.Nr_KurzBez);
                                AddNullableValue(insertCommand, "@Strasse", stammMandant.Strasse);
                                AddNullableValue(insertCommand, "@Plz", stammMandant.Plz);
                                AddNullableValue(insertCommand, "@Ort", stammMandant.Ort);
                                AddNullableValue(insertCommand, "@Land", stammMandant.Land);
                                AddNullableValue(insertCommand, "@PlzPostfach", stammMandant.PlzPostfach);
                                AddNullableValue(insertCommand, "@Postfach", stammMandant.Postfach);
                                AddNullableValue(insertCommand, "@PlzGross", stammMandant.PlzGross);
                                AddNullableValue(insertCommand, "@Tel1Nr", stammMandant.Tel1Nr);
                                AddNullableValue(insertCommand, "@Tel2Nr", stammMandant.Tel2Nr);
                                AddNullableValue(insertCommand, "@Fax", stammMandant.Fax);
                                AddNullableValue(insertCommand, "@Mobil", stammMandant.Mobil);
                                AddNullableValue(insertCommand, "@Email", stammMandant.Email);
                                AddNullableValue(insertCommand, "@Url", stammMandant.Url);
                                AddNullableValue(insertCommand, "@UnternehmensGegenstand", stammMandant.UnternehmensGegenstand);
                                AddNullableValue(insertCommand, "@Rechtsform", stammMandant.Rechtsform);
                                AddNullableValue(insertCommand, "@BranchenId", stammMandant.BranchenId);
                                AddNullableValue(insertCommand, "@Branche", stammMandant.Branche);
                                AddNullableValue(insertCommand, "@FinanzamtNr", stammMandant.FinanzamtNr);
                                AddNullableValue(insertCommand, "@FinanzamtName", stammMandant.FinanzamtName);
                                AddNullableValue(insertCommand, "@Steuernummer", stammMandant.Steuernummer);
                                AddNullableValue(insertCommand, "@Kontenrahmen", stammMandant.Kontenrahmen);
                                AddNullableValue(insertCommand, "@Hauswaehrung", stammMandant.Hauswaehrung);
                                AddNullableValue(insertCommand, "@Versteuerung", stammMandant.Versteuerung);
                                AddNullableValue(insertCommand, "@Has_Finanzbuchhaltung", stammMandant.Has_Finanzbuchhaltung);
                                AddNullableValue(insertCommand, "@Has_Anlagenbuchhaltung", stammMandant.Has_Anlagenbuchhaltung);
                                AddNullableValue(insertCommand, "@Has_Lohn", stammMandant.Has_Lohn);
                                AddNullableValue(insertCommand, "@Has_Kanzlei", stammMandant.Has_Kanzlei);
                                AddNullableValue(insertCommand, "@Has_OnlineId", stammMandant.Has_OnlineId);
                                AddNullableValue(insertCommand, "@Has_Banking", stammMandant.Has_Banking);
                                AddNullableValue(insertCommand, "@Has_Import", stammMandant.Has_Import);
                                AddNullableValue(insertCommand, "@Has_Automatik", stammMandant.Has_Automatik);
                                AddNullableValue(insertCommand, "@Has_SBA", stammMandant.Has_SBA);
                                AddNullableValue(insertCommand, "@Has_Rechnungseingangsbuch", stammMandant.Has_Rechnungseingangsbuch);
                                AddNullableValue(insertCommand, "@Has_SMART_Connect", stammMandant.Has_SMART_Connect);
                                AddNullableValue(insertCommand, "@Has_Dauerbuchen", stammMandant.Has_Dauerbuchen);
                                AddNullableValue(insertCommand, "@Has_Zahlungsverkehr", stammMandant.Has_Zahlungsverkehr);
                                AddNullableValue(insertCommand, "@Has_BuchungsbelegLohn", stammMandant.Has_BuchungsbelegLohn);
                                AddNullableValue(insertCommand, "@Has_Kost1", stammMandant.Has_Kost1);
                                AddNullableValue(insertCommand, "@Has_Kost2", stammMandant.Has_Kost2);
                                AddNullableValue(insertCommand, "@Ap_Haupt_Name", stammMandant.Ap_Haupt_Name);
                                AddNullableValue(insertCommand, "@Ap_Fibu_Name", stammMandant.Ap_Fibu_Name);
                                AddNullableValue(insertCommand, "@Ap_Lohn_Name", stammMandant.Ap_Lohn_Name);
                                AddNullableValue(insertCommand, "@Ap_Bilanz_Name", stammMandant.Ap_Bilanz_Name);
                                AddNullableValue(insertCommand, "@Ap_SteuernBetrieb_Name", stammMandant.Ap_SteuernBetrieb_Name);
                                AddNullableValue(insertCommand, "@Ap_SteuernPrivat_Name", stammMandant.Ap_SteuernPrivat_Name);
                                AddNullableValue(insertCommand, "@Ap_BeratungSteuern_Name", stammMandant.Ap_BeratungSteuern_Name);
                                AddNullableValue(insertCommand, "@Ap_BeratungSonstige_Name", stammMandant.Ap_BeratungSonstige_Name);
                                AddNullableValue(insertCommand, "@PName1", stammMandant.PName1);
                                AddNullableValue(insertCommand, "@PName2", stammMandant.PName2);
                                AddNullableValue(insertCommand, "@PDoB", stammMandant.PDoB);
                                AddNullableValue(insertCommand, "@PDoB_Jahr", stammMandant.PDoB_Jahr);
                                AddNullableValue(insertCommand, "@PDoB_Monat", stammMandant.PDoB_Monat);
                                AddNullableValue(insertCommand, "@PDoB_Tag", stammMandant.PDoB_Tag);
                                AddNullableValue(insertCommand, "@PDoB_Alter", stammMandant.PDoB_Alter);
                                AddNullableValue(insertCommand, "@PStrasse", stammMandant.PStrasse);
                                AddNullableValue(insertCommand, "@PPlz", stammMandant.PPlz);
                                AddNullableValue(insertCommand, "@POrt", stammMandant.POrt);
                                AddNullableValue(insertCommand, "@PLand", stammMandant.PLand);
                                AddNullableValue(insertCommand, "@PPlzPostfach", stammMandant.PPlzPostfach);
                                AddNullableValue(insertCommand, "@PPostfach", stammMandant.PPostfach);
                                AddNullableValue(insertCommand, "@PPlzGross", stammMandant.PPlzGross);
                                AddNullableValue(insertCommand, "@PTel1Nr", stammMandant.PTel1Nr);
                                AddNullableValue(insertCommand, "@PTel2Nr", stammMandant.PTel2Nr);
                                AddNullableValue(insertCommand, "@PFax", stammMandant.PFax);
                                AddNullableValue(insertCommand, "@PMobil", stammMandant.PMobil);
                                AddNullableValue(insertCommand, "@PEmail", stammMandant.PEmail);
                                AddNullableValue(insertCommand, "@PUrl", stammMandant.PUrl);
                                AddNullableValue(insertCommand, "@MandatBeginnAm", stammMandant.MandatBeginnAm);
                                AddNullableValue(insertCommand, "@MandatBeginnAm_Jahr", stammMandant.MandatBeginnAm_Jahr);
                                AddNullableValue(insertCommand, "@MandatBeginnAm_Monat", stammMandant.MandatBeginnAm_Monat);
                                AddNullableValue(insertCommand, "@MandatBeginnAm_Tag", stammMandant.MandatBeginnAm_Tag);
                                AddNullableValue(insertCommand, "@MandatBeginnAm_Alter", stammMandant.MandatBeginnAm_Alter);
                                AddNullableValue(insertCommand, "@MandatEndetAm", stammMandant.MandatEndetAm);
                                AddNullableValue(insertCommand, "@MandatEndetAm_Jahr", stammMandant.MandatEndetAm_Jahr);
                                AddNullableValue(insertCommand, "@MandatEndetAm_Monat", stammMandant.MandatEndetAm_Monat);
                                AddNullableValue(insertCommand, "@MandatEndetAm_Tag", stammMandant.MandatEndetAm_Tag);
                                AddNullableValue(insertCommand, "@MandatEndetAm_Alter", stammMandant.MandatEndetAm_Alter);

                                // Keeps the inserted row count for the protocol entry.
                                NumberofRowsEffected = insertCommand.ExecuteNonQuery();
                            }
                        }
                    }
                    // Runs after either path with its row count and the start and end times; it is
                    // reached only when the connection succeeded and neither statement threw.
                    Sql_Helper.Protocol_TabelleBefuellt(conn, stammMandant.OrgIdName, "StammMandant", NumberofRowsEffected, startTime, DateTime.Now);
                }              
            }
        }
        /// <summary>
        /// Passes DBNull.Value for null, because ADO.NET treats a parameter whose Value is null as
        /// not supplied and the statement fails; nullable ints and dates without a value arrive
        /// here as null after boxing.
        /// </summary>
        private void AddNullableValue(SqlCommand command, string parameterName, object value)
        {
            command.Parameters.AddWithValue(parameterName, value ?? DBNull.Value);
        }
    }
}
