/*
 * Reads the creditor accounts of one client's fiscal year through COM objects and turns each
 * account into one AddKreditoren record for a delimited export. GetKreditoren walks the accounts
 * with GetFirst and GetNext, fills a new record from the account, its business partner and its
 * personal account data, and can replace ';' in text fields. It releases the COM references of
 * each account before moving on. With direct output each record is appended at once to a file
 * under PathExport, preceded by the header from AusgabeHeader when the file is new; otherwise the
 * records are returned for the caller to write. AusgabeHeader and AusgabeAddison each build one
 * line and must list the same columns in the same order, while faktoren supplies every setting and
 * receives the creditor count in AnzahlKreditoren.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Kreditoren-Klasse.
    /// </summary>
    public class AddKreditoren : IDataItem
    {
        #region Interface implementieren

        /// <summary>
        /// Mandanten-Nr.
        /// </summary>
        public int Mandant { get; private set; }

        /// <summary>
        /// Ansprechpartner.
        /// </summary>
        public string ANSPRECHPARTNER { get; private set; }

        /// <summary>
        /// Anrede der Adresse.
        /// </summary>
        public string ANREDE { get; private set; } = "";

        /// <summary>
        /// Bankverbindung 1: Name.
        /// </summary>
        public string BANKNAME1 { get; private set; }

        /// <summary>
        /// Bankverbindung 2: Name.
        /// </summary>
        public string BANKNAME2 { get; private set; }

        /// <summary>
        /// Bankverbindung 3: Name.
        /// </summary>
        public string BANKNAME3 { get; private set; }

        /// <summary>
        /// Bezeichnung des Kontos. (BNAME)
        /// </summary>
        public string BEZEICHNUNG { get; private set; } = "";

        /// <summary>
        /// 2. Bezeichnung des Kontos. (BNAME2)
        /// </summary>
        public string BEZEICHNUNG2 { get; private set; } = "";

        /// <summary>
        /// 3. Bezeichnung des Kontos. (BNAME3)
        /// </summary>
        public string BEZEICHNUNG3 { get; private set; } = "";

        /// <summary>
        /// Branche des Geschäftspartners.
        /// </summary>
        public string BRANCHE { get; private set; }

        /// <summary>
        /// Briefanrede des Geschäftspartners.
        /// </summary>
        public string BRIEFANREDE { get; private set; } = "";

        /// <summary>
        /// Standard-Buchungstextvorschlag.
        /// </summary>
        public string BUCHUNGSTEXT { get; private set; }

        /// <summary>
        /// DFUE-Kennzeichen.
        /// </summary>
        public string DFUE { get; private set; }

        /// <summary>
        /// Kennzeichen Diverses Konto: Ja / Nein. (1 / 0)
        /// </summary>
        public int DIVERSES { get; private set; }

        /// <summary>
        /// E-Mail Adresse.
        /// </summary>
        public string EMAIL { get; private set; }

        /// <summary>
        /// Freies Feld 1.
        /// </summary>
        public string FREIESFELD1 { get; private set; } = string.Empty;

        /// <summary>
        /// Freies Feld 2.
        /// </summary>
        public string FREIESFELD2 { get; private set; } = string.Empty;

        /// <summary>
        /// Freies Feld 3.
        /// </summary>
        public string FREIESFELD3 { get; private set; } = string.Empty;

        /// <summary>
        /// Freies Feld 4.
        /// </summary>
        public string FREIESFELD4 { get; private set; } = string.Empty;

        /// <summary>
        /// Freies Feld 5.
        /// </summary>
        public string FREIESFELD5 { get; private set; } = string.Empty;

        /// <summary>
        /// Grussformel.
        /// </summary>
        public string GRUSSFORMEL { get; private set; } = "";

        /// <summary>
        /// Status, ob Konto gesperrt ist. (gesperrt = 1, nicht gesperrt = 0)
        /// </summary>
        public int GESPERRT { get; private set; }

        /// <summary>
        /// Hinweis zum Konto.
        /// </summary>
        public string HINWEIS { get; private set; }

        /// <summary>
        /// Bankverbindung 1: IBAN.
        /// </summary>
        public string IBAN1 { get; private set; }

        /// <summary>
        /// Bankverbindung 2: IBAN.
        /// </summary>
        public string IBAN2 { get; private set; }

        /// <summary>
        /// Bankverbindung 3: IBAN.
        /// </summary>
        public string IBAN3 { get; private set; }

        /// <summary>
        /// Kontierungshilfe.
        /// </summary>
        public string KONTIERHILFE { get; private set; }

        /// <summary>
        /// Kontonummer.
        /// </summary>
        public string KONTO { get; private set; }

        /// <summary>
        /// Status, ob 1. Kostenstelle eingegeben werden muss.
        /// </summary>
        public int KOST1EiNGABE { get; private set; }

        /// <summary>
        /// Status, ob 2. Kostenstelle eingegeben werden muss.
        /// </summary>
        public int KOST2EINGABE { get; private set; }

        /// <summary>
        /// Kurzbezeichnung des Kontos.
        /// </summary>
        public string KURZBEZ { get; private set; }

        /// <summary>
        /// Die Kundennummer des Geschäftspartners.
        /// </summary>
        public string KUNDENNUMMER { get; private set; }

        /// <summary>
        /// Kreditlimit.
        /// </summary>
        public decimal KREDITLIMIT { get; private set; }

        /// <summary>
        /// Versicherter Anteil des Kreditlimits.
        /// </summary>
        public decimal KREDITLIMITVERSICHERT { get; private set; }

        /// <summary>
        /// Land des Geschäftspartners.
        /// </summary>
        public string LAND { get; private set; } = "";

        /// <summary>
        /// Kennzeichen Mahnkonto: Ja / Nein. (1 / 0)
        /// </summary>
        public int MAHNKONTO { get; private set; }

        /// <summary>
        /// Kennzeichen Mischkonto.
        /// </summary>
        public int MISCHKONTO { get; private set; }

        /// <summary>
        /// Mitgliedsnummer.
        /// </summary>
        public string MITGLIEDSNR { get; private set; }

        /// <summary>
        /// Mobiltelefonnummer.
        /// </summary>
        public string MOBIL { get; private set; }

        /// <summary>
        /// Wohnort des Geschäftspartners.
        /// </summary>
        public string ORT { get; private set; }

        /// <summary>
        /// Postleitzahl des Geschäftspartners.
        /// </summary>
        public string PLZ { get; private set; }

        /// <summary>
        /// Postleitzahl des Postfachs.
        /// </summary>
        public string PLZPOSTFACH { get; private set; } = "";

        /// <summary>
        /// Postfach.
        /// </summary>
        public string POSTFACH { get; private set; } = "";

        /// <summary>
        /// Postleitzahl Großempfänger.
        /// </summary>
        public string PLZ_GROSS { get; private set; } = "";

        /// <summary>
        /// Straße des Geschäftspartners.
        /// </summary>
        public string STRASSE { get; private set; }

        /// <summary>
        /// Standardsteuerschlüssel.
        /// </summary>
        public string STEUERSL { get; private set; }

        /// <summary>
        /// Steuernummer des Geschäftspartners.
        /// </summary>
        public string STEUERNUMMER { get; private set; }

        /// <summary>
        /// Sortierschlüssel 1.
        /// </summary>
        public int SORTSL1 { get; private set; }

        /// <summary>
        /// Sortierschlüssel 2.
        /// </summary>
        public int SORTSL2 { get; private set; }

        /// <summary>
        /// Sortierschlüssel 3.
        /// </summary>
        public int SORTSL3 { get; private set; }

        /// <summary>
        /// Sprachschlüssel.
        /// </summary>
        public int SPRACHSCHLUESSEL { get; private set; }

        /// <summary>
        /// Bankverbindung 1: SWIFT.
        /// </summary>
        public string SWIFT1 { get; private set; }

        /// <summary>
        /// Bankverbindung 2: SWIFT.
        /// </summary>
        public string SWIFT2 { get; private set; }

        /// <summary>
        /// Bankverbindung 3: SWIFT.
        /// </summary>
        public string SWIFT3 { get; private set; }

        /// <summary>
        /// Telefonnummer 1.
        /// </summary>
        public string TELEFON1 { get; private set; }

        /// <summary>
        /// Telefonnummer 2.
        /// </summary>
        public string TELEFON2 { get; private set; }

        /// <summary>
        /// Faxnummer.
        /// </summary>
        public string TELEFAX { get; private set; }

        /// <summary>
        /// Umsatzsteuer-ID.
        /// </summary>
        public string USTID { get; private set; }

        /// <summary>
        /// Verbandsnummer.
        /// </summary>
        public string VERBANDSNR { get; private set; }

        /// <summary>
        /// Verband.
        /// </summary>
        public string VERBAND { get; private set; }

        /// <summary>
        /// Verdichtungskonto.
        /// </summary>
        public string VERDICHTKONTO { get; private set; }

        /// <summary>
        /// Versicherungsnummer.
        /// </summary>
        public string VERSICHERUNGSNR { get; private set; }

        /// <summary>
        /// Name der Versicherung.
        /// </summary>
        public string VERSICHERUNG { get; private set; }

        /// <summary>
        /// Webseite des Geschäftspartners.
        /// </summary>
        public string WEBADRESSE { get; private set; }

        /// <summary>
        /// Standard-Zahlart des Kontos z.B. UEB bei Überweisung.
        /// </summary>
        public string ZAHLUNGSART { get; private set; }

        /// <summary>
        /// Standard-Zahlungskondition des Kontos.
        /// </summary>
        public int ZAHLSL { get; private set; }
        #endregion
        #region Implementieren von Interface-Methoden

        /// <summary>
        /// Gibt Kreditoren aus Addison zurück.
        /// </summary>
        public List<IDataItem> GetKreditoren(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Collects the filled records. In direct-output mode each record is written and the
            // list cleared in the same pass, so it never holds more than one entry and is returned
            // empty. Otherwise it ends with one record per account, in the order GetFirst and
            // GetNext deliver them.
            List<IDataItem> kreditoren = new List<IDataItem>();
            AddProject bAddProject;
            IAddMandant bIAddMandant;
            AddFibuProjectImp projekt;
            // These starting instances are overwritten by the fiscal-year objects read below when
            // the project exists. When it does not, they are never read, and only bIAddMandant is
            // released at the end.
            RwKreditorkonten rwKreditorkonten = new RwKreditorkonten();
            RwFibuKonto rwFibuKonto = new RwFibuKonto();
            RwFibuWJ rwFibuWj = new RwFibuWJ();

            // The manager is indexed by the client number from faktoren. GetFibuProject is only
            // tested for null further down; the accounts themselves are read through the separate
            // AddFibuProjectImp created inside that check, not through bAddProject.
            bIAddMandant = addBOManager[faktoren.MandantNummer];
            bAddProject = bIAddMandant.GetFibuProject;

            // DateTime.Now.ToString() follows the current culture and contains colons and a space,
            // and slashes under some cultures. All are replaced so the timestamp can be part of a
            // file name. Example: "01.02.2024 13:45:10" becomes "01.02.2024-13-45-10".
            var zeitstempel = Faktoren.Zeitstempel;
            // The extension is the only thing OptExportTxt changes here. The column content and
            // the delimiter stay the same for .csv and .txt.
            var dateiendung = ".csv";
            if (faktoren.OptExportTxt)
            {
                dateiendung = ".txt";
            }

            // exportStammdaten is still empty when it is used in the concatenations below, so it
            // adds nothing to the file name.
            var exportStammdaten = string.Empty;

            // Example: client 101 with OptTimestampYes and a .csv export gives
            // "101_Direkt_Stamm_Kreditoren_" followed by the timestamp and ".csv". A different
            // timestamp value therefore gives a different file, which then receives its own header
            // line.
            if (faktoren.OptTimestampYes)
            {
                exportStammdaten = faktoren.MandantNummer + exportStammdaten + "_Direkt_Stamm_Kreditoren" + "_" + zeitstempel + dateiendung;
            }
            else
            {
                // Without the timestamp the name is fixed per client and extension, for example
                // "101_Direkt_Stamm_Kreditoren.csv". Lines are appended and the header is only
                // written when the file is missing, so a repeated run for the same folder adds its
                // lines below those of the earlier run in the same file.
                exportStammdaten = faktoren.MandantNummer + exportStammdaten + "_Direkt_Stamm_Kreditoren" + dateiendung;
            }

            // When the client has no fibu project, no account is read. The list stays empty, and
            // with OptDirektAusgabeNein the count set at the end becomes 0.
            if (bAddProject != null)
            {
                // The new project object is attached to the same client number before the fiscal
                // year is looked up on it.
                projekt = new AddFibuProjectImp();
                projekt.AttachMandantenNr(faktoren.MandantNummer);
                // The fiscal year is chosen by the month and year of JahrVon alone. With JahrVon
                // on 1 July 2023, the lookup is SearchFibuWJ[7, 2023]. JahrBis plays no part in
                // choosing the accounts; it is only used for the folder name and the output
                // columns.
                rwFibuWj = projekt.SearchFibuWJ[faktoren.JahrVon.Month, faktoren.JahrVon.Year];
                rwKreditorkonten = rwFibuWj.m_Kreditorkonten;
                // Iteration follows a cursor on rwKreditorkonten. GetFirst starts it, GetNext at
                // the end of each pass moves it, and a null result ends the loop. An empty
                // creditor list gives null at once, so the loop body never runs.
                rwFibuKonto = rwKreditorkonten.GetFirst;
                while (rwFibuKonto != null)
                {
                    RwPersKontoData rwPersKontoData;
                    IAddGeschaeftspartner bIAddGeschaeftspartner;
                    // Either the partner or the personal account data can be null, and every read
                    // from them below sits inside a null check. Fields with no source keep their
                    // defaults: the empty string for properties initialized in their declarations,
                    // null for the other strings, and 0 for the numbers.
                    bIAddGeschaeftspartner = rwFibuKonto.GetGP;
                    rwPersKontoData = rwFibuKonto.m_pPersonenKontoData;
                    // A new instance is created for each account, so no value carries over from
                    // the previous account. Fields not set for this account keep their declared
                    // defaults.
                    AddKreditoren kreditor = new AddKreditoren();
                    kreditor.Mandant = faktoren.MandantNummer;

                    // Any exception not caught inside, such as a failed write, is recorded in
                    // steuerung.Exceptions by the outer catch and rethrown, so the export stops
                    // instead of going on without this account.
                    try
                    {
                        // The account number is copied without semicolon replacement, whichever
                        // branch below runs.
                        kreditor.KONTO = rwFibuKonto.m_KontoNr;

                        // ChkSemikolonStammdaten selects one of two nearly parallel branches. In
                        // this one, every text field taken from the partner, the personal data and
                        // the account has each ';' replaced by ReplaceCharStammdaten, so a ';'
                        // inside a value does not add a column when the delimiter is ';'.
                        // Postcode, bank, key and payment fields are set after both branches and
                        // never have ';' replaced.
                        if (faktoren.ChkSemikolonStammdaten)
                        {
                            try
                            {
                                // An empty or null short name, or an exception while reading it,
                                // gives the marker text "AutoAnlage-Exporter". An account without
                                // a short name therefore still gets a value in this column.
                                if (!string.IsNullOrEmpty(rwFibuKonto.m_Kurzbezeichnung))
                                {
                                    kreditor.KURZBEZ = rwFibuKonto.m_Kurzbezeichnung.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.KURZBEZ = "AutoAnlage-Exporter";
                                }
                            }
                            catch (Exception exc)
                            {
                                kreditor.KURZBEZ = "AutoAnlage-Exporter";
                            }

                            try
                            {
                                // The account name follows the same rule: a missing or unreadable
                                // name becomes "AutoAnlage-Exporter".
                                if (!string.IsNullOrEmpty(rwFibuKonto.m_Name))
                                {
                                    kreditor.BEZEICHNUNG = rwFibuKonto.m_Name.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.BEZEICHNUNG = "AutoAnlage-Exporter";
                                }
                            }
                            catch (Exception exc)
                            {
                                kreditor.BEZEICHNUNG = "AutoAnlage-Exporter";
                            }

                            if (bIAddGeschaeftspartner != null)
                            {
                                if (!string.IsNullOrEmpty(kreditor.BEZEICHNUNG2))
                                {
                                    kreditor.BEZEICHNUNG2 = bIAddGeschaeftspartner.m_Name2.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                }

                                // This second assignment decides the final BEZEICHNUNG2, whatever
                                // the block above set. The result is the partner's second name
                                // with ';' replaced, or "AutoAnlage-Exporter" when that name is
                                // null or empty.
                                if (!string.IsNullOrEmpty(bIAddGeschaeftspartner.m_Name2))
                                {
                                    kreditor.BEZEICHNUNG2 = bIAddGeschaeftspartner.m_Name2.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                }

                                // The third name follows the same rule. Missing second and third
                                // names get the marker text, while a missing salutation, letter
                                // salutation, closing or country below becomes empty text instead.
                                if (!string.IsNullOrEmpty(bIAddGeschaeftspartner.m_Name3))
                                {
                                    kreditor.BEZEICHNUNG3 = bIAddGeschaeftspartner.m_Name3.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.BEZEICHNUNG3 = "AutoAnlage-Exporter";
                                }

                                // Example: an m_Anrede of "Herr;Dr." with ReplaceCharStammdaten
                                // "," is stored as "Herr,Dr.".
                                if (!string.IsNullOrEmpty(bIAddGeschaeftspartner.m_Anrede))
                                {
                                    kreditor.ANREDE = bIAddGeschaeftspartner.m_Anrede.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.ANREDE = string.Empty;
                                }

                                if (!string.IsNullOrEmpty(bIAddGeschaeftspartner.m_Briefanrede))
                                {
                                    kreditor.BRIEFANREDE = bIAddGeschaeftspartner.m_Briefanrede.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.BRIEFANREDE = string.Empty;
                                }

                                if (!string.IsNullOrEmpty(bIAddGeschaeftspartner.m_Grussformel))
                                {
                                    kreditor.GRUSSFORMEL = bIAddGeschaeftspartner.m_Grussformel.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.GRUSSFORMEL = string.Empty;
                                }

                                if (!string.IsNullOrEmpty(bIAddGeschaeftspartner.m_Staat))
                                {
                                    kreditor.LAND = bIAddGeschaeftspartner.m_Staat.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    kreditor.LAND = string.Empty;
                                }

                                // These three postbox fields have no empty check. A null value
                                // is read as empty text, so the account is kept.
                                kreditor.PLZPOSTFACH = (bIAddGeschaeftspartner.m_PLZPostfach ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.PLZ_GROSS = (bIAddGeschaeftspartner.m_PLZGrossempf ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.POSTFACH = (bIAddGeschaeftspartner.m_Postfach ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            }
                            else
                            {
                                // Without a partner, the two extra name fields get the marker
                                // text, and the salutation and country fields are emptied. The
                                // three postbox fields are not touched and keep their "" defaults.
                                kreditor.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                kreditor.BEZEICHNUNG3 = "AutoAnlage-Exporter";
                                kreditor.ANREDE = string.Empty;
                                kreditor.BRIEFANREDE = string.Empty;
                                kreditor.GRUSSFORMEL = string.Empty;
                                kreditor.LAND = string.Empty;
                            }

                            // Contact, street, city, communication, tax and customer fields exist
                            // only on the personal account data. Without it they stay null and are
                            // written as empty columns.
                            if (rwPersKontoData != null)
                            {
                                // A null value in these fields is read as empty text, so the
                                // account is kept. Telephone uses indices 1 and 2 of m_Telefon.
                                kreditor.ANSPRECHPARTNER = (rwPersKontoData.m_Ansprechpartner ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.STRASSE = (rwPersKontoData.m_Strasse ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.ORT = (rwPersKontoData.m_Ort ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.TELEFON1 = (rwPersKontoData.m_Telefon[1] ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.TELEFON2 = (rwPersKontoData.m_Telefon[2] ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.MOBIL = (rwPersKontoData.m_Autotelefon ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.TELEFAX = (rwPersKontoData.m_Fax ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.DFUE = (rwPersKontoData.m_DFUE ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.EMAIL = (rwPersKontoData.m_Email ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.WEBADRESSE = (rwPersKontoData.m_Webadresse ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.USTID = (rwPersKontoData.m_USTID ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.STEUERNUMMER = (rwPersKontoData.m_Steuernummer ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.BRANCHE = (rwPersKontoData.m_Branche ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.KUNDENNUMMER = (rwPersKontoData.m_Kundennummer ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.BUCHUNGSTEXT = (rwPersKontoData.m_BuchungstextVorschlag ?? "").Replace(";", faktoren.ReplaceCharStammdaten);

                                // The posting text is cut to 254 characters after the replacement,
                                // so a 300-character text keeps characters 0 to 253. Count()
                                // counts the string's chars here, which equals its Length.
                                if (kreditor.BUCHUNGSTEXT.Count() > 254)
                                {
                                    kreditor.BUCHUNGSTEXT = kreditor.BUCHUNGSTEXT.Substring(0, 254);
                                }

                                // A free field is only overwritten when its source is not null. A
                                // null source leaves the string.Empty default, so the free fields
                                // are never null when the line is built.
                                if (rwPersKontoData.m_FreiesFeld1 != null)
                                {
                                    kreditor.FREIESFELD1 = rwPersKontoData.m_FreiesFeld1.Replace(";", faktoren.ReplaceCharStammdaten);
                                }

                                if (rwPersKontoData.m_FreiesFeld2 != null)
                                {
                                    kreditor.FREIESFELD2 = rwPersKontoData.m_FreiesFeld2.Replace(";", faktoren.ReplaceCharStammdaten);
                                }

                                if (rwPersKontoData.m_FreiesFeld3 != null)
                                {
                                    kreditor.FREIESFELD3 = rwPersKontoData.m_FreiesFeld3.Replace(";", faktoren.ReplaceCharStammdaten);
                                }

                                if (rwPersKontoData.m_FreiesFeld4 != null)
                                {
                                    kreditor.FREIESFELD4 = rwPersKontoData.m_FreiesFeld4.Replace(";", faktoren.ReplaceCharStammdaten);
                                }

                                if (rwPersKontoData.m_FreiesFeld5 != null)
                                {
                                    kreditor.FREIESFELD5 = rwPersKontoData.m_FreiesFeld5.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                            }

                            // The insurance, association, member and note fields come from the
                            // account, not from the personal account data. They are read even when
                            // rwPersKontoData is null, and a null value here is read as empty
                            // text.
                            kreditor.VERSICHERUNGSNR = (rwFibuKonto.m_VersicherungsNr ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            kreditor.VERSICHERUNG = (rwFibuKonto.m_NameVersicherer ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            kreditor.VERBANDSNR = (rwFibuKonto.m_VerbandsNr ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            kreditor.VERBAND = (rwFibuKonto.m_Verband ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            kreditor.MITGLIEDSNR = (rwFibuKonto.m_MitgliedsNr ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            kreditor.HINWEIS = (rwFibuKonto.m_Hinweis ?? "").Replace(";", faktoren.ReplaceCharStammdaten);

                        }
                        else
                        {
                            // In this branch, names and personal-data fields are copied as they
                            // are, so a null stays null. The salutation, letter salutation,
                            // closing and country still have ';' replaced, and so do the postbox
                            // fields.
                            try
                            {
                                // The same fallback rule as in the replacing branch applies, but
                                // without Replace: an empty, null or unreadable short name becomes
                                // "AutoAnlage-Exporter".
                                if (!string.IsNullOrEmpty(rwFibuKonto.m_Kurzbezeichnung))
                                {
                                    kreditor.KURZBEZ = rwFibuKonto.m_Kurzbezeichnung;
                                }
                                else
                                {
                                    kreditor.KURZBEZ = "AutoAnlage-Exporter";
                                }
                            }
                            catch (Exception exc)
                            {
                                kreditor.KURZBEZ = "AutoAnlage-Exporter";
                            }

                            try
                            {
                                if (!string.IsNullOrEmpty(rwFibuKonto.m_Name))
                                {
                                    kreditor.BEZEICHNUNG = rwFibuKonto.m_Name;
                                }
                                else
                                {
                                    kreditor.BEZEICHNUNG = "AutoAnlage-Exporter";
                                }
                            }
                            catch (Exception exc)
                            {
                                kreditor.BEZEICHNUNG = "AutoAnlage-Exporter";
                            }

                            if (bIAddGeschaeftspartner != null)
                            {
                                try
                                {
                                    // Here the catch only applies if reading m_Name2 throws. A
                                    // null or empty second name is copied as it is and does not
                                    // get the marker text, unlike in the replacing branch; Name3
                                    // below works the same way.
                                    kreditor.BEZEICHNUNG2 = bIAddGeschaeftspartner.m_Name2;
                                }
                                catch (Exception ex)
                                {
                                    kreditor.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                }

                                try
                                {
                                    kreditor.BEZEICHNUNG3 = bIAddGeschaeftspartner.m_Name3;
                                }
                                catch (Exception ex)
                                {
                                    kreditor.BEZEICHNUNG3 = "AutoAnlage-Exporter";
                                }

                                // Replace is called on the partner value even in this branch. A
                                // null m_Anrede makes the call throw a NullReferenceException,
                                // which the catch turns into empty text. The letter salutation,
                                // closing and country below work the same way.
                                try
                                {
                                    kreditor.ANREDE = bIAddGeschaeftspartner.m_Anrede.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception ex)
                                {
                                    kreditor.ANREDE = string.Empty;
                                }

                                try
                                {
                                    kreditor.BRIEFANREDE = bIAddGeschaeftspartner.m_Briefanrede.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception ex)
                                {
                                    kreditor.BRIEFANREDE = string.Empty;
                                }

                                try
                                {
                                    kreditor.GRUSSFORMEL = bIAddGeschaeftspartner.m_Grussformel.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception ex)
                                {
                                    kreditor.GRUSSFORMEL = string.Empty;
                                }

                                try
                                {
                                    kreditor.LAND = bIAddGeschaeftspartner.m_Staat.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception ex)
                                {
                                    kreditor.LAND = string.Empty;
                                }

                                // The postbox fields are replaced in both branches, and a null
                                // value is read as empty text.
                                kreditor.PLZPOSTFACH = (bIAddGeschaeftspartner.m_PLZPostfach ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.PLZ_GROSS = (bIAddGeschaeftspartner.m_PLZGrossempf ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                kreditor.POSTFACH = (bIAddGeschaeftspartner.m_Postfach ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            }
                            else
                            {
                                // These are the same defaults as in the replacing branch when
                                // there is no partner.
                                kreditor.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                kreditor.BEZEICHNUNG3 = "AutoAnlage-Exporter";
                                kreditor.ANREDE = string.Empty;
                                kreditor.BRIEFANREDE = string.Empty;
                                kreditor.GRUSSFORMEL = string.Empty;
                                kreditor.LAND = string.Empty;
                            }

                            if (rwPersKontoData != null)
                            {
                                // Values are copied unchanged, null included. A null here still
                                // ends up as an empty column, because string concatenation in
                                // AusgabeAddison treats null as empty text.
                                kreditor.ANSPRECHPARTNER = rwPersKontoData.m_Ansprechpartner;
                                kreditor.STRASSE = rwPersKontoData.m_Strasse;
                                kreditor.ORT = rwPersKontoData.m_Ort;
                                // The telephone numbers use the same indices 1 and 2 of m_Telefon
                                // as in the replacing branch.
                                kreditor.TELEFON1 = rwPersKontoData.m_Telefon[1];
                                kreditor.TELEFON2 = rwPersKontoData.m_Telefon[2];
                                kreditor.MOBIL = rwPersKontoData.m_Autotelefon;
                                kreditor.TELEFAX = rwPersKontoData.m_Fax;
                                kreditor.DFUE = rwPersKontoData.m_DFUE;
                                kreditor.EMAIL = rwPersKontoData.m_Email;
                                kreditor.WEBADRESSE = rwPersKontoData.m_Webadresse;
                                kreditor.USTID = rwPersKontoData.m_USTID;
                                kreditor.STEUERNUMMER = rwPersKontoData.m_Steuernummer;
                                kreditor.BRANCHE = rwPersKontoData.m_Branche;
                                kreditor.KUNDENNUMMER = rwPersKontoData.m_Kundennummer;
                                kreditor.BUCHUNGSTEXT = rwPersKontoData.m_BuchungstextVorschlag ?? "";

                                // The same 254-character limit as in the replacing branch. A null
                                // posting text was read as empty text above.
                                if (kreditor.BUCHUNGSTEXT.Count() > 254)
                                {
                                    kreditor.BUCHUNGSTEXT = kreditor.BUCHUNGSTEXT.Substring(0, 254);
                                }

                                // The same non-null rule applies as in the replacing branch: a
                                // null source keeps the string.Empty default.
                                if (rwPersKontoData.m_FreiesFeld1 != null)
                                {
                                    kreditor.FREIESFELD1 = rwPersKontoData.m_FreiesFeld1;
                                }

                                if (rwPersKontoData.m_FreiesFeld2 != null)
                                {
                                    kreditor.FREIESFELD2 = rwPersKontoData.m_FreiesFeld2;
                                }

                                if (rwPersKontoData.m_FreiesFeld3 != null)
                                {
                                    kreditor.FREIESFELD3 = rwPersKontoData.m_FreiesFeld3;
                                }

                                if (rwPersKontoData.m_FreiesFeld4 != null)
                                {
                                    kreditor.FREIESFELD4 = rwPersKontoData.m_FreiesFeld4;
                                }

                                if (rwPersKontoData.m_FreiesFeld5 != null)
                                {
                                    kreditor.FREIESFELD5 = rwPersKontoData.m_FreiesFeld5;
                                }
                            }

                            // The account-level fields are copied unchanged. Unlike in the
                            // replacing branch, a null is not turned into empty text here, but it
                            // is still written as an empty column.
                            kreditor.VERSICHERUNGSNR = rwFibuKonto.m_VersicherungsNr;
                            kreditor.VERSICHERUNG = rwFibuKonto.m_NameVersicherer;
                            kreditor.VERBANDSNR = rwFibuKonto.m_VerbandsNr;
                            kreditor.VERBAND = rwFibuKonto.m_Verband;
                            kreditor.MITGLIEDSNR = rwFibuKonto.m_MitgliedsNr;
                            kreditor.HINWEIS = rwFibuKonto.m_Hinweis;
                        }

                        // These fields are filled the same way for both settings of
                        // ChkSemikolonStammdaten and never have ';' replaced. Without personal
                        // data they keep null or 0, so the bank columns stay empty and the flag
                        // and key columns show 0.
                        if (rwPersKontoData != null)
                        {
                            kreditor.PLZ = rwPersKontoData.m_PLZ;
                            // Three bank connections are read from parallel arrays at indices 1, 2
                            // and 3. The bank name, IBAN and SWIFT of one connection share the
                            // same index.
                            kreditor.BANKNAME1 = rwPersKontoData.m_Bankname[1];
                            kreditor.IBAN1 = rwPersKontoData.m_IBAN[1];
                            kreditor.SWIFT1 = rwPersKontoData.m_SWIFT[1];
                            kreditor.BANKNAME2 = rwPersKontoData.m_Bankname[2];
                            kreditor.IBAN2 = rwPersKontoData.m_IBAN[2];
                            kreditor.SWIFT2 = rwPersKontoData.m_SWIFT[2];
                            kreditor.BANKNAME3 = rwPersKontoData.m_Bankname[3];
                            kreditor.IBAN3 = rwPersKontoData.m_IBAN[3];
                            kreditor.SWIFT3 = rwPersKontoData.m_SWIFT[3];
                            kreditor.VERDICHTKONTO = rwPersKontoData.m_VerdichtungsKontp;
                            kreditor.ZAHLUNGSART = rwPersKontoData.m_Zahlungsart;
                            kreditor.MAHNKONTO = rwPersKontoData.m_KontoMahnen;
                            kreditor.MISCHKONTO = rwPersKontoData.m_MischKonto;
                            kreditor.DIVERSES = rwPersKontoData.m_DiversesKonto;
                            kreditor.SPRACHSCHLUESSEL = rwPersKontoData.m_Sprachschluessel;
                            // The three sort keys come from the indexer of rwPersKontoData itself,
                            // with indices 1 to 3, not from a named array.
                            kreditor.SORTSL1 = rwPersKontoData[1];
                            kreditor.SORTSL2 = rwPersKontoData[2];
                            kreditor.SORTSL3 = rwPersKontoData[3];
                            kreditor.STEUERSL = rwPersKontoData.m_Steuerschluessel;
                            kreditor.KONTIERHILFE = rwPersKontoData.m_Kontierungshilfe;
                            kreditor.ZAHLSL = rwPersKontoData.m_Zahlungskondition;
                        }

                        // The block flag, the two cost-centre entry flags and both credit limits
                        // come from the account. They are set even when rwPersKontoData is null.
                        kreditor.GESPERRT = rwFibuKonto.m_Gesperrt;
                        kreditor.KOST1EiNGABE = rwFibuKonto.m_Kost1EingabePflicht;
                        kreditor.KOST2EINGABE = rwFibuKonto.m_Kost2EingabePflicht;
                        kreditor.KREDITLIMIT = rwFibuKonto.m_Kreditlimit;
                        kreditor.KREDITLIMITVERSICHERT = rwFibuKonto.m_KreditlimitVersichert;

                        // The record is only added once every field has been read. An exception
                        // above stops the export through the outer catch.
                        kreditoren.Add(kreditor);

                        // Direct output writes each record as soon as it is built. Folder example:
                        // client 101 and a fiscal year from 1 Jan 2024 to 31 Dec 2024 under a
                        // German culture give PathExport\101\01.01.2024-31.12.2024. The short-date
                        // text follows the current culture.
                        if (faktoren.OptDirektAusgabeJa)
                        {
                            var pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(),
                                faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                            // The folder is created when it is missing, so the first record of a
                            // run can be written into a folder that did not exist before.
                            if (!Directory.Exists(pfad))
                            {
                                Directory.CreateDirectory(pfad);
                            }
                            var exportZeilen = new List<string>();
                            // item is the record added just above, because the list was cleared
                            // after the previous write. It is only used to build the header.
                            var item = kreditoren.FirstOrDefault();

                            var exportDatei = Path.Combine(pfad, exportStammdaten);

                            // The header is written only while the file does not exist yet. It
                            // therefore appears once at the top, even though the file is reopened
                            // for every account.
                            if (!File.Exists(exportDatei))
                            {
                                exportZeilen.Add(item.AusgabeHeader(faktoren).ToString());
                            }
                            // The list is cleared after every write, so it holds only the current
                            // record and this loop writes exactly one line.
                            foreach (var it in kreditoren)
                            {
                                exportZeilen.Add(it.AusgabeAddison(faktoren).ToString());
                            }

                            // AppendAllLines opens, appends and closes the file on each call, so
                            // each account's line is in the file when this call returns.
                            // Encoding.Default is the platform's default encoding, not a fixed
                            // one.
                            File.AppendAllLines(exportDatei, exportZeilen.ToArray(), Encoding.Default);

                            // Clearing limits the list to the current record. This is why the
                            // caller gets an empty list in direct mode and AnzahlKreditoren counts
                            // the written accounts instead.
                            kreditoren.Clear();
                            exportZeilen.Clear();
                            faktoren.AnzahlKreditoren += 1;
                        }
                    }
                    catch (Exception ex)
                    {
                        // The error entry carries the client number, two zero values, the message,
                        // the tag "Direkt OLE" and the class name. throw; rethrows the original
                        // exception with its stack trace, so both the loop and the method end
                        // here.
                        steuerung.Exceptions.Add(new Helpers.Exceptions(faktoren.MandantNummer, 0, 0, ex.Message, "Direkt OLE", this.GetType().Name));
                        throw;
                    }

                    // The partner, personal data and account COM objects are released on every
                    // pass that does not throw. This keeps references from piling up across many
                    // accounts.
                    if (bIAddGeschaeftspartner != null)
                    {
                        if (System.Runtime.InteropServices.Marshal.IsComObject(bIAddGeschaeftspartner)) System.Runtime.InteropServices.Marshal.ReleaseComObject(bIAddGeschaeftspartner);
                    }
                    if (rwPersKontoData != null)
                    {
                        if (System.Runtime.InteropServices.Marshal.IsComObject(rwPersKontoData)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwPersKontoData);
                    }
                    // The account object is released before GetNext fetches the next one, so only
                    // the current account's reference is held during a pass.
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwFibuKonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFibuKonto);
                    rwFibuKonto = rwKreditorkonten.GetNext;
                }
                // After the loop, the creditor list, the fiscal year, the attached project and the
                // client's project are released, in the reverse order of acquisition.
                if (System.Runtime.InteropServices.Marshal.IsComObject(rwKreditorkonten)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwKreditorkonten);
                if (System.Runtime.InteropServices.Marshal.IsComObject(rwFibuWj)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFibuWj);
                if (System.Runtime.InteropServices.Marshal.IsComObject(projekt)) System.Runtime.InteropServices.Marshal.ReleaseComObject(projekt);
                if (System.Runtime.InteropServices.Marshal.IsComObject(bAddProject)) System.Runtime.InteropServices.Marshal.ReleaseComObject(bAddProject);
            }
            // The client object is released whether or not it had a fibu project.
            if (System.Runtime.InteropServices.Marshal.IsComObject(bIAddMandant)) System.Runtime.InteropServices.Marshal.ReleaseComObject(bIAddMandant);

            // Without direct output, the count is the number of records returned. When neither
            // output option is set, AnzahlKreditoren keeps its earlier value.
            if (faktoren.OptDirektAusgabeNein)
            {
                faktoren.AnzahlKreditoren = kreditoren.Count;
            }

            // The list holds one record per account without direct output. It is empty with direct
            // output, or when the client has no project.
            return kreditoren;
        }

        /// <summary>
        /// the export name
        /// </summary>
        /// <returns></returns>
        public string ExportName()
        {
            // Only this suffix is returned, without client number or extension. It differs from
            // the "_Direkt_Stamm_Kreditoren" part that GetKreditoren uses for direct output file
            // names.
            return ("_Stamm_Kreditoren");
        }

        /// <summary>
        /// Die Eigenschaft AusgabeHeader bestimmt den Header der Ausgabedatei.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            // Tabellenüberschrift

            var stringBuilder = new StringBuilder();
            // The column names follow the same order as the values in AusgabeAddison, 70 in all.
            // Each name, the last included, is followed by faktoren.Delimiter, so the header ends
            // with a delimiter just like the data lines. Adding or moving a column means changing
            // both methods in step.
            stringBuilder.Append("Mandant" + faktoren.Delimiter);
            stringBuilder.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            stringBuilder.Append("Exportdatum" + faktoren.Delimiter);
            stringBuilder.Append("KONTO" + faktoren.Delimiter);
            stringBuilder.Append("KURZBEZ" + faktoren.Delimiter);
            stringBuilder.Append("BEZEICHNUNG" + faktoren.Delimiter);
            stringBuilder.Append("BEZEICHNUNG2" + faktoren.Delimiter);
            stringBuilder.Append("BEZEICHNUNG3" + faktoren.Delimiter);
            stringBuilder.Append("STRASSE" + faktoren.Delimiter);
            stringBuilder.Append("PLZ" + faktoren.Delimiter);
            stringBuilder.Append("ORT" + faktoren.Delimiter);
            stringBuilder.Append("LAND" + faktoren.Delimiter);
            stringBuilder.Append("ANSPRECHPARTNER" + faktoren.Delimiter);
            stringBuilder.Append("ANREDE" + faktoren.Delimiter);
            stringBuilder.Append("BRIEFANREDE" + faktoren.Delimiter);
            stringBuilder.Append("GRUSSFORMEL" + faktoren.Delimiter);
            stringBuilder.Append("PLZPOSTFACH" + faktoren.Delimiter);
            stringBuilder.Append("POSTFACH" + faktoren.Delimiter);
            stringBuilder.Append("PLZ_GROSS" + faktoren.Delimiter);
            stringBuilder.Append("BRANCHE" + faktoren.Delimiter);
            stringBuilder.Append("TELEFON1" + faktoren.Delimiter);
            stringBuilder.Append("TELEFON2" + faktoren.Delimiter);
            stringBuilder.Append("MOBIL" + faktoren.Delimiter);
            stringBuilder.Append("TELEFAX" + faktoren.Delimiter);
            stringBuilder.Append("DFUE" + faktoren.Delimiter);
            stringBuilder.Append("EMAIL" + faktoren.Delimiter);
            stringBuilder.Append("WEBADRESSE" + faktoren.Delimiter);
            stringBuilder.Append("USTID" + faktoren.Delimiter);
            stringBuilder.Append("BANKNAME1" + faktoren.Delimiter);
            stringBuilder.Append("IBAN1" + faktoren.Delimiter);
            stringBuilder.Append("SWIFT1" + faktoren.Delimiter);
            stringBuilder.Append("BANKNAME2" + faktoren.Delimiter);
            stringBuilder.Append("IBAN2" + faktoren.Delimiter);
            stringBuilder.Append("SWIFT2" + faktoren.Delimiter);
            stringBuilder.Append("BANKNAME3" + faktoren.Delimiter);
            stringBuilder.Append("IBAN3" + faktoren.Delimiter);
            stringBuilder.Append("SWIFT3" + faktoren.Delimiter);
            stringBuilder.Append("VERDICHTKONTO" + faktoren.Delimiter);
            stringBuilder.Append("KONTIERHILFE" + faktoren.Delimiter);
            stringBuilder.Append("STEUERSL" + faktoren.Delimiter);
            stringBuilder.Append("BUCHUNGSTEXT" + faktoren.Delimiter);
            stringBuilder.Append("STEUERNUMMER" + faktoren.Delimiter);
            stringBuilder.Append("ZAHLUNGSART" + faktoren.Delimiter);
            stringBuilder.Append("ZAHLSL" + faktoren.Delimiter);
            stringBuilder.Append("MAHNKONTO" + faktoren.Delimiter);
            stringBuilder.Append("MISCHKONTO" + faktoren.Delimiter);
            stringBuilder.Append("DIVERSES" + faktoren.Delimiter);
            stringBuilder.Append("SPRACHSCHLUESSEL" + faktoren.Delimiter);
            stringBuilder.Append("KUNDENNUMMER" + faktoren.Delimiter);
            stringBuilder.Append("KREDITLIMIT" + faktoren.Delimiter);
            stringBuilder.Append("VERSICHERUNGSNR" + faktoren.Delimiter);
            stringBuilder.Append("VERSICHERUNG" + faktoren.Delimiter);
            stringBuilder.Append("KREDITLIMITVERSICHERT" + faktoren.Delimiter);
            stringBuilder.Append("SORTSL1" + faktoren.Delimiter);
            stringBuilder.Append("SORTSL2" + faktoren.Delimiter);
            stringBuilder.Append("SORTSL3" + faktoren.Delimiter);
            stringBuilder.Append("KOST1EiNGABE" + faktoren.Delimiter);
            stringBuilder.Append("KOST2EINGABE" + faktoren.Delimiter);
            stringBuilder.Append("VERBANDSNR" + faktoren.Delimiter);
            stringBuilder.Append("VERBAND" + faktoren.Delimiter);
            stringBuilder.Append("MITGLIEDSNR" + faktoren.Delimiter);
            stringBuilder.Append("GESPERRT" + faktoren.Delimiter);
            stringBuilder.Append("HINWEIS" + faktoren.Delimiter);

            stringBuilder.Append("FREIESFELD1" + faktoren.Delimiter);
            stringBuilder.Append("FREIESFELD2" + faktoren.Delimiter);
            stringBuilder.Append("FREIESFELD3" + faktoren.Delimiter);
            stringBuilder.Append("FREIESFELD4" + faktoren.Delimiter);
            stringBuilder.Append("FREIESFELD5" + faktoren.Delimiter);
            // The last two columns hold JahrVon and JahrBis as full date and time values. The
            // Wirtschaftsjahr column near the start holds the same range as short dates.
            stringBuilder.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            stringBuilder.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);

            return stringBuilder.ToString();
        }

        /// <summary>
        /// Die Eigenschaft AusgabeAddison bestimmt den Inhalt der Ausgabedatei.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            var stringBuilder = new StringBuilder();

            // Mandant is the client number set by GetKreditoren. Each value is followed by the
            // delimiter, matching the header column by column.
            stringBuilder.Append($"{Mandant}{faktoren.Delimiter}");
            // Example under a German culture: JahrVon 1 Jan 2024 and JahrBis 31 Dec 2024 give
            // "01.01.2024-31.12.2024", the same text used for the folder name in direct output.
            stringBuilder.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // DateTime.Now is read when the line is built, so each line carries its own export
            // time in the current culture's default date and time format.
            stringBuilder.Append($"{DateTime.Now}{faktoren.Delimiter}");
            // String properties are appended by concatenation, so a null property adds nothing and
            // leaves an empty column. The column count stays fixed either way.
            stringBuilder.Append(KONTO + faktoren.Delimiter);
            stringBuilder.Append(KURZBEZ + faktoren.Delimiter);
            stringBuilder.Append(BEZEICHNUNG + faktoren.Delimiter);
            stringBuilder.Append(BEZEICHNUNG2 + faktoren.Delimiter);
            stringBuilder.Append(BEZEICHNUNG3 + faktoren.Delimiter);
            stringBuilder.Append(STRASSE + faktoren.Delimiter);
            stringBuilder.Append(PLZ + faktoren.Delimiter);
            stringBuilder.Append(ORT + faktoren.Delimiter);
            stringBuilder.Append(LAND + faktoren.Delimiter);
            stringBuilder.Append(ANSPRECHPARTNER + faktoren.Delimiter);
            // Anrede kommt vom Geschäftspartner
            stringBuilder.Append(ANREDE + faktoren.Delimiter);
            // Briefanrede kommt vom Geschäftspartner
            stringBuilder.Append(BRIEFANREDE + faktoren.Delimiter);
            // Grussformel kommt vom Geschäftspartner
            stringBuilder.Append(GRUSSFORMEL + faktoren.Delimiter);
            // PLZPostfach kommt vom Geschäftspartner
            stringBuilder.Append(PLZPOSTFACH + faktoren.Delimiter);
            //Postfach kommt vom Geschäftspartner
            stringBuilder.Append(POSTFACH + faktoren.Delimiter);
            //Plzgross kommt von Geschäftspartner
            stringBuilder.Append(PLZ_GROSS + faktoren.Delimiter);
            stringBuilder.Append(BRANCHE + faktoren.Delimiter);
            stringBuilder.Append(TELEFON1 + faktoren.Delimiter);
            stringBuilder.Append(TELEFON2 + faktoren.Delimiter);
            stringBuilder.Append(MOBIL + faktoren.Delimiter);
            stringBuilder.Append(TELEFAX + faktoren.Delimiter);
            stringBuilder.Append(DFUE + faktoren.Delimiter);
            stringBuilder.Append(EMAIL + faktoren.Delimiter);
            stringBuilder.Append(WEBADRESSE + faktoren.Delimiter);
            stringBuilder.Append(USTID + faktoren.Delimiter);
            stringBuilder.Append(BANKNAME1 + faktoren.Delimiter);
            stringBuilder.Append(IBAN1 + faktoren.Delimiter);
            stringBuilder.Append(SWIFT1 + faktoren.Delimiter);
            stringBuilder.Append(BANKNAME2 + faktoren.Delimiter);
            stringBuilder.Append(IBAN2 + faktoren.Delimiter);
            stringBuilder.Append(SWIFT2 + faktoren.Delimiter);
            stringBuilder.Append(BANKNAME3 + faktoren.Delimiter);
            stringBuilder.Append(IBAN3 + faktoren.Delimiter);
            stringBuilder.Append(SWIFT3 + faktoren.Delimiter);
            stringBuilder.Append(VERDICHTKONTO + faktoren.Delimiter);
            stringBuilder.Append(KONTIERHILFE + faktoren.Delimiter);
            stringBuilder.Append(STEUERSL + faktoren.Delimiter);
            stringBuilder.Append(BUCHUNGSTEXT + faktoren.Delimiter);
            stringBuilder.Append(STEUERNUMMER + faktoren.Delimiter);
            stringBuilder.Append(ZAHLUNGSART + faktoren.Delimiter);
            // Numbers are formatted with the current culture. For example, a decimal credit limit
            // of 1500.50 is written as "1500,50" under a German culture and "1500.50" under an
            // English one.
            stringBuilder.Append($"{ZAHLSL}{faktoren.Delimiter}");
            stringBuilder.Append($"{MAHNKONTO}{faktoren.Delimiter}");
            stringBuilder.Append($"{MISCHKONTO}{faktoren.Delimiter}");
            stringBuilder.Append($"{DIVERSES}{faktoren.Delimiter}");
            stringBuilder.Append($"{SPRACHSCHLUESSEL}{faktoren.Delimiter}");
            stringBuilder.Append(KUNDENNUMMER + faktoren.Delimiter);
            stringBuilder.Append($"{KREDITLIMIT}{faktoren.Delimiter}");
            stringBuilder.Append(VERSICHERUNGSNR + faktoren.Delimiter);
            stringBuilder.Append(VERSICHERUNG + faktoren.Delimiter);
            stringBuilder.Append($"{KREDITLIMITVERSICHERT}{faktoren.Delimiter}");
            stringBuilder.Append($"{SORTSL1}{faktoren.Delimiter}");
            stringBuilder.Append($"{SORTSL2}{faktoren.Delimiter}");
            stringBuilder.Append($"{SORTSL3}{faktoren.Delimiter}");
            stringBuilder.Append($"{KOST1EiNGABE}{faktoren.Delimiter}");
            stringBuilder.Append($"{KOST2EINGABE}{faktoren.Delimiter}");
            stringBuilder.Append(VERBANDSNR + faktoren.Delimiter);
            stringBuilder.Append(VERBAND + faktoren.Delimiter);
            stringBuilder.Append(MITGLIEDSNR + faktoren.Delimiter);
            stringBuilder.Append($"{GESPERRT}{faktoren.Delimiter}");
            stringBuilder.Append(HINWEIS + faktoren.Delimiter);

            stringBuilder.Append(FREIESFELD1 + faktoren.Delimiter);
            stringBuilder.Append(FREIESFELD2 + faktoren.Delimiter);
            stringBuilder.Append(FREIESFELD3 + faktoren.Delimiter);
            stringBuilder.Append(FREIESFELD4 + faktoren.Delimiter);
            stringBuilder.Append(FREIESFELD5 + faktoren.Delimiter);

            // JahrVon and JahrBis are written with both date and time. A date without a time part
            // appears as "01.01.2024 00:00:00" under a German culture.
            stringBuilder.Append($"{faktoren.JahrVon}{faktoren.Delimiter}");
            stringBuilder.Append($"{faktoren.JahrBis}{faktoren.Delimiter}");

            // The returned line ends with the delimiter and carries no line break;
            // File.AppendAllLines in GetKreditoren adds the break when writing.
            return stringBuilder.ToString();
        }

        #endregion
    }
}
